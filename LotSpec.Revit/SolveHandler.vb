Imports System.IO
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

''' <summary>
''' Runs the solve a progress window asks for on Revit's API thread. The window fills the fields
''' with its choices, sets request and raises the external event:
''' SolveProject solves the prepared copy at SolveFilePath and leaves it open; PreviewSolve solves
''' the active model in place (only the ScopeBoxOpts when given); SolveMultipleProjects and
''' SolveOptionSets copy each project file (for each option set), then solve, save, export and
''' close each copy. While a copy is solved ExtApp.thisApp.sl holds that copy's own log.
''' </summary>
Public Class SolveHandler
    Implements IExternalEventHandler

    ''' <summary>Every solved copy of this Revit session, oldest first (Views.SolveHistory).</summary>
    Public Shared History As New List(Of SolveRecord)

    Public request As SolveRequest = SolveRequest.None
    Public lspecFile As String
    Public SolveFilePath As String
    Public OptSels As List(Of OptSel)
    Public OptSets As List(Of OptSet)
    Public ProjectFiles As List(Of ProjectFile)
    Public ExportViews As List(Of ViewModel)
    Public ScopeBoxOpts As List(Of ScopeBoxOpt)
    Public ExportFBX As Boolean
    Public ExportIFC As Boolean
    Public ExportXray As Boolean
    Public Mirror As Boolean
    Public ExecRoutines As Boolean
    ''' <summary>Given each progress line, and the records when the run ends.</summary>
    Public Progress As Action(Of String)
    Public Finished As Action(Of List(Of SolveRecord))

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        Dim records As New List(Of SolveRecord)
        Try
            ' Read by ExtApp.CheckWarnings during the solve; reset below.
            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = LotSpecXml.GetProjectSettings(lspecFile).IgnoreWarningsWithoutResolutions
            Select Case request
                Case SolveRequest.SolveProject
                    records.Add(SolveCopy(app, Nothing, SolveFilePath, New List(Of OptSel)(OptSels), Nothing, Nothing, False, Nothing))
                Case SolveRequest.PreviewSolve
                    records.Add(PreviewSolve(app.ActiveUIDocument))
                Case SolveRequest.SolveMultipleProjects
                    SolveMultipleProjects(app, records)
                Case SolveRequest.SolveOptionSets
                    SolveOptionSets(app, records)
            End Select
        Catch ex As Exception
            ' The run ends as a finished one does, with the failure in a record of its own.
            Dim rec = NewRecord(lspecFile, If(OptSels, New List(Of OptSel)))
            Fail("Error solving", ex)
            records.Add(Done(rec))
        End Try
        ' Cleared so that later transactions are not logged into the last copy's log.
        ExtApp.thisApp.sl = Nothing
        ExtApp.thisApp.IgnoreWarningsWithoutResolutions = False
        request = SolveRequest.None
        History.AddRange(records)
        Finished?.Invoke(records)
    End Sub

    ''' <summary>
    ''' Solves each project file for OptSels into SOLVED\&lt;solved name&gt;-SOLVED.rvt beside
    ''' lotspec.xml.
    ''' </summary>
    Public Sub SolveMultipleProjects(app As UIApplication, records As List(Of SolveRecord))
        Dim solvedDir = Path.Combine(Path.GetDirectoryName(lspecFile), LotSpecDefaults.SolvedCategory)
        For Each pf In ProjectFiles
            Dim solvedName = If(String.IsNullOrEmpty(pf.SolvedFileName), pf.FileName, pf.SolvedFileName)
            Dim target = Path.Combine(solvedDir, solvedName & LotSpecDefaults.SolvedExtension & ".rvt")
            records.Add(SolveCopy(app, SourceFile(pf), target, New List(Of OptSel)(OptSels), Nothing, pf, True, Nothing))
        Next
    End Sub

    ''' <summary>
    ''' Solves each project file for each option set (the default set's options plus the set's
    ''' own, as the server does) into OPTION SETS\&lt;code&gt;\&lt;name&gt;-&lt;code&gt;.rvt beside the
    ''' project file. The solve exports the set's views; X-RAY goes to OPTION SETS XRAY.
    ''' </summary>
    Public Sub SolveOptionSets(app As UIApplication, records As List(Of SolveRecord))
        Dim defaults = LotSpecXml.GetDefaultOptSetOptSels(lspecFile, True)
        For Each pf In ProjectFiles
            Dim src = SourceFile(pf)
            Dim dir = Path.GetDirectoryName(src)
            For Each ost In OptSets
                Dim opts = New List(Of OptSel)(defaults)
                opts.AddRange(ost.OptSels.Where(Function(o) Not opts.Any(Function(d) String.Equals(d.Code, o.Code, StringComparison.OrdinalIgnoreCase))).ToList)
                Dim target = Path.Combine(dir, LotSpecDefaults.OptionSetsCategory, ost.Code, Path.GetFileNameWithoutExtension(src) & "-" & ost.Code & ".rvt")
                records.Add(SolveCopy(app, src, target, opts, ost, pf, True, Path.Combine(dir, LotSpecDefaults.OptionSetsXrayCategory)))
            Next
        Next
    End Sub

    ''' <summary>
    ''' The project file's model: FilePath (relative to lotspec.xml's folder unless rooted), or
    ''' &lt;FileName&gt;.rvt beside lotspec.xml when it has none.
    ''' </summary>
    Private Function SourceFile(pf As ProjectFile) As String
        Dim dir = Path.GetDirectoryName(lspecFile)
        If String.IsNullOrEmpty(pf.FilePath) Then Return Path.Combine(dir, pf.FileName & ".rvt")
        Return Path.Combine(dir, pf.FilePath)
    End Function

    ''' <summary>
    ''' Copies source (when given) to solveFile, opens and solves it, saves it and exports it. With
    ''' closeAfter the model that was active before is activated again and the copy closed, also
    ''' after a failure. Failures go into the record's log, so a caller's loop goes on.
    ''' </summary>
    Private Function SolveCopy(app As UIApplication, source As String, solveFile As String, opts As List(Of OptSel), ost As OptSet, pf As ProjectFile, closeAfter As Boolean, xrayDir As String) As SolveRecord
        Dim rec = NewRecord(solveFile, opts)
        Report("Solving " & Path.GetFileName(solveFile) & " ...")
        Dim home = app.ActiveUIDocument?.Document
        Dim docSolve As Document = Nothing
        Try
            If source IsNot Nothing Then
                Directory.CreateDirectory(Path.GetDirectoryName(solveFile))
                File.Copy(source, solveFile, True)
            End If
            Dim uidoc = app.OpenAndActivateDocument(solveFile)
            docSolve = uidoc.Document
            ActivateSolveViews(uidoc)
            SolveTools.SolveProject(docSolve, lspecFile, opts, Mirror, ExecRoutines, ost, pf, If(ExportViews, New List(Of ViewModel)))
            docSolve.Save()
            Export(docSolve, solveFile, ost, If(xrayDir, Path.GetDirectoryName(solveFile)))
        Catch ex As Exception
            Fail("Error solving '" & solveFile & "'", ex)
        Finally
            If closeAfter AndAlso docSolve IsNot Nothing Then
                Try
                    ' Revit cannot close the active model, so the previous one is activated first.
                    app.OpenAndActivateDocument(home.PathName)
                    docSolve.Close(False)
                Catch ex As Exception
                    Fail("Unable to close '" & solveFile & "'", ex)
                End Try
            End If
        End Try
        Return Done(rec)
    End Function

    ''' <summary>
    ''' Solves the active model in place, as one undo step, without routines. With ScopeBoxOpts only
    ''' the contents of those scope boxes are moved, and the moved elements are selected.
    ''' </summary>
    Private Function PreviewSolve(uidoc As UIDocument) As SolveRecord
        Dim doc = uidoc.Document
        Dim opts = New List(Of OptSel)(OptSels)
        Dim rec = NewRecord(doc.PathName, opts)
        Report("Solving " & doc.Title & " in place ...")
        Try
            If ScopeBoxOpts Is Nothing Then
                SolveTools.SolveProject(doc, lspecFile, opts, Mirror, ExecRoutines, IsPreviewSolve:=True)
            Else
                If Not opts.Any(Function(o) o.Code.ToUpper = "ALWAYS") Then opts.Add(New OptSel("ALWAYS", "Always"))
                Dim ids As New List(Of ElementId)
                Using t As New Transaction(doc, "Partial Solve")
                    t.Start()
                    SolveTools.SolveTrueScopeBoxOptions(doc, opts, ScopeBoxOpts, ids, False)
                    t.Commit()
                End Using
                uidoc.Selection.SetElementIds(ids)
            End If
        Catch ex As Exception
            Fail("Error solving '" & doc.Title & "'", ex)
        End Try
        Return Done(rec)
    End Function

    ''' <summary>
    ''' Opens every solve view once and ends on the primary solve view, as the server does before
    ''' it solves a copy.
    ''' </summary>
    Private Sub ActivateSolveViews(uidoc As UIDocument)
        Dim doc = uidoc.Document
        For Each vp In New FilteredElementCollector(doc).OfClass(GetType(ViewPlan)).Cast(Of ViewPlan).Where(Function(v) Not v.IsTemplate AndAlso v.GetEntity(MySchemas.SolveViewSchema).IsValid).ToList
            uidoc.ActiveView = vp
        Next
        Dim primary = SettingTools.GetElemIdProjectSetting(doc, MySchemas.PrimarySolveViewSchema)
        If primary IsNot Nothing Then uidoc.ActiveView = CType(doc.GetElement(primary), View)
    End Sub

    ''' <summary>
    ''' The chosen exports of a solved copy: X-RAY XML into xrayDir, IFC and FBX of the 3D views
    ''' marked for them beside the copy. A failing export is logged and the others still run.
    ''' </summary>
    Private Sub Export(doc As Document, solveFile As String, ost As OptSet, xrayDir As String)
        Dim name = Path.GetFileNameWithoutExtension(solveFile)
        Dim dir = Path.GetDirectoryName(solveFile)
        If ExportXray AndAlso SettingTools.IsXrayInstalled() Then
            Try
                Directory.CreateDirectory(xrayDir)
                SolveTools.XrayCollect(doc, Path.Combine(xrayDir, name & ".xml"), ost, LotSpecXml.GetProjectSettings(lspecFile))
            Catch ex As Exception
                Fail("Error exporting X-RAY xml file", ex)
            End Try
        End If
        If ExportIFC Then
            Try
                ' IFC export needs an open transaction; it is rolled back, as it changes nothing.
                Using t As New Transaction(doc, "Export IFC")
                    t.Start()
                    Dim ifcOpts As New IFCExportOptions With {.FileVersion = IFCVersion.IFCBCA, .SpaceBoundaryLevel = 1, .WallAndColumnSplitting = True}
                    ifcOpts.AddOption("ExportVisibleElementsInView", "True")
                    ifcOpts.AddOption("ExportInternalRevitPropertySets", "True")
                    ifcOpts.AddOption("ExportIFCCommonPropertySets", "True")
                    ifcOpts.AddOption("TessellationLevelOfDetail", "0.5")
                    ifcOpts.AddOption("UseActiveViewGeometry", "True")
                    ifcOpts.AddOption("UseFamilyAndTypeNameForReference", "True")
                    For Each vm In SettingTools.GetExportIFCViews(doc, False)
                        ifcOpts.FilterViewId = vm.View.Id
                        doc.Export(dir, name & "." & vm.View.Name, ifcOpts)
                    Next
                End Using
            Catch ex As Exception
                Fail("Error exporting IFC", ex)
            End Try
        End If
        If ExportFBX Then
            Try
                For Each vm In SettingTools.GetExport3DViews(doc).Where(Function(v) v.ExportFBX)
                    Dim vs As New ViewSet
                    vs.Insert(vm.View)
                    doc.Export(dir, name & "." & vm.View.Name, vs, New FBXExportOptions)
                Next
            Catch ex As Exception
                Fail("Error exporting FBX", ex)
            End Try
        End If
    End Sub

    ''' <summary>A record for one solve, whose log becomes ExtApp.thisApp.sl.</summary>
    Private Function NewRecord(filePath As String, opts As List(Of OptSel)) As SolveRecord
        Dim rec As New SolveRecord With {.FilePath = filePath, .Options = String.Join(", ", opts.Select(Function(o) o.Code)), .Log = New SolveLog(request)}
        ExtApp.thisApp.sl = rec.Log
        Return rec
    End Function

    Private Function Done(rec As SolveRecord) As SolveRecord
        ProjectTools.RemoveDuplicateFailureMessages()
        Report(rec.Status & ": " & rec.FilePath)
        For Each m In rec.Log.LotSpecFailureMessages
            Report("    " & m.Message)
        Next
        If rec.Log.RevitFailureMessages.Count > 0 Then Report("    " & rec.Log.RevitFailureMessages.Count & " Revit failure message(s)")
        Return rec
    End Function

    Private Sub Fail(what As String, ex As Exception)
        ExtApp.thisApp.sl.Failed = True
        ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LotSpec.Common.Models.FailureMessage(ex.StackTrace, what & ": " & ex.Message))
    End Sub

    Private Sub Report(msg As String)
        Progress?.Invoke(msg)
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return "LotSpec Solve"
    End Function
End Class
