Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Lists the distinct property options of the chosen elements. Choosing one selects and labels its
''' elements; Remove Option and Edit go to SelPropertyOptHandler.
''' </summary>
Public Class SelPropertyOpt
    Public m_Handler As SelPropertyOptHandler

    Public Sub New(v As View)
        InitializeComponent()
        ActiveView = v
    End Sub

    ''' <summary>
    ''' No field backs this: the collection lives in the grid, and a get returns Nothing unless the
    ''' grid holds a PropertyOpt collection.
    ''' </summary>
    Public Property Opts As ObservableCollection(Of PropertyOpt)
        Get
            Return TryCast(dgOpts.ItemsSource, ObservableCollection(Of PropertyOpt))
        End Get
        Set(value As ObservableCollection(Of PropertyOpt))
            dgOpts.ItemsSource = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing when the grid has no selected row.
    ''' </summary>
    Public Property SelOpt As PropertyOpt
        Get
            Return TryCast(dgOpts.SelectedItem, PropertyOpt)
        End Get
        Set(value As PropertyOpt)
            dgOpts.SelectedItem = value
        End Set
    End Property

    ''' <summary>
    ''' The base class sees the handler only as Object.
    ''' </summary>
    Protected Overrides ReadOnly Property Handler As Object
        Get
            Return m_Handler
        End Get
    End Property

    Protected Overrides Function HasOption() As Boolean
        ' Set when the first condition has a Rule; with no conditions the Count test returns False
        ' before index 0 is read.
        Return SelOpt.Conditions.Count > 0 AndAlso Not String.IsNullOrEmpty(SelOpt.Conditions(0).Rule)
    End Function

    ''' <summary>
    ''' Only the window the app still holds is cleared, so closing an older one leaves a newer one
    ''' registered.
    ''' </summary>
    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp IsNot Nothing AndAlso ExtApp.thisApp.SelPropertyOpt Is Me Then
            ExtApp.thisApp.SelPropertyOpt = Nothing
        End If
    End Sub
End Class
End Namespace
