Namespace QLM
    ''' <summary>
    ''' The licence of this computer, checked with the QLM licence server. The settings file
    ''' ("LotSpec for Revit 1.0.lw.xml" beside the add-in) names the product, the server and the
    ''' activated key:
    ''' <code>
    ''' &lt;LicenseSettings&gt;&lt;ProductID&gt;1&lt;/ProductID&gt;&lt;ProductName&gt;LotSpec for Revit&lt;/ProductName&gt;
    '''   &lt;MajorVersion&gt;1&lt;/MajorVersion&gt;&lt;MinorVersion&gt;0&lt;/MinorVersion&gt;
    '''   &lt;WebServiceUrl&gt;...&lt;/WebServiceUrl&gt;&lt;LicenseKey&gt;&lt;/LicenseKey&gt;&lt;/LicenseSettings&gt;
    ''' </code>
    ''' Only the server's answer makes the licence valid; no key, setting or date does.
    ''' </summary>
    Public Class LicenseValidator
        Public ReadOnly Property QlmLicenseObject As New QlmLicenseLib.QlmLicense
        Public ReadOnly Property WebServiceUrl As String = ""
        Public ReadOnly Property LicenseKey As String = ""
        ''' <summary>The server's last answer: False until it has validated the key.</summary>
        Public ReadOnly Property IsValid As Boolean
        ''' <summary>Why the licence is not valid (or the server's last response).</summary>
        Public ReadOnly Property Message As String = ""

        Public Sub New(settingsFile As String)
            LoadSettings(settingsFile)
        End Sub

        ''' <summary>
        ''' Reads the settings file; the licence is not valid afterwards until it is validated again.
        ''' False when the file is missing or unreadable, and then no key is held.
        ''' </summary>
        Public Function LoadSettings(settingsFile As String) As Boolean
            _IsValid = False
            Try
                Dim root = XDocument.Load(settingsFile).Root
                QlmLicenseObject.ProductID = CInt(root.Element("ProductID"))
                QlmLicenseObject.ProductName = CStr(root.Element("ProductName"))
                QlmLicenseObject.MajorVersion = CInt(root.Element("MajorVersion"))
                QlmLicenseObject.MinorVersion = CInt(root.Element("MinorVersion"))
                _WebServiceUrl = If(CStr(root.Element("WebServiceUrl")), "")
                _LicenseKey = If(CStr(root.Element("LicenseKey")), "").Trim
                _Message = ""
                Return True
            Catch ex As Exception
                _LicenseKey = ""
                _Message = "The licence settings file '" & settingsFile & "' cannot be read: " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Asks the licence server whether the key is valid on this computer.</summary>
        Public Function Validate() As Boolean
            Dim response As String = ""
            _IsValid = QlmLicenseObject.ValidateLicenseOnServer(WebServiceUrl, LicenseKey, Environment.MachineName, response)
            _Message = If(response, "")
            Return _IsValid
        End Function

        ''' <summary>Gives the licence back to the server; it is not valid here afterwards.</summary>
        Public Sub Release()
            Dim response As String = ""
            QlmLicenseObject.ReleaseLicense(WebServiceUrl, LicenseKey, Environment.MachineName, response)
            _IsValid = False
            _Message = If(response, "")
        End Sub

        ''' <summary>Stores key as the activated key in the settings file (validate it afterwards).</summary>
        Public Sub SaveLicenseKey(settingsFile As String, key As String)
            Dim x = XDocument.Load(settingsFile)
            x.Root.SetElementValue("LicenseKey", If(key, "").Trim)
            x.Save(settingsFile)
        End Sub
    End Class
End Namespace
