Namespace QLM
    ''' <summary>
    ''' The licence check of the add-in: OnStartup stops unless IsValid, OnShutdown gives a floating
    ''' licence back.
    ''' </summary>
    Public Module LicenseTools
        Private Declare Unicode Function MessageBox Lib "user32.dll" Alias "MessageBoxW" (hWnd As IntPtr, text As String, caption As String, type As UInteger) As Integer

        ''' <summary>
        ''' Reads settingsFile again and has the licence server validate its key. When refused, the
        ''' reason is shown in a message box owned by owner, then the About window, where a key can be
        ''' entered and activated; the server's answer after it closes is returned (none for IntPtr.Zero).
        ''' </summary>
        Public Function IsValid(lv As LicenseValidator, settingsFile As String, owner As IntPtr) As Boolean
            If lv Is Nothing Then Return False
            If lv.LoadSettings(settingsFile) AndAlso lv.Validate() Then Return True
            If owner <> IntPtr.Zero Then
                Try
                    MessageBox(owner, "LotSpec for Revit is not licensed on this computer." & vbCrLf & vbCrLf & lv.Message, "LotSpec", &H30UI)
                Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
                End Try
                ShowAbout(lv, settingsFile, owner)
                Return lv.IsValid
            End If
            Return False
        End Function

        ' Apart from IsValid, so that IsValid runs where WPF does not (the tests).
        Private Sub ShowAbout(lv As LicenseValidator, settingsFile As String, owner As IntPtr)
            Dim about As New Views.About(lv, lv.QlmLicenseObject.MajorVersion & "." & lv.QlmLicenseObject.MinorVersion, settingsFile, "", False)
            Dim helper As New System.Windows.Interop.WindowInteropHelper(about) With {.Owner = owner}
            about.ShowDialog()
        End Sub

        ''' <summary>True while a valid licence holds a floating seat.</summary>
        Public Function IsFloating(lv As LicenseValidator) As Boolean
            Return lv IsNot Nothing AndAlso lv.IsValid AndAlso lv.QlmLicenseObject.IsFloating
        End Function

        ''' <summary>Gives the seat back to the licence server.</summary>
        Public Sub Deactivate(lv As LicenseValidator)
            If lv IsNot Nothing Then lv.Release()
        End Sub
    End Module
End Namespace
