''' <summary>Which kind of server takes a queued job (DispatchTools).</summary>
Public Enum ServerType
    Solve
End Enum

''' <summary>Job: solve one project for the listed options. Blueprint: solve each solve item's project for its option set.</summary>
Public Enum JobType
    Job
    Blueprint
End Enum

''' <summary>
''' The solve server's own settings, kept in %APPDATA%\LotSpec\LotSpecRevitServer.settings.xml of
''' the account that runs the server, one element per key under the root (the sample beside the
''' server's source lists the keys: DispatchQueueFolder, EmailAddress, EmailServerName, EmailPort,
''' EmailPassword, EmailUseSSL).
''' </summary>
Public Module ServerTools
    Private ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LotSpec", "LotSpecRevitServer.settings.xml")
        End Get
    End Property

    ''' <summary>The value of key, "" when the file or the key is missing.</summary>
    Public Function GetSetting(key As String) As String
        If Not File.Exists(SettingsFile) Then Return ""
        Return If(XDocument.Load(SettingsFile).Root.Element(key)?.Value, "").Trim()
    End Function
End Module
