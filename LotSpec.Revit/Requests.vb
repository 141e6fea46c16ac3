''' <summary>
''' Requests of the option windows to their handlers (see each handler's Execute).
''' </summary>
Public Enum EditObjectOptRequest
    Save
    SaveAndClose
    Close
    RefreshLabels
End Enum

Public Enum SelPropertyOptRequest
    SelChanged
    RemoveOpt
    ShowEditDialog
End Enum

Public Enum SelTransOptRequest
    SelChanged
    RemoveOpt
    ShowEditDialog
End Enum

Public Enum SelExtOpeningAutoDimRequest
    SelChanged
    RemoveOpt
    ShowEditDialog
End Enum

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
