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
    ''' folder, the project's folder (Cloud Model Settings) in the workspace location.
    ''' </summary>
    Public Function GetProjectDir(doc As Document) As DirectoryInfo
        If doc.IsModelInCloud Then
            Dim s = Schema.Lookup(ProjectFolderSchemaGuid)
            Dim ent = If(s Is Nothing, Nothing, doc.ProjectInformation.GetEntity(s))
            Dim folder = If(ent IsNot Nothing AndAlso ent.IsValid(), ent.Get(Of String)("Value"), Nothing)
            Return New DirectoryInfo(Path.Combine(GetAppSetting("WorkspaceLocation"), If(folder, "")))
        End If
        Return New DirectoryInfo(Path.GetDirectoryName(doc.PathName))
    End Function

    Public Function GetAppSetting(key As String) As String
        If Not File.Exists(AppSettingsFile) Then Return ""
        Dim e = XDocument.Load(AppSettingsFile).Root.Elements("Setting").FirstOrDefault(Function(s) CStr(s.Attribute("Key")) = key)
        Return If(CStr(e?.Attribute("Value")), "")
    End Function

    ''' <summary>Full path of the project's lotspec.xml (which may not exist yet).</summary>
    Public Function GetLotSpecXML(doc As Document) As String
        Return Path.Combine(GetProjectDir(doc).FullName, "lotspec.xml")
    End Function
End Module
