' Stand-in for the Revit API (Autodesk.Revit.UI.Events): Revit is the host program and is not rebuilt.
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.UI.Events

    Public Class DialogBoxShowingEventArgs
        Inherits EventArgs

        ''' <summary>Stand-in constructor.</summary>
        Public Sub New(dialogId As String)
            Me.DialogId = dialogId
        End Sub

        Public ReadOnly Property DialogId As String
        ''' <summary>Stand-in record: the result OverrideResult set, Nothing when the user is asked.</summary>
        Public ReadOnly Property OverriddenResult As Integer?

        ''' <summary>Answers the dialog with resultCode instead of showing it.</summary>
        Public Function OverrideResult(resultCode As Integer) As Boolean
            _OverriddenResult = resultCode
            Return True
        End Function
    End Class

    Public Class TaskDialogShowingEventArgs
        Inherits DialogBoxShowingEventArgs

        Public Sub New(dialogId As String)
            MyBase.New(dialogId)
        End Sub
    End Class

    Public Class IdlingEventArgs
        Inherits EventArgs

        ''' <summary>Stand-in record: whether the handler asked to be raised again without waiting for the user.</summary>
        Public ReadOnly Property RaiseWithoutDelay As Boolean

        Public Sub SetRaiseWithoutDelay()
            _RaiseWithoutDelay = True
        End Sub
    End Class

    Public Class ViewActivatedEventArgs
        Inherits EventArgs

        ''' <summary>Stand-in constructor.</summary>
        Public Sub New(currentActiveView As View)
            Me.CurrentActiveView = currentActiveView
        End Sub

        Public ReadOnly Property CurrentActiveView As View
    End Class

End Namespace
