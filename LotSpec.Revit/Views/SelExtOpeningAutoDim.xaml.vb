Imports System.Windows
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Lists the distinct exterior opening auto dims of the chosen doors and windows. Choosing one
''' selects and labels its elements; Remove Option and Edit go to SelExtOpeningAutoDimHandler.
''' </summary>
Public Class SelExtOpeningAutoDim
    Public m_Handler As SelExtOpeningAutoDimHandler

    Public Property Opts As ObservableCollection(Of ExtOpeningAutoDim)
        Get
            Return TryCast(dgOpts.ItemsSource, ObservableCollection(Of ExtOpeningAutoDim))
        End Get
        Set(value As ObservableCollection(Of ExtOpeningAutoDim))
            dgOpts.ItemsSource = value
        End Set
    End Property

    Public Property SelOpt As ExtOpeningAutoDim
        Get
            Return TryCast(dgOpts.SelectedItem, ExtOpeningAutoDim)
        End Get
        Set(value As ExtOpeningAutoDim)
            dgOpts.SelectedItem = value
        End Set
    End Property

    Protected Overrides ReadOnly Property Handler As Object
        Get
            Return m_Handler
        End Get
    End Property

    Protected Overrides Function HasOption() As Boolean
        Return SelOpt.Conditions.Count > 0 AndAlso SelOpt.Conditions(0).ViewId IsNot Nothing
    End Function

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp IsNot Nothing AndAlso ExtApp.thisApp.SelExtOpeningAutoDim Is Me Then
            ExtApp.thisApp.SelExtOpeningAutoDim = Nothing
        End If
    End Sub
End Class
End Namespace
