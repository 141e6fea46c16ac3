Imports LotSpec.Common.Models

''' <summary>
''' Reads and writes a project's lotspec.xml and a user's lotspec-&lt;user&gt;.xml beside it:
''' <code>
''' &lt;LotSpec&gt;
'''   &lt;ProjectSettings IsRotatedPlan="false" CenterLabelMaxObjectExtents="10" ... /&gt;
'''   &lt;OptionGroups&gt;
'''     &lt;OptionGroup Code="LOT" Name="Lot"&gt;&lt;Option Code="A1" Name="Lot A1" /&gt;&lt;/OptionGroup&gt;
'''   &lt;/OptionGroups&gt;
'''   &lt;OptionSets&gt;
'''     &lt;OptionSet Code="STD" Name="Standard" Default="true"&gt;&lt;Option Code="A1" /&gt;&lt;/OptionSet&gt;
'''   &lt;/OptionSets&gt;
''' &lt;/LotSpec&gt;
''' </code>
''' The user file has the same root with &lt;Selections&gt; (Option elements) and
''' &lt;SolveSettings&gt; (one attribute per setting). Other elements are left as they are.
''' </summary>
Public Module LotSpecXml
    ''' <summary>The parsed file; an empty LotSpec document when the file does not exist.</summary>
    Public Function GetXdoc(lspecFile As String) As XDocument
        If Not File.Exists(lspecFile) Then Return New XDocument(New XElement("LotSpec"))
        Return XDocument.Load(lspecFile)
    End Function

    ''' <summary>Writes an empty lotspec.xml with default settings. Callers check File.Exists afterwards.</summary>
    Public Sub CreateNewFileIfDontExist(lspecFile As String)
        If File.Exists(lspecFile) Then Return
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(lspecFile)))
            Dim x As New XDocument(New XElement("LotSpec", SettingsElement(New ProjectSettings), New XElement("OptionGroups"), New XElement("OptionSets")))
            x.Save(lspecFile)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
    End Sub

    Public Function GetProjectSettings(lspecFile As String) As ProjectSettings
        Dim ps As New ProjectSettings
        Dim e = GetXdoc(lspecFile).Root.Element("ProjectSettings")
        If e Is Nothing Then Return ps
        ps.IsRotatedPlan = If(CType(e.Attribute("IsRotatedPlan"), Boolean?), ps.IsRotatedPlan)
        ps.CenterLabelMaxObjectExtents = If(CType(e.Attribute("CenterLabelMaxObjectExtents"), Double?), ps.CenterLabelMaxObjectExtents)
        ps.GroupLabelsMaxObjectDistance = If(CType(e.Attribute("GroupLabelsMaxObjectDistance"), Double?), ps.GroupLabelsMaxObjectDistance)
        ps.IgnoreWarningsWithoutResolutions = If(CType(e.Attribute("IgnoreWarningsWithoutResolutions"), Boolean?), ps.IgnoreWarningsWithoutResolutions)
        ps.XrayDatabase = If(CStr(e.Attribute("XrayDatabase")), ps.XrayDatabase)
        Return ps
    End Function

    Public Sub SaveProjectSettings(lspecFile As String, ps As ProjectSettings)
        Dim x = GetXdoc(lspecFile)
        x.Root.Elements("ProjectSettings").Remove()
        x.Root.AddFirst(SettingsElement(ps))
        x.Save(lspecFile)
    End Sub

    Private Function SettingsElement(ps As ProjectSettings) As XElement
        Return New XElement("ProjectSettings",
                            New XAttribute("IsRotatedPlan", ps.IsRotatedPlan),
                            New XAttribute("CenterLabelMaxObjectExtents", ps.CenterLabelMaxObjectExtents),
                            New XAttribute("GroupLabelsMaxObjectDistance", ps.GroupLabelsMaxObjectDistance),
                            New XAttribute("IgnoreWarningsWithoutResolutions", ps.IgnoreWarningsWithoutResolutions),
                            New XAttribute("XrayDatabase", If(ps.XrayDatabase, "")))
    End Function

    ''' <summary>
    ''' The option groups with their options. Options are preselected from optSels when given,
    ''' else from optSet, else (selectDefaults) from the default option set.
    ''' </summary>
    Public Function GetOptGroups(lspecFile As String, optSet As OptSet, optSels As IEnumerable(Of OptSel), selectDefaults As Boolean) As List(Of OptGroup)
        Dim x = GetXdoc(lspecFile)
        Dim groups = ReadGroups(x)
        Dim picks = If(optSels, optSet?.OptSels)
        If picks Is Nothing AndAlso selectDefaults Then picks = DefaultSetOptSels(x, groups)
        If picks IsNot Nothing Then EvalSelections.SelectOpts(groups, picks.Select(Function(o) o.Code))
        Return groups
    End Function

    ''' <summary>Every option of the project; withGroup fills each OptSel.OptGroup.</summary>
    Public Function GetOptSels(lspecFile As String, withGroup As Boolean) As List(Of OptSel)
        Return Grouped(ReadGroups(GetXdoc(lspecFile)).SelectMany(Function(g) g.OptSels).ToList(), withGroup)
    End Function

    ''' <summary>The project's option with os.Code (any case), or Nothing when there is none.</summary>
    Public Function GetOptSel(lspecFile As String, os As OptSel, withGroup As Boolean) As OptSel
        Return GetOptSels(lspecFile, withGroup).FirstOrDefault(Function(o) SameCode(o.Code, os.Code))
    End Function

    Public Function GetOptSets(lspecFile As String) As List(Of OptSet)
        Dim x = GetXdoc(lspecFile)
        Dim groups = ReadGroups(x)
        Return SetElements(x).Select(Function(e) ReadSet(e, groups)).ToList()
    End Function

    ''' <summary>A new list of the default option set's options (empty when no set is marked Default).</summary>
    Public Function GetDefaultOptSetOptSels(lspecFile As String, withGroup As Boolean) As List(Of OptSel)
        Dim x = GetXdoc(lspecFile)
        Return Grouped(DefaultSetOptSels(x, ReadGroups(x)), withGroup)
    End Function

    Public Function GetUserSolveSetting(userLspecFile As String, key As String) As Boolean
        Return If(CType(GetXdoc(userLspecFile).Root.Element("SolveSettings")?.Attribute(key), Boolean?), False)
    End Function

    Public Sub SaveUserSolveSetting(userLspecFile As String, key As String, value As Boolean)
        Dim x = GetXdoc(userLspecFile)
        Dim e = x.Root.Element("SolveSettings")
        If e Is Nothing Then
            e = New XElement("SolveSettings")
            x.Root.Add(e)
        End If
        e.SetAttributeValue(key, value)
        x.Save(userLspecFile)
    End Sub

    ''' <summary>Replaces the user's remembered picks (read back by EvalSelections.LoadUserOptSels).</summary>
    Public Sub SaveUserOptSels(userLspecFile As String, os As List(Of OptSel))
        Dim x = GetXdoc(userLspecFile)
        x.Root.Elements("Selections").Remove()
        x.Root.Add(New XElement("Selections", os.Select(Function(o) New XElement("Option", New XAttribute("Code", o.Code)))))
        x.Save(userLspecFile)
    End Sub

    ''' <summary>Every code a rule may use, keyed without regard to case, valued as spelt in the file.</summary>
    Friend Function GetCodes(x As XDocument) As Dictionary(Of String, String)
        Dim codes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"ALWAYS", "ALWAYS"}, {"MIRROR", "MIRROR"}}
        For Each g In ReadGroups(x)
            codes(g.Code) = g.Code
            For Each o In g.OptSels
                codes(o.Code) = o.Code
            Next
        Next
        Return codes
    End Function

    Private Function ReadGroups(x As XDocument) As List(Of OptGroup)
        Dim groups As New List(Of OptGroup)
        For Each ge In x.Root.Elements("OptionGroups").Elements("OptionGroup")
            Dim g As New OptGroup(If(CStr(ge.Attribute("Code")), ""), If(CStr(ge.Attribute("Name")), ""))
            For Each oe In ge.Elements("Option")
                g.OptSels.Add(New OptSel(If(CStr(oe.Attribute("Code")), ""), If(CStr(oe.Attribute("Name")), "")) With {.OptGroup = g})
            Next
            groups.Add(g)
        Next
        Return groups
    End Function

    Private Function Grouped(opts As List(Of OptSel), withGroup As Boolean) As List(Of OptSel)
        If Not withGroup Then opts.ForEach(Sub(o) o.OptGroup = Nothing)
        Return opts
    End Function

    Private Function SetElements(x As XDocument) As IEnumerable(Of XElement)
        Return x.Root.Elements("OptionSets").Elements("OptionSet")
    End Function

    ''' <summary>An option set; codes the groups do not list are left out.</summary>
    Private Function ReadSet(e As XElement, groups As List(Of OptGroup)) As OptSet
        Dim os As New OptSet(If(CStr(e.Attribute("Code")), ""), If(CStr(e.Attribute("Name")), ""))
        Dim all = groups.SelectMany(Function(g) g.OptSels)
        For Each oe In e.Elements("Option")
            Dim o = all.FirstOrDefault(Function(a) SameCode(a.Code, CStr(oe.Attribute("Code"))))
            If o IsNot Nothing Then os.OptSels.Add(o)
        Next
        Return os
    End Function

    Private Function DefaultSetOptSels(x As XDocument, groups As List(Of OptGroup)) As List(Of OptSel)
        Dim e = SetElements(x).FirstOrDefault(Function(s) If(CType(s.Attribute("Default"), Boolean?), False))
        Return If(e Is Nothing, New List(Of OptSel), ReadSet(e, groups).OptSels.ToList())
    End Function
End Module
