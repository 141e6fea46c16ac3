Imports System.Windows
Imports LotSpec.Common.QLM

Namespace Views
    ''' <summary>
    ''' Version, release-notes link and licence state. A key entered here is stored in the licence
    ''' settings file and validated by the licence server; IsValid is the state when the window closes.
    ''' </summary>
    Partial Public Class About
        Private ReadOnly lv As LicenseValidator
        Private ReadOnly settingsFile As String

        Public Property IsValid As Boolean

        ''' <summary>validate: check the licence with the server when the window opens.</summary>
        Public Sub New(lv As LicenseValidator, ver As String, settingsFile As String, releaseNotesUrl As String, validate As Boolean)
            InitializeComponent()
            Me.lv = lv
            Me.settingsFile = settingsFile
            tbVersion.Text = "Version " & ver
            If Uri.IsWellFormedUriString(releaseNotesUrl, UriKind.Absolute) Then hlReleaseNotes.NavigateUri = New Uri(releaseNotesUrl)
            tbKey.Text = lv?.LicenseKey
            If validate Then LicenseTools.IsValid(lv, settingsFile, IntPtr.Zero)
            ShowState()
        End Sub

        Private Sub ShowState()
            IsValid = lv IsNot Nothing AndAlso lv.IsValid
            tbState.Text = If(IsValid, "Licensed", "Not licensed")
            tbMessage.Text = lv?.Message
        End Sub

        Private Sub Activate_Click(sender As Object, e As RoutedEventArgs)
            If lv Is Nothing Then Return
            Try
                lv.SaveLicenseKey(settingsFile, tbKey.Text)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End Try
            LicenseTools.IsValid(lv, settingsFile, IntPtr.Zero)
            ShowState()
        End Sub

        Private Sub ReleaseNotes_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs)
            If e.Uri IsNot Nothing Then Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True})
            e.Handled = True
        End Sub
    End Class
End Namespace
