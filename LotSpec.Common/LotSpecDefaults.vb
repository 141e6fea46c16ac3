Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage

''' <summary>
''' Where a project's LotSpec files live and the names of the folders and files a solve writes.
''' </summary>
Public Module LotSpecDefaults
    ''' <summary>Folder beside lotspec.xml that receives the solved copies.</summary>
    Public Const SolvedCategory As String = "SOLVED"
    ''' <summary>Appended to a solved file's name, e.g. "Lot12-SOLVED.rvt".</summary>
    Public Const SolvedExtension As String = "-SOLVED"
    ''' <summary>Folder beside a project file with one sub-folder per solved option set.</summary>
    Public Const OptionSetsCategory As String = "OPTION SETS"
    ''' <summary>Folder beside a project file for the option sets' X-RAY exports.</summary>
    Public Const OptionSetsXrayCategory As String = "OPTION SETS XRAY"

    ''' <summary>The add-in's own settings file (WorkspaceLocation, DispatchQueueFolder).</summary>
    Public ReadOnly AppSettingsFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LotSpec", "settings.xml")
    ''' <summary>GUID of the project's LotSpecProjectFolder setting (MySchemas.LotSpecProjectFolderSchema).</summary>
    Private ReadOnly ProjectFolderSchemaGuid As New Guid("{f4bf937a-a44f-4668-8d4d-12217a48cb4b}")

    ''' <summary>
    ''' The project folder: the folder of the saved model; for a cloud model, which has no local
    ''' folder, the project's folder (Cloud Model Settings) in the workspace location, or Nothing
    ''' while neither is set.
    ''' </summary>
    Public Function GetProjectDir(doc As Document) As DirectoryInfo
        If doc.IsModelInCloud Then
            Dim s = Schema.Lookup(ProjectFolderSchemaGuid)
            Dim ent = If(s Is Nothing, Nothing, doc.ProjectInformation.GetEntity(s))
            Dim folder = If(ent IsNot Nothing AndAlso ent.IsValid(), ent.Get(Of String)("Value"), Nothing)
            Dim dir = Path.Combine(GetAppSetting("WorkspaceLocation"), If(folder, ""))
            Return If(dir = "", Nothing, New DirectoryInfo(dir))
        End If
        Return New DirectoryInfo(Path.GetDirectoryName(doc.PathName))
    End Function

    ''' <summary>The value saved under key in AppSettingsFile, "" when there is none.</summary>
    Public Function GetAppSetting(key As String) As String
        If Not File.Exists(AppSettingsFile) Then Return ""
        Return If(CStr(AppSetting(XDocument.Load(AppSettingsFile), key)?.Attribute("Value")), "")
    End Function

    ''' <summary>Saves value under key in AppSettingsFile, creating the file when needed.</summary>
    Public Sub SaveAppSetting(key As String, value As String)
        Dim x = If(File.Exists(AppSettingsFile), XDocument.Load(AppSettingsFile), New XDocument(New XElement("LotSpecSettings")))
        Dim e = AppSetting(x, key)
        If e Is Nothing Then
            e = New XElement("Setting", New XAttribute("Key", key))
            x.Root.Add(e)
        End If
        e.SetAttributeValue("Value", If(value, ""))
        Directory.CreateDirectory(Path.GetDirectoryName(AppSettingsFile))
        x.Save(AppSettingsFile)
    End Sub

    ''' <summary>The &lt;Setting Key="key" Value="..."/&gt; element of settings file x, Nothing when absent.</summary>
    Private Function AppSetting(x As XDocument, key As String) As XElement
        Return x.Root.Elements("Setting").FirstOrDefault(Function(s) CStr(s.Attribute("Key")) = key)
    End Function

    ''' <summary>Full path of the project's lotspec.xml (which may not exist yet); "" without a project folder.</summary>
    Public Function GetLotSpecXML(doc As Document) As String
        Dim dir = GetProjectDir(doc)
        Return If(dir Is Nothing, "", Path.Combine(dir.FullName, "lotspec.xml"))
    End Function
End Module
