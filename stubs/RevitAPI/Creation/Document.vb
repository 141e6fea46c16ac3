' Stand-in for the Revit API (Autodesk.Revit.Creation): Revit is the host program and is not rebuilt.
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.Creation

    ''' <summary>Creates view-specific elements in a document (reached as Document.Create).</summary>
    Public Class ItemFactoryBase
        Friend ReadOnly Doc As DB.Document

        Friend Sub New(doc As DB.Document)
            Me.Doc = doc
        End Sub

        ''' <summary>A detail line (for a Line) or detail arc (for an Arc) owned by the view.</summary>
        Public Function NewDetailCurve(view As View, geometryCurve As Curve) As DetailCurve
            If view Is Nothing Then Throw New ArgumentNullException(NameOf(view))
            If geometryCurve Is Nothing OrElse Not geometryCurve.IsBound Then Throw New ArgumentException("The curve must be bound.", NameOf(geometryCurve))
            Dim dc As DetailCurve
            If TypeOf geometryCurve Is Arc Then dc = New DetailArc() Else dc = New DetailLine()
            dc.OwnerViewId = view.Id
            Doc.AddElement(dc)
            ' The element's own copy of the curve, referring to the new element.
            Dim c As Curve = geometryCurve.CreateTransformed(Transform.Identity)
            c.Reference = New Reference(dc)
            dc.GeometryCurve = c
            Return dc
        End Function

        ''' <summary>A linear dimension in the view along line, measuring between the references.</summary>
        Public Function NewDimension(view As View, line As Line, references As ReferenceArray, dimensionType As DimensionType) As Dimension
            If view Is Nothing Then Throw New ArgumentNullException(NameOf(view))
            If line Is Nothing OrElse Not line.IsBound Then Throw New ArgumentException("The dimension line must be bound.", NameOf(line))
            If references Is Nothing OrElse references.Size < 2 Then Throw New ArgumentException("A dimension needs at least two references.", NameOf(references))
            For Each r As Reference In references
                If Doc.GetElement(r.ElementId) Is Nothing Then Throw New ArgumentException("A reference is not to an element of this document.", NameOf(references))
            Next
            Dim d As New Dimension(line, references, dimensionType)
            d.OwnerViewId = view.Id
            Doc.AddElement(d)
            Return d
        End Function
    End Class

    Public Class Document
        Inherits ItemFactoryBase

        Friend Sub New(doc As DB.Document)
            MyBase.New(doc)
        End Sub
    End Class

End Namespace
