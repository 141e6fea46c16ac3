Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Lists the distinct object options of the chosen elements. Choosing one selects and labels its
''' elements; Remove Option and Edit go to SelObjectOptHandler.
''' </summary>
Public Class SelObjectOpt
    Public m_Handler As SelObjectOptHandler

    Public Sub New(v As View)
        InitializeComponent()
        ActiveView = v
    End Sub

    ''' <summary>
    ''' Kept in the grid itself: reading returns the grid's ItemsSource, or Nothing when it holds no
    ''' collection of this type.
    ''' </summary>
    Public Property Opts As ObservableCollection(Of ObjectOpt)
        Get
            Return TryCast(dgOpts.ItemsSource, ObservableCollection(Of ObjectOpt))
        End Get
        Set(value As ObservableCollection(Of ObjectOpt))
            dgOpts.ItemsSource = value
        End Set
    End Property

    ''' <summary>
    ''' The grid's selected row; Nothing when no row is selected.
    ''' </summary>
    Public Property SelOpt As ObjectOpt
        Get
            Return TryCast(dgOpts.SelectedItem, ObjectOpt)
        End Get
        Set(value As ObjectOpt)
            dgOpts.SelectedItem = value
        End Set
    End Property

    ''' <summary>
    ''' Hands the typed handler to the base class as Object.
    ''' </summary>
    Protected Overrides ReadOnly Property Handler As Object
        Get
            Return m_Handler
        End Get
    End Property

    ''' <summary>
    ''' An object option counts as set when its Rule is not empty; SelOpt is read directly, so a row
    ''' must be selected.
    ''' </summary>
    Protected Overrides Function HasOption() As Boolean
        Return Not String.IsNullOrEmpty(SelOpt.Rule)
    End Function

    ''' <summary>
    ''' Clears the app's reference only while it still names this window, so a newer window of the
    ''' same kind stays registered.
    ''' </summary>
    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp IsNot Nothing AndAlso ExtApp.thisApp.SelObjectOpt Is Me Then
            ExtApp.thisApp.SelObjectOpt = Nothing
        End If
    End Sub
End Class
End Namespace
