' Wraps an execute delegate and an optional can-execute predicate as a WPF ICommand, so
' code-behind handlers can be bound from XAML. CanExecuteChanged is routed to
' CommandManager.RequerySuggested. WPF therefore re-queries CanExecute on its own after input and
' focus changes, instead of this class raising the event.
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models
Imports System.Windows.Input

Namespace Helpers
Partial Public Class RelayCommand
    Implements ICommand

    ''' <summary>
    ''' With no predicate supplied, the command is always enabled.
    ''' </summary>
    Public Sub New(ByVal execute As Action(Of Object))
        Me.New(execute, Nothing)
    End Sub

    Public Sub New(ByVal execute As Action(Of Object), ByVal canExecute As Predicate(Of Object))
        ' A null action is rejected here, so Execute never calls a null delegate.
        If execute Is Nothing Then
            Throw New ArgumentNullException("execute")
        End If

        _execute = execute
        _canExecute = canExecute
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        ' A missing predicate means enabled; otherwise the command parameter is passed to the
        ' predicate.
        Return If(_canExecute Is Nothing, True, _canExecute(parameter))
    End Function

    Public Custom Event CanExecuteChanged As System.EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            ' Subscribers are forwarded to the global requery event rather than stored in this
            ' instance.
            AddHandler System.Windows.Input.CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler System.Windows.Input.CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
        End RaiseEvent
    End Event

    Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
        ' The binding's command parameter is passed straight to the action.
        _execute(parameter)
    End Sub

End Class

End Namespace
