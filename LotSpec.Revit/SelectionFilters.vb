Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI.Selection

''' <summary>
''' Limits picks to elements that can carry an object, property or transform option: elements
''' with a category and a location (the selection windows drop elements without a location).
''' </summary>
Public Class SelObjectOptionFilter
    Implements ISelectionFilter

    Public Function AllowElement(elem As Element) As Boolean Implements ISelectionFilter.AllowElement
        Return elem.Category IsNot Nothing AndAlso elem.Location IsNot Nothing
    End Function

    Public Function AllowReference(r As Reference, p As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        Return True
    End Function
End Class

''' <summary>
''' Limits picks to text notes.
''' </summary>
Public Class SelTextOptionFilter
    Implements ISelectionFilter

    Public Function AllowElement(elem As Element) As Boolean Implements ISelectionFilter.AllowElement
        Return elem.Category IsNot Nothing AndAlso elem.Category.Id.IntegerValue = BuiltInCategory.OST_TextNotes
    End Function

    Public Function AllowReference(r As Reference, p As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        Return True
    End Function
End Class

''' <summary>
''' Limits picks to doors and windows.
''' </summary>
Public Class SelDoorWindowFilter
    Implements ISelectionFilter

    Public Function AllowElement(elem As Element) As Boolean Implements ISelectionFilter.AllowElement
        If elem.Category Is Nothing Then Return False
        Dim id = elem.Category.Id.IntegerValue
        Return id = BuiltInCategory.OST_Doors OrElse id = BuiltInCategory.OST_Windows
    End Function

    Public Function AllowReference(r As Reference, p As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        Return True
    End Function
End Class

''' <summary>
''' Limits PickObject to reference planes (the scope box option's from/to points).
''' </summary>
Public Class SelReferencePlaneFilter
    Implements ISelectionFilter

    Public Function AllowElement(elem As Element) As Boolean Implements ISelectionFilter.AllowElement
        Return TypeOf elem Is ReferencePlane
    End Function

    Public Function AllowReference(r As Reference, p As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        Return True
    End Function
End Class
