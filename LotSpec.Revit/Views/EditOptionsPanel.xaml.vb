Imports System.Windows
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models

Namespace Views
    ''' <summary>
    ''' The Options Palette pane: the option groups and options of the active project's lotspec.xml
    ''' (the codes option rules use), with the option label and option browser tools. Its content is
    ''' read by EditOptionPanelHandler, in Revit's API context.
    ''' </summary>
    Partial Public Class EditOptionsPanel
        Implements IDockablePaneProvider

        Public m_Handler As EditOptionPanelHandler
        Public m_ExEvent As ExternalEvent

        Public Property LotSpecFile As String = ""
        Public Property OptGroups As New List(Of OptGroup)
        Public Property Status As String = ""

        Private _docPath As String = ""
        ''' <summary>The path of the active project; the palette reloads when it changes.</summary>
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

        ''' <summary>Reloads the palette for the active project.</summary>
        Public Sub RefreshAll()
            Raise(EditOptionPanelRequest.Refresh)
        End Sub

        Private Sub Raise(request As EditOptionPanelRequest)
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

        Private Sub Request_Click(sender As Object, e As RoutedEventArgs)
            Raise(CType([Enum].Parse(GetType(EditOptionPanelRequest), CStr(CType(sender, FrameworkElement).Tag)), EditOptionPanelRequest))
        End Sub
    End Class
End Namespace
