''' <summary>
''' Requests of the option windows whose handlers exist (see each handler's Execute).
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
