' Stand-in for the QLM licence library (QlmLicenseLib), outside code that is not rebuilt: a licence
' server that always refuses. No key validates, no seat is held, and no version information is
' given. Only the members LotSpec.Common.QLM and ExtApp call.
Namespace QlmLicenseLib

    Public Class QlmLicense
        Public Property ProductID As Integer
        Public Property ProductName As String = ""
        Public Property MajorVersion As Integer
        Public Property MinorVersion As Integer

        ''' <summary>True once the server has granted a floating seat; this server grants none.</summary>
        Public ReadOnly Property IsFloating As Boolean

        ''' <summary>Asks the licence server to validate licenseKey on computerID; refused here.</summary>
        Public Function ValidateLicenseOnServer(webServiceUrl As String, licenseKey As String, computerID As String, ByRef response As String) As Boolean
            If String.IsNullOrWhiteSpace(licenseKey) Then
                response = "No licence key is activated on this computer."
            Else
                response = "The licence server refused the licence key for " & ProductName & " " & MajorVersion & "." & MinorVersion & "."
            End If
            Return False
        End Function

        ''' <summary>Gives a floating seat back to the server; no seat is ever held here.</summary>
        Public Function ReleaseLicense(webServiceUrl As String, licenseKey As String, computerID As String, ByRef response As String) As Boolean
            response = "No floating licence seat is held by this computer."
            Return False
        End Function

        ''' <summary>The newest versions ("2.4.0 / 3.0.1"); the stand-in server cannot be reached.</summary>
        Public Function GetLatestVersion(webServiceUrl As String, productID As Integer, majorVersion As Integer, minorVersion As Integer,
                                         ByRef message As String, ByRef downloadUrl As String, ByRef versionInfo As String) As String
            message = "The licence server cannot be reached."
            Throw New System.Net.WebException(message)
        End Function
    End Class

End Namespace
