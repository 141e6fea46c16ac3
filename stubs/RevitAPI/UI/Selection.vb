' Stand-in for the Revit API (Autodesk.Revit.UI.Selection): Revit is the host program and is not rebuilt.
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.UI.Selection

    Public Enum ObjectType
        Element = 1
    End Enum

    Public Interface ISelectionFilter
        Function AllowElement(elem As Element) As Boolean
        Function AllowReference(reference As Reference, position As XYZ) As Boolean
    End Interface

    ''' <summary>A document's selection. The user's picks are scripted: a test queues them in
    ''' QueuedPicks, and a Pick call with nothing queued is cancelled as if Esc were pressed.</summary>
    Public Class Selection
        Private ReadOnly _doc As Document
        Private _ids As New List(Of ElementId)

        Friend Sub New(document As Document)
            _doc = document
        End Sub

        ''' <summary>Stand-in: the user's next picks, in order. PickObject takes one Reference or
        ''' Element (one the filter refuses is ignored and the next is taken); PickObjects takes one
        ''' IEnumerable of them, the elements clicked before Finish (each click toggles an element,
        ''' starting from the preselection); PickPoint takes one XYZ.</summary>
        Public ReadOnly Property QueuedPicks As New Queue(Of Object)

        Public Function GetElementIds() As ICollection(Of ElementId)
            Return New List(Of ElementId)(_ids)
        End Function

        Public Sub SetElementIds(elementIds As ICollection(Of ElementId))
            _ids = New List(Of ElementId)(elementIds)
        End Sub

        Public Function PickObject(objectType As ObjectType, selectionFilter As ISelectionFilter, statusPrompt As String) As Reference
            Do
                Dim r As Reference = ToReference(NextPick(Of Object)())
                If Allowed(r, selectionFilter) Then Return r
            Loop
        End Function

        Public Function PickObjects(objectType As ObjectType, selectionFilter As ISelectionFilter, statusPrompt As String, pPreSelected As IList(Of Reference)) As IList(Of Reference)
            Dim clicks As IEnumerable = NextPick(Of IEnumerable)()
            Dim picked As List(Of Reference) = If(pPreSelected, New List(Of Reference)).Where(Function(r) Allowed(r, selectionFilter)).ToList()
            For Each o In clicks
                Dim r As Reference = ToReference(o)
                If Not Allowed(r, selectionFilter) Then Continue For
                Dim i As Integer = picked.FindIndex(Function(p) p.ElementId = r.ElementId)
                If i >= 0 Then picked.RemoveAt(i) Else picked.Add(r)
            Next
            Return picked
        End Function

        Public Function PickPoint(statusPrompt As String) As XYZ
            Return NextPick(Of XYZ)()
        End Function

        Private Function NextPick(Of T)() As T
            If QueuedPicks.Count = 0 Then Throw New Autodesk.Revit.Exceptions.OperationCanceledException("The user cancelled the pick.")
            Dim o As Object = QueuedPicks.Dequeue()
            If Not TypeOf o Is T Then Throw New InvalidOperationException("The queued pick is a " & o.GetType().Name & ", not a " & GetType(T).Name & ".")
            Return DirectCast(o, T)
        End Function

        Private Shared Function ToReference(o As Object) As Reference
            If TypeOf o Is Element Then Return New Reference(DirectCast(o, Element))
            If TypeOf o Is Reference Then Return DirectCast(o, Reference)
            Throw New InvalidOperationException("A queued pick must be a Reference or an Element.")
        End Function

        Private Function Allowed(r As Reference, filter As ISelectionFilter) As Boolean
            Return filter Is Nothing OrElse filter.AllowElement(_doc.GetElement(r.ElementId))
        End Function
    End Class

End Namespace
