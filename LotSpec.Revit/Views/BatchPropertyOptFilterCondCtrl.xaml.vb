' Removes the bound condition from its parent filter, then refreshes that filter's display.
Imports System.Windows

Namespace Views
Public Class BatchPropertyOptFilterCondCtrl
    Private Sub btnDelCond_Click(sender As Object, e As RoutedEventArgs)

        ' The DataContext must be a BatchPropertyOptFilterCond.
        Dim cond As Models.BatchPropertyOptFilterCond = TryCast(Me.DataContext, Models.BatchPropertyOptFilterCond)

        cond.BatchPropertyOptFilter.Conditions.Remove(cond)
        cond.BatchPropertyOptFilter.UpdateFilterDisplay(Nothing)

    End Sub
End Class
End Namespace
