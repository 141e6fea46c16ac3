' Stand-in for the Revit API (Autodesk.Revit.UI.TaskDialog): Revit is the host program and is not rebuilt.
' Nothing is shown: each dialog is recorded, and its answer comes from a script a test fills.
Namespace Autodesk.Revit.UI

    Public Enum TaskDialogIcon
        TaskDialogIconNone = 0
        TaskDialogIconWarning = 1
    End Enum

    <Flags>
    Public Enum TaskDialogCommonButtons
        None = 0
        Ok = 1
        Cancel = 8
    End Enum

    Public Enum TaskDialogResult
        Ok = 1
        Cancel = 2
        Close = 8
    End Enum

    Public Class TaskDialog
        ''' <summary>Stand-in record: every dialog shown, in order.</summary>
        Public Shared ReadOnly Property Shown As New List(Of TaskDialog)
        ''' <summary>Stand-in script: the answers to the next dialogs. When it is empty a dialog is
        ''' answered with its first button (Ok, else Cancel), or Close when it has none.</summary>
        Public Shared ReadOnly Property ScriptedResults As New Queue(Of TaskDialogResult)

        Public Sub New(title As String)
            Me.Title = title
        End Sub

        Public ReadOnly Property Title As String
        Public Property MainInstruction As String
        Public Property MainContent As String
        Public Property MainIcon As TaskDialogIcon
        Public Property CommonButtons As TaskDialogCommonButtons

        Public Function Show() As TaskDialogResult
            Shown.Add(Me)
            If ScriptedResults.Count > 0 Then Return ScriptedResults.Dequeue()
            If CommonButtons.HasFlag(TaskDialogCommonButtons.Ok) Then Return TaskDialogResult.Ok
            If CommonButtons.HasFlag(TaskDialogCommonButtons.Cancel) Then Return TaskDialogResult.Cancel
            Return TaskDialogResult.Close
        End Function

        ''' <summary>A dialog with only a Close button.</summary>
        Public Shared Function Show(title As String, mainInstruction As String) As TaskDialogResult
            Return New TaskDialog(title) With {.MainInstruction = mainInstruction}.Show()
        End Function
    End Class

End Namespace
