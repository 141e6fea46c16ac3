Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace Views
    ''' <summary>
    ''' The Quick Sheets pane: the master set sheets of the active project by option set; a
    ''' double-click (or Open) opens the sheet. QuickSheetsHandler fills it in Revit's API context.
    ''' </summary>
    Partial Public Class QuickSheetsPanel
        Implements IDockablePaneProvider

        ''' <summary>One master set sheet.</summary>
        Public Class SheetItem
            Public Property Id As ElementId
            Public Property OptionSetCode As String
            Public Property Number As String
            Public Property Name As String
        End Class

        Public m_Handler As QuickSheetsHandler
        Public m_ExEvent As ExternalEvent

        Public Property Sheets As New List(Of SheetItem)
        Public Property SelSheet As SheetItem
        Public Property Status As String = ""

        Private _docPath As String = ""
        ''' <summary>The path of the active project; the list reloads when it changes.</summary>
        Public Property DocPath As String
            Get
                Return _docPath
            End Get
            Set(value As String)
                If value = _docPath Then Return
                _docPath = value
                RefreshAll()
            End Set
        End Property

        Public Sub SetupDockablePane(data As DockablePaneProviderData) Implements IDockablePaneProvider.SetupDockablePane
            data.FrameworkElement = Me
        End Sub

        Public Sub RefreshAll()
            Raise(QuickSheetsRequest.Refresh)
        End Sub

        Private Sub Raise(request As QuickSheetsRequest)
            If m_ExEvent Is Nothing Then Return
            m_Handler.request = request
            m_Handler.vPanel = Me
            m_ExEvent.Raise()
        End Sub

        ''' <summary>Shows the values the handler has set.</summary>
        Public Sub ShowData()
            DataContext = Nothing
            DataContext = Me
        End Sub

        Private Sub Open_Click(sender As Object, e As RoutedEventArgs)
            If SelSheet IsNot Nothing Then Raise(QuickSheetsRequest.OpenSheet)
        End Sub

        Private Sub Refresh_Click(sender As Object, e As RoutedEventArgs)
            RefreshAll()
        End Sub
    End Class
End Namespace
