Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Lists the distinct text options of the chosen elements. Choosing one selects and labels its
''' elements; Remove Option and Edit go to SelTextOptHandler.
''' </summary>
Public Class SelTextOpt
    Public m_Handler As SelTextOptHandler

    Public Sub New(v As View)
        InitializeComponent()
        ActiveView = v
    End Sub

    ''' <summary>
    ''' Reads and writes go straight to the grid; the get yields Nothing when ItemsSource is unset
    ''' or of another type.
    ''' </summary>
    Public Property Opts As ObservableCollection(Of TextOpt)
        Get
            Return TryCast(dgOpts.ItemsSource, ObservableCollection(Of TextOpt))
        End Get
        Set(value As ObservableCollection(Of TextOpt))
            dgOpts.ItemsSource = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing while no row is selected.
    ''' </summary>
    Public Property SelOpt As TextOpt
        Get
            Return TryCast(dgOpts.SelectedItem, TextOpt)
        End Get
        Set(value As TextOpt)
            dgOpts.SelectedItem = value
        End Set
    End Property

    ''' <summary>
    ''' Gives the base class the text option handler, typed as Object.
    ''' </summary>
    Protected Overrides ReadOnly Property Handler As Object
        Get
            Return m_Handler
        End Get
    End Property

    ''' <summary>
    ''' The first condition decides: an empty list, or an empty or missing Rule on it, means no
    ''' option.
    ''' </summary>
    Protected Overrides Function HasOption() As Boolean
        Return SelOpt.Conditions.Count > 0 AndAlso Not String.IsNullOrEmpty(SelOpt.Conditions(0).Rule)
    End Function

    ''' <summary>
    ''' The app's field is reset only if it still points at this window, so a replacement window
    ''' keeps its entry.
    ''' </summary>
    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp IsNot Nothing AndAlso ExtApp.thisApp.SelTextOpt Is Me Then
            ExtApp.thisApp.SelTextOpt = Nothing
        End If
    End Sub
End Class
End Namespace
