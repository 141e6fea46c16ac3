Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI.Selection

''' <summary>
''' What the scope box editor asks EditScopeBoxOptHandler to do.
''' </summary>
Public Enum EditScopeBoxOptRequest
    SelFromPlanes
    SelToPlanes
    Save
    RefreshLabels
    Close
    SaveAndClose
End Enum

''' <summary>
''' What the option browser asks OptionBrowserHandler to do.
''' </summary>
Public Enum OptionBrowserRequest
    Refresh
    SelectElements
    ShowElements
    EditOptionTool
    RemoveOptionTool
End Enum

''' <summary>
''' What the batch option browser asks BatchOptionBrowserHandler to do.
''' </summary>
Public Enum BatchOptionBrowserRequest
    Refresh
    SelectElements
    ShowElements
    ExcludeObjects
    IncludeObjects
    RemoveExcludeObjects
    RemoveIncludeObjects
    AddPropertyOption
    EditPropertyOption
    DeletePropertyOption
End Enum

''' <summary>
''' Limits PickObject to reference planes (the scope box option's from/to points).
''' </summary>
Public Class SelReferencePlaneFilter
    Implements ISelectionFilter

    Public Function AllowElement(ByVal elem As Element) As Boolean Implements ISelectionFilter.AllowElement
        Return TypeOf elem Is ReferencePlane
    End Function

    Public Function AllowReference(ByVal ref As Reference, ByVal pt As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        Return True
    End Function

End Class
