Imports Autodesk.Revit.DB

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

    ''' <summary>
    ''' The project folder: the folder of the saved model; for a cloud model, which has no local
    ''' folder, Documents\LotSpec\&lt;model name&gt;.
    ''' </summary>
    Public Function GetProjectDir(doc As Document) As DirectoryInfo
        If doc.IsModelInCloud Then
            Return New DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "LotSpec", Path.GetFileNameWithoutExtension(doc.Title)))
        End If
        Return New DirectoryInfo(Path.GetDirectoryName(doc.PathName))
    End Function

    ''' <summary>Full path of the project's lotspec.xml (which may not exist yet).</summary>
    Public Function GetLotSpecXML(doc As Document) As String
        Return Path.Combine(GetProjectDir(doc).FullName, "lotspec.xml")
    End Function
End Module
