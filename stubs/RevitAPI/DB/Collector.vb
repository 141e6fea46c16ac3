' Stand-in for the Revit API (Autodesk.Revit.DB.FilteredElementCollector, the element filters,
' worksets and FilteredWorksetCollector). Each filter call narrows the collector itself and returns
' it; enumerating lists the matching elements (in id order) at that moment.
Namespace Autodesk.Revit.DB
    Public Class FilteredElementCollector
        Implements IEnumerable(Of Element)

        ''' <summary>Elements that are never drawn in a view, so a view-scoped collector skips them.</summary>
        Private Shared ReadOnly NotInViews As Type() = {GetType(ElementType), GetType(View), GetType(ProjectInfo),
            GetType(ViewSheetSet), GetType(GlobalParameter), GetType(Family), GetType(GraphicsStyle)}

        Private ReadOnly doc As Document
        Private ReadOnly tests As New List(Of Func(Of Element, Boolean))

        Public Sub New(doc As Document)
            Me.doc = doc
        End Sub

        ''' <summary>Elements owned by the view, and model elements (no owner view) that views show.</summary>
        Public Sub New(doc As Document, viewId As ElementId)
            Me.New(doc)
            If Not TypeOf doc.GetElement(viewId) Is View Then Throw New ArgumentException("viewId is not a view of the document.")
            ' Revit's view collector keeps the elements actually visible in the view, after
            ' category visibility, hiding, crop and phase. This stub only tests the owner view and
            ' excludes the listed classes, so a hidden model element still passes.
            tests.Add(Function(e) e.OwnerViewId = viewId OrElse
                          (e.OwnerViewId = ElementId.InvalidElementId AndAlso Not NotInViews.Any(Function(t) t.IsInstanceOfType(e))))
        End Sub

        Private Function Narrow(test As Func(Of Element, Boolean)) As FilteredElementCollector
            tests.Add(test)
            Return Me
        End Function

        Public Function OfClass(type As Type) As FilteredElementCollector
            Return Narrow(Function(e) type.IsInstanceOfType(e))
        End Function

        Public Function OfCategory(category As BuiltInCategory) As FilteredElementCollector
            Return OfCategoryId(New ElementId(category))
        End Function

        Public Function OfCategoryId(categoryId As ElementId) As FilteredElementCollector
            Return Narrow(Function(e) e.catId = categoryId)
        End Function

        Public Function WhereElementIsElementType() As FilteredElementCollector
            Return Narrow(Function(e) TypeOf e Is ElementType)
        End Function

        Public Function WhereElementIsNotElementType() As FilteredElementCollector
            Return Narrow(Function(e) Not TypeOf e Is ElementType)
        End Function

        Public Function WherePasses(filter As ElementFilter) As FilteredElementCollector
            Return Narrow(AddressOf filter.Passes)
        End Function

        Public Function ToElements() As IList(Of Element)
            If tests.Count = 0 Then Throw New InvalidOperationException("The collector does not have a filter applied.")
            ' Results come in ascending id order because the document keeps its elements sorted by
            ' id; Revit promises no order.
            Return doc.Elements.Where(Function(e) tests.All(Function(t) t(e))).ToList()
        End Function

        Public Function ToElementIds() As ICollection(Of ElementId)
            Return ToElements().Select(Function(e) e.Id).ToList()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Element) Implements IEnumerable(Of Element).GetEnumerator
            Return ToElements().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class ElementFilter
        Friend MustOverride Function Passes(e As Element) As Boolean
    End Class

    Public Class ElementCategoryFilter
        Inherits ElementFilter

        Private ReadOnly categoryId As ElementId

        Public Sub New(category As BuiltInCategory)
            categoryId = New ElementId(category)
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Return e.catId = categoryId
        End Function
    End Class

    Public Class LogicalOrFilter
        Inherits ElementFilter

        Private ReadOnly filters As List(Of ElementFilter)

        Public Sub New(filters As IList(Of ElementFilter))
            Me.filters = filters.ToList()
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Return filters.Any(Function(f) f.Passes(e))
        End Function
    End Class

    Public Class ElementParameterFilter
        Inherits ElementFilter

        Private ReadOnly rule As FilterRule

        Public Sub New(rule As FilterRule)
            Me.rule = rule
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Return rule.Passes(e)
        End Function
    End Class

    Public Class ElementWorksetFilter
        Inherits ElementFilter

        Private ReadOnly worksetId As WorksetId
        Private ReadOnly inverted As Boolean

        Public Sub New(worksetId As WorksetId, inverted As Boolean)
            Me.worksetId = worksetId
            Me.inverted = inverted
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Return e.WorksetId.Equals(worksetId) <> inverted
        End Function
    End Class

    Public MustInherit Class FilterRule
        Friend MustOverride Function Passes(e As Element) As Boolean
    End Class

    ''' <summary>Reads the element's parameter with this id.</summary>
    Public Class ParameterValueProvider
        Friend ReadOnly ParameterId As ElementId

        Public Sub New(parameterId As ElementId)
            Me.ParameterId = parameterId
        End Sub
    End Class

    Public MustInherit Class FilterNumericRuleEvaluator
        Friend MustOverride Function Evaluate(value As Integer, ruleValue As Integer) As Boolean
    End Class

    Public Class FilterNumericEquals
        Inherits FilterNumericRuleEvaluator

        Friend Overrides Function Evaluate(value As Integer, ruleValue As Integer) As Boolean
            Return value = ruleValue
        End Function
    End Class

    Public Class FilterNumericGreater
        Inherits FilterNumericRuleEvaluator

        Friend Overrides Function Evaluate(value As Integer, ruleValue As Integer) As Boolean
            Return value > ruleValue
        End Function
    End Class

    ''' <summary>Passes elements whose ElementId parameter compares true with the rule's id value.</summary>
    Public Class FilterElementIdRule
        Inherits FilterRule

        Private ReadOnly provider As ParameterValueProvider
        Private ReadOnly evaluator As FilterNumericRuleEvaluator
        Private ReadOnly ruleValue As ElementId

        Public Sub New(provider As ParameterValueProvider, evaluator As FilterNumericRuleEvaluator, ruleValue As ElementId)
            Me.provider = provider
            Me.evaluator = evaluator
            Me.ruleValue = ruleValue
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Dim p = e.params.FirstOrDefault(Function(x) x.Id = provider.ParameterId)
            Return p IsNot Nothing AndAlso p.StorageType = StorageType.ElementId AndAlso
                evaluator.Evaluate(p.AsElementId().IntegerValue, ruleValue.IntegerValue)
        End Function
    End Class

    Public Class WorksetPreview
        Public ReadOnly Property Id As WorksetId
        Public ReadOnly Property Name As String

        Friend Sub New(id As WorksetId, name As String)
            Me.Id = id
            Me.Name = name
        End Sub
    End Class

    Public Class Workset
        Inherits WorksetPreview

        Private Sub New(id As WorksetId, name As String)
            MyBase.New(id, name)
        End Sub

        ''' <summary>A new user workset; the document must be workshared and in a transaction.</summary>
        Public Shared Function Create(doc As Document, name As String) As Workset
            If Not doc.IsWorkshared Then Throw New InvalidOperationException("The document is not workshared.")
            If doc.Worksets.Any(Function(w) w.Name = name) Then Throw New ArgumentException("A workset with this name already exists.")
            doc.EnsureModifiable()
            Dim ws As New Workset(New WorksetId(doc.Worksets.Count + 1), name)
            doc.Worksets.Add(ws)
            Return ws
        End Function
    End Class

    Public Class FilteredWorksetCollector
        Implements IEnumerable(Of Workset)

        Private ReadOnly doc As Document

        Public Sub New(doc As Document)
            Me.doc = doc
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Workset) Implements IEnumerable(Of Workset).GetEnumerator
            ' Revit's collector also yields its system worksets (views, families, standards)
            ' unless narrowed with OfKind. This stub has no OfKind and yields only the worksets
            ' that Workset.Create added.
            Return doc.Worksets.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class
End Namespace
