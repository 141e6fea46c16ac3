' Stand-in for the Revit API (Autodesk.Revit.DB.Transaction, TransactionGroup and the failure
' classes). Start takes a snapshot of the element store; RollBack, or Dispose while still started,
' puts it back. Commit runs the application's FailuresProcessing event when failures were posted;
' a ProceedWithRollBack result or an unresolved error rolls the transaction back; the warnings left stay with
' the document (GetWarnings).
Imports Autodesk.Revit.DB.Events

Namespace Autodesk.Revit.DB
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly doc As Document
        Private saved As Dictionary(Of Integer, Element)
        Friend ReadOnly Failures As New List(Of FailureMessage)
        Public ReadOnly Property Name As String

        Public Sub New(doc As Document, name As String)
            Me.doc = doc
            Me.Name = name
        End Sub

        Private Status As TransactionStatus = TransactionStatus.Uninitialized

        Public Function Start() As TransactionStatus
            If Status <> TransactionStatus.Uninitialized Then Throw New InvalidOperationException("The transaction has already been started.")
            If doc.OpenTransaction IsNot Nothing Then Throw New InvalidOperationException("Another transaction is already started in this document.")
            If String.IsNullOrEmpty(Name) Then Throw New InvalidOperationException("A transaction needs a name.")
            If Not doc.IsValidObject Then Throw New InvalidOperationException("The document is closed.")
            saved = doc.TakeSnapshot()
            doc.OpenTransaction = Me
            Status = TransactionStatus.Started
            Return Status
        End Function

        Public Function Commit() As TransactionStatus
            If Status <> TransactionStatus.Started Then Throw New InvalidOperationException("The transaction has not been started.")
            If Failures.Count > 0 Then
                ' Failures reach only the application's FailuresProcessing handlers here. Revit
                ' first runs any failures preprocessor set in the transaction's failure handling
                ' options. In a user session, Revit shows its failure dialog for unresolved errors
                ' rather than rolling back without one.
                Dim args As New FailuresProcessingEventArgs(New FailuresAccessor(doc, Failures))
                doc.Application.Controlled.OnFailuresProcessing(args)
                If args.GetProcessingResult() = FailureProcessingResult.ProceedWithRollBack OrElse
                        Failures.Any(Function(f) f.GetSeverity() = FailureSeverity.Error) Then
                    Return RollBack()
                End If
                doc.Warnings.AddRange(Failures)
            End If
            doc.OpenTransaction = Nothing
            Status = TransactionStatus.Committed
            Return Status
        End Function

        Public Function RollBack() As TransactionStatus
            If Status <> TransactionStatus.Started Then Throw New InvalidOperationException("The transaction has not been started.")
            doc.RestoreSnapshot(saved)
            doc.OpenTransaction = Nothing
            Status = TransactionStatus.RolledBack
            Return Status
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Status = TransactionStatus.Started Then RollBack()
        End Sub
    End Class

    ''' <summary>Groups transactions; undone as a whole unless assimilated.</summary>
    Public Class TransactionGroup
        Implements IDisposable

        Private ReadOnly doc As Document
        Private saved As Dictionary(Of Integer, Element)
        Private status As TransactionStatus = TransactionStatus.Uninitialized
        Public ReadOnly Property Name As String

        Public Sub New(doc As Document, name As String)
            Me.doc = doc
            Me.Name = name
        End Sub

        Public Function Start() As TransactionStatus
            If status <> TransactionStatus.Uninitialized Then Throw New InvalidOperationException("The group has already been started.")
            If doc.OpenTransaction IsNot Nothing Then Throw New InvalidOperationException("A transaction is started in this document.")
            saved = doc.TakeSnapshot()
            status = TransactionStatus.Started
            Return status
        End Function

        Private Function Finish(result As TransactionStatus) As TransactionStatus
            If status <> TransactionStatus.Started Then Throw New InvalidOperationException("The group has not been started.")
            If doc.OpenTransaction IsNot Nothing Then Throw New InvalidOperationException("A transaction in the group is still started.")
            If result = TransactionStatus.RolledBack Then doc.RestoreSnapshot(saved)
            status = result
            Return status
        End Function

        Public Function Assimilate() As TransactionStatus
            Return Finish(TransactionStatus.Committed)
        End Function

        Public Function RollBack() As TransactionStatus
            Return Finish(TransactionStatus.RolledBack)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If status = TransactionStatus.Started Then
                doc.OpenTransaction?.RollBack()
                RollBack()
            End If
        End Sub
    End Class

    Public Class FailureDefinitionId
        Public ReadOnly Property Guid As Guid

        Public Sub New(guid As Guid)
            Me.Guid = guid
        End Sub
    End Class

    Public Class FailureMessage
        Private ReadOnly id As FailureDefinitionId
        Private ReadOnly severity As FailureSeverity
        Private ReadOnly description As String
        Private ReadOnly resolution As String
        Private failing As New List(Of ElementId)

        ''' <summary>Stand-in: Revit takes severity and text from the failure's registered definition.</summary>
        Public Sub New(id As FailureDefinitionId, severity As FailureSeverity, description As String, Optional defaultResolution As String = "")
            Me.id = id
            Me.severity = severity
            Me.description = description
            resolution = defaultResolution
        End Sub

        Public Function GetFailureDefinitionId() As FailureDefinitionId
            Return id
        End Function

        Public Function GetSeverity() As FailureSeverity
            Return severity
        End Function

        Public Function GetDescriptionText() As String
            Return description
        End Function

        Public Function HasResolutions() As Boolean
            Return resolution <> ""
        End Function

        Public Function GetDefaultResolutionCaption() As String
            Return resolution
        End Function

        Public Function GetFailingElements() As ICollection(Of ElementId)
            Return New List(Of ElementId)(failing)
        End Function

        Public Function SetFailingElements(ids As ICollection(Of ElementId)) As FailureMessage
            failing = New List(Of ElementId)(ids)
            Return Me
        End Function

        Friend Function Clone() As FailureMessage
            Return New FailureMessage(id, severity, description, resolution).SetFailingElements(failing)
        End Function
    End Class

    Public Class FailureMessageAccessor
        Friend ReadOnly Message As FailureMessage

        Friend Sub New(message As FailureMessage)
            Me.Message = message
        End Sub

        Public Function CloneFailureMessage() As FailureMessage
            Return Message.Clone()
        End Function

        Public Function HasResolutions() As Boolean
            Return Message.HasResolutions()
        End Function

        Public Function GetSeverity() As FailureSeverity
            Return Message.GetSeverity()
        End Function

        Public Function GetDescriptionText() As String
            Return Message.GetDescriptionText()
        End Function
    End Class

    Public Class FailureHandlingOptions
        Friend ClearAfterRollback As Boolean

        Public Function SetClearAfterRollback(clear As Boolean) As FailureHandlingOptions
            ClearAfterRollback = clear
            Return Me
        End Function
    End Class

    ''' <summary>The failures posted in the committing transaction; deleting or resolving removes them.</summary>
    Public Class FailuresAccessor
        Private ReadOnly doc As Document
        Private ReadOnly failures As List(Of FailureMessage)
        Private options As New FailureHandlingOptions

        Friend Sub New(doc As Document, failures As List(Of FailureMessage))
            Me.doc = doc
            Me.failures = failures
        End Sub

        Public Function GetDocument() As Document
            Return doc
        End Function

        Public Function GetFailureMessages() As IList(Of FailureMessageAccessor)
            Return failures.Select(Function(f) New FailureMessageAccessor(f)).ToList()
        End Function

        Public Function GetFailureMessages(severity As FailureSeverity) As IList(Of FailureMessageAccessor)
            Return GetFailureMessages().Where(Function(a) a.GetSeverity() = severity).ToList()
        End Function

        Public Sub DeleteAllWarnings()
            failures.RemoveAll(Function(f) f.GetSeverity() = FailureSeverity.Warning)
        End Sub

        Public Sub DeleteWarning(message As FailureMessageAccessor)
            If message.GetSeverity() <> FailureSeverity.Warning Then Throw New ArgumentException("The message is not a warning.")
            failures.Remove(message.Message)
        End Sub

        Public Sub ResolveFailure(message As FailureMessageAccessor)
            If Not message.HasResolutions() Then Throw New InvalidOperationException("The failure has no resolution.")
            ' The message is only removed from the list. Revit applies the failure's resolution to
            ' the model, which can change or delete elements.
            failures.Remove(message.Message)
        End Sub

        Public Function GetFailureHandlingOptions() As FailureHandlingOptions
            Return New FailureHandlingOptions With {.ClearAfterRollback = options.ClearAfterRollback}
        End Function

        Public Sub SetFailureHandlingOptions(value As FailureHandlingOptions)
            ' The options are only kept here, and Commit never reads them. In Revit,
            ' ClearAfterRollback decides whether the failures are dropped after the transaction
            ' rolls back.
            options = value
        End Sub
    End Class
End Namespace
