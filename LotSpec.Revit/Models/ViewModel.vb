Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage

Namespace Models
''' <summary>
''' A view in the settings lists; New() is the blank "none" entry. The AutoDim* members are the
''' view's own auto-dimension settings, IsChecked marks a view that gets auto-dimensions (solve
''' details), ExportFBX / ExportIFC mark a 3D view for export.
''' </summary>
Public Class ViewModel
    Public Property View As View
    Public Property AutoDimInteriorType As DimensionType
    Public Property AutoDimOpeningType As DimensionType
    Public Property AutoDimWallType As DimensionType
    Public Property AutoDimSpacing As AutoDimSpacing
    Public Property IsSelected As Boolean
    Public Property IsChecked As Boolean
    Public Property ExportFBX As Boolean
    Public Property ExportIFC As Boolean

    Public Sub New()
    End Sub

    Public Sub New(view As View)
        Me.View = view
    End Sub

    ''' <summary>
    ''' The view's id value, -1 for the blank entry.
    ''' </summary>
    Public ReadOnly Property ViewId As Integer
        Get
            Return If(View Is Nothing, -1, View.Id.IntegerValue)
        End Get
    End Property

    Public ReadOnly Property ViewTitle As String
        Get
            Return If(View Is Nothing, "<None>", View.ViewType.ToString & ": " & View.Name)
        End Get
    End Property

    ''' <summary>
    ''' Reads the view's own dimension types and spacing (saved by
    ''' SettingTools.SaveViewAutoDimSettings). Each stays Nothing when the view has none, so the
    ''' caller falls back to the project settings.
    ''' </summary>
    Public Sub GetAutoDimSettings(doc As Document)
        AutoDimInteriorType = ViewDimType(doc, MySchemas.AutoDimInteriorTypeSchema)
        AutoDimOpeningType = ViewDimType(doc, MySchemas.AutoDimOpeningTypeSchema)
        AutoDimWallType = ViewDimType(doc, MySchemas.AutoDimWallTypeSchema)
        AutoDimSpacing = SettingTools.ReadAutoDimSpacing(View)
    End Sub

    Private Function ViewDimType(doc As Document, schema As Schema) As DimensionType
        Dim ent = View.GetEntity(schema)
        If Not ent.IsValid Then Return Nothing
        Return TryCast(doc.GetElement(ent.Get(Of ElementId)("Value")), DimensionType)
    End Function
End Class

''' <summary>
''' Views listed together in the auto-dimension settings.
''' </summary>
Public Class ViewGroup
    Public Property Name As String
    Public Property Views As New List(Of ViewModel)
End Class

''' <summary>
''' A view sheet set; New() is the "none" entry.
''' </summary>
Public Class ViewSheetSetModel
    Public Property ViewSheetSet As ViewSheetSet

    Public Sub New()
    End Sub

    Public Sub New(v As ViewSheetSet)
        ViewSheetSet = v
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return If(ViewSheetSet Is Nothing, "<None>", ViewSheetSet.Name)
        End Get
    End Property
End Class
End Namespace
