' Defines the Revit Extensible Storage schemas that the add-in uses to keep settings and option
' data on elements of a document. Each function builds one schema from a fixed GUID, opens reading
' and writing to any add-in, names it, adds its fields and returns the result of Finish. Nothing
' is cached here, so each call goes through the builder again. Several schemas hold arrays of
' entities whose sub-schema GUID is the GUID built by another function in this module, forming
' parent and child pairs such as option and condition, or batch option, filter and filter
' condition. Many schemas hold a single field named Value, and the ones with no fields carry no
' data at all.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage

''' <summary>
''' The module holds no state besides the constant. The GUID literals written in each function are
''' therefore the only link between a schema definition here and the entities already stored in
''' documents.
''' </summary>
Public Module MySchemas
    ' Name of the plan view parameter whose presence lets the solver add exterior auto-dimensions.
    Public Const DocumentModelDimensionsProjectStandardIdParameter As String = "Project Standard Id"
#Region "Generic"
    ''' <summary>
    ''' Holds one String under the field name Value. Reading it back goes through the same name and
    ''' the String type, because Entity.Get is typed by the field's .NET type.
    ''' </summary>
    Public Function LotSpecProjectFolderSchema() As Schema
        ' The GUID is the schema's identity in storage, and stored entities are matched to a
        ' schema by it. A registered schema's fields cannot change, so adding, renaming or
        ' retyping a field means using a new GUID instead of editing the fields under this one.
        Dim builder = New SchemaBuilder(New Guid("{f4bf937a-a44f-4668-8d4d-12217a48cb4b}"))
        ' Public read and write levels let any add-in, not only this one, read and write entities
        ' of this schema. Every function in the module sets both levels this way.
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("LotSpecProjectFolder")
        builder.AddSimpleField("Value", GetType(String))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' A single Boolean flag stored under Value. An element either carries an entity of this schema
    ''' with the flag set, or carries no entity of it.
    ''' </summary>
    Public Function PurgeAfterSolveSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{648c99d1-7d0c-46ff-b75c-bb830c3e2453}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("PurgeAfterSolveSchema")
        builder.AddSimpleField("Value", GetType(Boolean))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' No fields are added, so an entity of this schema carries no values. The only thing it can
    ''' express is whether an element has such an entity attached.
    ''' </summary>
    Public Function LotViewSheetSetSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{130A1AB9-DCE6-41AB-953D-D1EC553C5E6A}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("LotViewSheetSet")
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Stores one ElementId under Value. Because the field is typed ElementId rather than Integer,
    ''' it holds a reference to another element in the same document.
    ''' </summary>
    Public Function PrimarySolveViewSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{442F30AA-A523-4914-8764-1BD442852C3A}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("PrimarySolveView")
        builder.AddSimpleField("Value", GetType(ElementId))
        Return builder.Finish()
    End Function
#End Region

#Region "User Interface"

    ''' <summary>
    ''' Another fieldless schema, like LotViewSheetSet. It works only as a marker that an element
    ''' either has or lacks.
    ''' </summary>
    Public Function SolveViewSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{6CB8573E-800F-4F02-9A6D-28728EF52290}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("SolveView")
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' A fieldless marker schema with its own GUID. It is kept apart from the solve, FBX and IFC
    ''' markers, so each can be attached to or removed from an element on its own.
    ''' </summary>
    Public Function ExportViewSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{5B3FD02B-09FE-46FF-8B1E-703CD3CC69D0}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ExportView")
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' A fieldless marker schema, distinct from ExportViewSchema and ExportIFCViewSchema only by
    ''' its GUID and name.
    ''' </summary>
    Public Function ExportFBXViewSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{25fbf45e-ff1b-45b5-8fe4-0bdc1a2de646}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ExportFBXView")
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' A fieldless marker schema, distinct from the other export markers only by its GUID and name.
    ''' </summary>
    Public Function ExportIFCViewSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{4A553AEC-D9F2-4130-A2B8-547E9AD609DE}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ExportIFCView")
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Carries one value: the source view as a plain Integer rather than an ElementId.
    ''' </summary>
    Public Function MasterSetViewSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{01A6282A-C29F-4F52-930C-3DF2A7909BFA}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("MasterSetView")

        ' Because the source view is stored as an Integer, the storage keeps only the number. Code
        ' that reads it has to build an ElementId from that number before it can look up the view.
        builder.AddSimpleField("SourceViewId", GetType(Integer))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Two independent String fields. Either can be stored empty without affecting the other.
    ''' </summary>
    Public Function MasterSetDataSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{DC30A706-3674-47BF-9CAB-FF02FD6B7B01}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("MasterSetData")
        builder.AddSimpleField("OptionSetCode", GetType(String))
        builder.AddSimpleField("SourceViewName", GetType(String))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Parent schema whose only field is a list of child map entities.
    ''' </summary>
    Public Function MasterSetViewMappingSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{7F1B82CF-016A-4DF0-A5DF-D3F1FC23E6C9}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("MasterSetViewMapping")
        'array of view maps
        Dim viewMaps = builder.AddArrayField("ViewMaps", GetType(Entity))
        ' This sub-schema GUID equals the one built in MasterSetViewMapSchema. Entities put into
        ' ViewMaps must be created from that schema, and the field is read and written as an IList
        ' of Entity.
        viewMaps.SetSubSchemaGUID(New Guid("{724DCC5F-1832-4C76-A6C5-3EA0D83D5C23}"))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Child schema of MasterSetViewMappingSchema, sharing its GUID with the sub-schema set there.
    ''' SourceValueType, SourceViewType and TargetParameterId are stored as raw integers whose
    ''' meaning is decided by the code that reads them; SourceValue stays a String.
    ''' </summary>
    Public Function MasterSetViewMapSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{724DCC5F-1832-4C76-A6C5-3EA0D83D5C23}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("MasterSetViewMap")
        builder.AddSimpleField("SourceValueType", GetType(Integer))
        builder.AddSimpleField("SourceViewType", GetType(Integer))
        builder.AddSimpleField("SourceValue", GetType(String))
        builder.AddSimpleField("TargetParameterId", GetType(Integer))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' A list field of String values, read and written as an IList of String. A stored empty list
    ''' is distinct from having no entity at all.
    ''' </summary>
    Public Function ExportViewOptionSetsSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{F70D271B-813C-4F4F-B5EC-E2F5C1F70081}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ExportViewOptionSets")
        builder.AddArrayField("OptionSets", GetType(String))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Same shape as ExportViewOptionSetsSchema, a single String list, but with a separate GUID and
    ''' field name, so the two lists never mix.
    ''' </summary>
    Public Function SolvedProjectOptionsSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{2E5BF473-6DCD-4C70-8E32-FD76C6BA36A2}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("SolvedProjectOptions")
        builder.AddArrayField("Options", GetType(String))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Single ElementId under Value, holding a reference to one element of the document.
    ''' </summary>
    Public Function ExportDWGSettingsSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{C1E96F47-02A9-41D2-A781-5C39442B6883}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ExportDWGSettings")
        builder.AddSimpleField("Value", GetType(ElementId))
        Return builder.Finish()
    End Function

#End Region

#Region "Option Sets"

    ''' <summary>
    ''' Holds one ElementId under Value. It follows the same single-reference pattern as the other
    ''' Value schemas but uses its own GUID, so each setting can be stored independently on the same
    ''' element.
    ''' </summary>
    Public Function OptionSetViewTemplateSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{C3803BA2-6BFA-46BE-847B-834295A5D79A}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("OptionSetViewTemplate")
        builder.AddSimpleField("Value", GetType(ElementId))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Single ElementId reference under Value, kept apart from OptionSetViewTemplateSchema only by
    ''' its GUID and name.
    ''' </summary>
    Public Function OptionSetScopeBoxSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{8FB49268-E12C-4C85-AC7E-892E6D85D6DA}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("OptionSetScopeBox")
        builder.AddSimpleField("Value", GetType(ElementId))
        Return builder.Finish()
    End Function

#End Region

#Region "Tag Settings"

    ''' <summary>
    ''' Single ElementId reference stored under Value.
    ''' </summary>
    Public Function OptionLabelTextTypeSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{30BBDD3D-CA9C-45DA-B382-491F187EC3BF}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("OptionLabelTextType")
        builder.AddSimpleField("Value", GetType(ElementId))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Single ElementId reference under Value. The schema name set below is what storage records,
    ''' and it differs from the function's name.
    ''' </summary>
    Public Function OptionLabelLineStyleSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{2D4A784F-4FA4-40A6-88BE-B6C3E97760B5}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("OptionLabelLineStlye")
        builder.AddSimpleField("Value", GetType(ElementId))
        Return builder.Finish()
    End Function

#End Region

#Region "AutoDimWall"

    ''' <summary>
    ''' Single ElementId reference under Value for the auto-dimension settings.
    ''' </summary>
    Public Function AutoDimTickMarkLineStyleSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{3D6BE665-929A-45C6-A930-3C10E64A6419}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("AutoDimTickMarkLineStlye")
        builder.AddSimpleField("Value", GetType(ElementId))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Single ElementId under Value, one of the two paired reference and placement settings.
    ''' </summary>
    Public Function IntAutoDimReferenceLineStyleSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{72C548DF-2DDD-4E59-9235-AB056CCE4EF4}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("IntAutoDimReferenceLineStlye")
        builder.AddSimpleField("Value", GetType(ElementId))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Single ElementId under Value, the counterpart of IntAutoDimReferenceLineStyleSchema with its
    ''' own GUID.
    ''' </summary>
    Public Function IntAutoDimPlacementLineStyleSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{97B34FD5-49D2-40C1-A52D-AC562D38AC9A}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("IntAutoDimPlacementLineStlye")
        builder.AddSimpleField("Value", GetType(ElementId))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Single ElementId reference under Value.
    ''' </summary>
    Public Function AutoDimWallTypeSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{F6BB0693-228B-4144-9DCA-F1A0E4663BA7}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("AutoDimWallType")
        builder.AddSimpleField("Value", GetType(ElementId))
        Return builder.Finish()
    End Function

#End Region

#Region "AutoDimOpening"

    ''' <summary>
    ''' Single ElementId reference under Value, separate from the wall and interior variants only by
    ''' GUID and name.
    ''' </summary>
    Public Function AutoDimOpeningTypeSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{A5B6BF81-2F74-4633-9CBA-FCCB4817CE4B}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("AutoDimOpeningType")
        builder.AddSimpleField("Value", GetType(ElementId))
        Return builder.Finish()
    End Function

#End Region

#Region "AutoDimInterior"

    ''' <summary>
    ''' Single ElementId reference under Value.
    ''' </summary>
    Public Function AutoDimInteriorTypeSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{AD61CA63-31A0-4B5E-AF45-0B82B73F7BB3}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("AutoDimInteriorType")
        builder.AddSimpleField("Value", GetType(ElementId))
        Return builder.Finish()
    End Function

#End Region

#Region "AutoDimSpacing"

    ''' <summary>
    ''' Eight Double fields, four offsets and four spacings, one per side. Every field is tagged as
    ''' a length, so Entity.Get and Entity.Set on them need a display unit type, and Revit converts
    ''' to and from its internal feet. For example, 600 mm written with millimetres is stored as
    ''' about 1.9685.
    ''' </summary>
    Public Function AutoDimSpacingSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{CC4E23D5-AF00-4B1C-9B83-EC827C0FEE5B}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("AutoDimSpacing")
        ' Offsets
        builder.AddSimpleField("FrontOffset", GetType(Double)).SetUnitType(UnitType.UT_Length)
        builder.AddSimpleField("BackOffset", GetType(Double)).SetUnitType(UnitType.UT_Length)
        builder.AddSimpleField("LeftOffset", GetType(Double)).SetUnitType(UnitType.UT_Length)
        builder.AddSimpleField("RightOffset", GetType(Double)).SetUnitType(UnitType.UT_Length)
        ' Spacings
        builder.AddSimpleField("FrontSpacing", GetType(Double)).SetUnitType(UnitType.UT_Length)
        builder.AddSimpleField("BackSpacing", GetType(Double)).SetUnitType(UnitType.UT_Length)
        builder.AddSimpleField("LeftSpacing", GetType(Double)).SetUnitType(UnitType.UT_Length)
        builder.AddSimpleField("RightSpacing", GetType(Double)).SetUnitType(UnitType.UT_Length)

        Return builder.Finish()
    End Function

#End Region

#Region "ExtOpeningAutoDim"

    ''' <summary>
    ''' Parent schema whose only field is the array of conditions.
    ''' </summary>
    Public Function ExtOpeningAutoDimSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{0651B18A-F04A-41DF-8272-B616443C09ED}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ExtOpeningAutoDim")

        'array of conditions 
        Dim conditions = builder.AddArrayField("Conditions", GetType(Entity))
        ' Links to ExtOpeningAutoDimConditionSchema through the same GUID. Condition entities
        ' added to this array must be made from that schema.
        conditions.SetSubSchemaGUID(New Guid("{E58FF566-D3D9-4A8E-BE3C-59FFAE2F3EFA}"))

        Return builder.Finish()
    End Function
    ''' <summary>
    ''' Child schema of ExtOpeningAutoDimSchema. Each side flag and each dimension flag is its own
    ''' Boolean field, so one condition can mark several sides and several dimension positions at
    ''' once; nothing in the schema makes them exclusive.
    ''' </summary>
    Public Function ExtOpeningAutoDimConditionSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{E58FF566-D3D9-4A8E-BE3C-59FFAE2F3EFA}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ExtOpeningAutoDimConditions")

        'ref view
        builder.AddSimpleField("View", GetType(ElementId))

        'side to dim
        builder.AddSimpleField("IsFront", GetType(Boolean))
        builder.AddSimpleField("IsBack", GetType(Boolean))
        builder.AddSimpleField("IsLeft", GetType(Boolean))
        builder.AddSimpleField("IsRight", GetType(Boolean))
        
        'create dim while...
        builder.AddSimpleField("DimLeft", GetType(Boolean))
        builder.AddSimpleField("DimRight", GetType(Boolean))
        builder.AddSimpleField("DimCenter", GetType(Boolean))
        '...rule accepts
        builder.AddSimpleField("Rule", GetType(String))

        Return builder.Finish()
    End Function
#End Region


#Region "IntAutoDimLine"

    ''' <summary>
    ''' Single ElementId reference, stored under DimLine instead of the usual Value field name.
    ''' </summary>
    Public Function IntAutoDimLineSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{350CC9F9-0FD5-4FAB-A446-1CB0CE8D72DF}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("IntAutoDimLine")
        builder.AddSimpleField("DimLine", GetType(ElementId))
        Return builder.Finish()
    End Function

#End Region

#Region "ReferencePlaneSubCategory"

    ''' <summary>
    ''' Single ElementId reference under Value.
    ''' </summary>
    Public Function ReferencePlaneSubCategorySchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{830C8FC5-3A73-4DEC-AFF9-3C3EB1AD4BA3}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ReferencePlaneSubCategory")
        builder.AddSimpleField("Value", GetType(ElementId))
        Return builder.Finish()
    End Function

#End Region

#Region "OptionSet"

    ' general global parameter option
    Public Function GlobalParameterOptionSchema() As Schema
        ' Parent schema holding the list of condition entities.
        Dim builder = New SchemaBuilder(New Guid("{1E053A2C-FD36-456C-86AE-70D5E9C32B1E}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("GlobalParameterOption")

        'array of conditions 
        Dim conditions = builder.AddArrayField("Conditions", GetType(Entity))
        ' Matches the GUID built in GlobalParameterOptionConditionSchema, which defines each entry
        ' of Conditions.
        conditions.SetSubSchemaGUID(New Guid("{0E993A60-7C95-47B3-9B53-BA7ED3529568}"))

        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Both fields are Strings, so the value is kept in text form whatever the parameter's actual
    ''' type. Converting it back is left to the reading code.
    ''' </summary>
    Public Function GlobalParameterOptionConditionSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{0E993A60-7C95-47B3-9B53-BA7ED3529568}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("GlobalParameterOptionCondition")
        'rule
        builder.AddSimpleField("Rule", GetType(String))
        'value as string
        builder.AddSimpleField("ValueAsString", GetType(String))
        Return builder.Finish()
    End Function

#End Region


#Region "WorksetOption"
    ''' <summary>
    ''' Parent schema holding the list of workset option entities.
    ''' </summary>
    Public Function WorksetOptionsSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{4df0f78d-b95c-417c-abb0-41990a9f46c0}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("WorksetOptions")
        'array of workset options
        Dim options = builder.AddArrayField("Options", GetType(Entity))
        ' Same GUID as WorksetOptionSchema, which defines each entry of Options.
        options.SetSubSchemaGUID(New Guid("{3a54da8e-87f8-4099-b272-7143fe4aba92}"))
        Return builder.Finish()
    End Function


    ''' <summary>
    ''' Child entry of WorksetOptionsSchema. The workset is kept as a plain Integer, so the reading
    ''' code has to wrap it back into a WorksetId before using it.
    ''' </summary>
    Public Function WorksetOptionSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{3a54da8e-87f8-4099-b272-7143fe4aba92}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("WorksetOption")

        'target workset id as integer
        builder.AddSimpleField("WorksetId", GetType(Integer))
        'rule
        builder.AddSimpleField("Rule", GetType(String))

        Return builder.Finish()
    End Function

    ''' <summary>
    ''' A standalone schema with a single rule string and no child array, unlike the other option
    ''' kinds in this region.
    ''' </summary>
    Public Function ObjectOptionSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{E827838D-BECE-4D56-B6E2-17D8DAD1A091}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ObjectOption")
        'rule only
        builder.AddSimpleField("Rule", GetType(String))
        Return builder.Finish()
    End Function

#End Region


#Region "TransformOption"
    ''' <summary>
    ''' Parent schema holding the list of transform condition entities.
    ''' </summary>
    Public Function TransformOptionSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{CE5159F9-8BC0-4D4B-BA9E-B31A59BD683D}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("TransformOption")

        'array of conditions 
        Dim conditions = builder.AddArrayField("Conditions", GetType(Entity))
        ' Same GUID as TransformOptionConditionSchema, which defines each entry of Conditions.
        conditions.SetSubSchemaGUID(New Guid("{E2786AD9-62B9-42A2-B005-E22D72B9E990}"))

        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Child entry of TransformOptionSchema. The Translate, Rotate, Mirror and Copy switches are
    ''' separate Booleans, and each has its own data fields. All of them exist on every entry
    ''' whether or not the switch is set.
    ''' </summary>
    Public Function TransformOptionConditionSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{E2786AD9-62B9-42A2-B005-E22D72B9E990}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("TransformOptionCondition")
        'rule
        builder.AddSimpleField("Rule", GetType(String))

        builder.AddSimpleField("Translate", GetType(Boolean))
        ' X, Y and Z are length fields, so they need a display unit on Get and Set and are kept in
        ' internal feet. For example, a 1 m move along X is stored as about 3.2808.
        builder.AddSimpleField("X", GetType(Double)).SetUnitType(UnitType.UT_Length)
        builder.AddSimpleField("Y", GetType(Double)).SetUnitType(UnitType.UT_Length)
        builder.AddSimpleField("Z", GetType(Double)).SetUnitType(UnitType.UT_Length)

        builder.AddSimpleField("Rotate", GetType(Boolean))
        builder.AddSimpleField("RotatePlane1", GetType(ElementId))
        builder.AddSimpleField("RotatePlane2", GetType(ElementId))
        ' An angle field, kept in Revit's internal radians. For example, 90 degrees written as
        ' degrees is stored as about 1.5708.
        builder.AddSimpleField("RotateAngle", GetType(Double)).SetUnitType(UnitType.UT_Angle)

        builder.AddSimpleField("Mirror", GetType(Boolean))
        ' Only one plane reference is stored for mirroring, whereas rotation stores two.
        builder.AddSimpleField("MirrorPlane", GetType(ElementId))

        builder.AddSimpleField("Copy", GetType(Boolean))

        Return builder.Finish()
    End Function

#End Region

#Region "PropertyOption"

    ' general parameter option
    Public Function PropertyOptionSchema() As Schema
        ' Parent schema holding the list of property condition entities. BatchPropertyOptionSchema
        ' also embeds a whole entity of this schema.
        Dim builder = New SchemaBuilder(New Guid("{0F63B8B0-B5BB-436C-AAB1-B9A18AE37EC7}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("PropertyOption")

        'array of conditions 
        Dim conditions = builder.AddArrayField("Conditions", GetType(Entity))
        ' Same GUID as PropertyOptionConditionSchema, which defines each entry of Conditions.
        conditions.SetSubSchemaGUID(New Guid("{796E958A-EEC3-49BC-8A94-51540AAF6D9E}"))

        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Each condition keeps both an ElementId value and a String value side by side. Which one
    ''' applies is decided by the code that reads it, not by the schema.
    ''' </summary>
    Public Function PropertyOptionConditionSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{796E958A-EEC3-49BC-8A94-51540AAF6D9E}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("PropertyOptionCondition")
        'rule
        builder.AddSimpleField("Rule", GetType(String))
        'target parameter
        builder.AddSimpleField("ParameterId", GetType(ElementId))
        'value as element id
        builder.AddSimpleField("AsElementId", GetType(ElementId))
        'value as string
        builder.AddSimpleField("AsString", GetType(String))
        Return builder.Finish()
    End Function
#End Region

#Region "Batch Property Option"

    ''' <summary>
    ''' Parent schema holding the list of batch option entities.
    ''' </summary>
    Public Function BatchPropertyOptionsSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{578AF20B-2F03-4C6D-9196-2EC8FC5C8F2E}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("BatchPropertyOptions")

        'array of options 
        Dim options = builder.AddArrayField("Options", GetType(Entity))
        ' Same GUID as BatchPropertyOptionSchema, which defines each entry of Options.
        options.SetSubSchemaGUID(New Guid("{1817DAEC-7C55-4374-BC9F-013750219941}"))

        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Nests three levels deep: it is an entry of BatchPropertyOptionsSchema, embeds one
    ''' PropertyOption entity with that schema's own Conditions array, and holds a list of filter
    ''' entities. Each of those filters in turn holds its own list of filter conditions.
    ''' </summary>
    Public Function BatchPropertyOptionSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{1817DAEC-7C55-4374-BC9F-013750219941}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("BatchPropertyOption")
        'GUID
        builder.AddSimpleField("GUID", GetType(Guid))
        'Name
        builder.AddSimpleField("Name", GetType(String))
        ' Category 
        builder.AddSimpleField("Category", GetType(ElementId))
        'IsDisabled
        builder.AddSimpleField("IsDisabled", GetType(Boolean))
        ' internal PropertyOption 
        Dim propertyOption = builder.AddSimpleField("PropertyOption", GetType(Entity))
        ' A single embedded entity rather than an array. Its GUID is the one built in
        ' PropertyOptionSchema, so a full property option entity goes here.
        propertyOption.SetSubSchemaGUID(New Guid("{0F63B8B0-B5BB-436C-AAB1-B9A18AE37EC7}"))

        'array of filters 
        Dim filters = builder.AddArrayField("Filters", GetType(Entity))
        ' Same GUID as BatchPropertyOptionFilterSchema, which defines each entry of Filters.
        filters.SetSubSchemaGUID(New Guid("{E13E0843-BB6D-4362-9B76-9D2CCDA158A5}"))

        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Middle level of the batch nesting: one filter is just an array of filter condition entities.
    ''' </summary>
    Public Function BatchPropertyOptionFilterSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{E13E0843-BB6D-4362-9B76-9D2CCDA158A5}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("BatchPropertyOptionFilter")

        'array of conditions 
        Dim conditions = builder.AddArrayField("Conditions", GetType(Entity))
        ' Same GUID as BatchPropertyOptionFilterConditionSchema, which defines each entry of
        ' Conditions.
        conditions.SetSubSchemaGUID(New Guid("{4EEC1D08-BBB0-4ED9-82C7-F4DBFD8C7790}"))

        Return builder.Finish()
    End Function


    ''' <summary>
    ''' Leaf of the batch nesting. Like PropertyOptionConditionSchema it stores a target parameter
    ''' with both ElementId and String values, but it has IsEqual in place of a Rule string.
    ''' </summary>
    Public Function BatchPropertyOptionFilterConditionSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{4EEC1D08-BBB0-4ED9-82C7-F4DBFD8C7790}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("BatchPropertyOptionFilterCondition")
        'target parameter
        builder.AddSimpleField("ParameterId", GetType(ElementId))
        'evaluation
        builder.AddSimpleField("IsEqual", GetType(Boolean))
        'value as element id
        builder.AddSimpleField("AsElementId", GetType(ElementId))
        'value as string
        builder.AddSimpleField("AsString", GetType(String))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' A list of Guid values, the same .NET type as the GUID field of BatchPropertyOptionSchema. It
    ''' is read and written as an IList of Guid.
    ''' </summary>
    Public Function IncludeBatchOptionsSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{B2C369C5-7676-4806-9A91-85FEADCA2029}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("IncludeBatchOptions")
        'array of GUIDS
        builder.AddArrayField("GUIDS", GetType(Guid))
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Same shape as IncludeBatchOptionsSchema, but with a separate GUID, so an element can carry
    ''' an include list and an exclude list independently.
    ''' </summary>
    Public Function ExcludeBatchOptionsSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{4DC41746-ACAB-4045-9EB6-2B3A33ED8026}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ExcludeBatchOptions")
        'array of GUIDS
        builder.AddArrayField("GUIDS", GetType(Guid))
        Return builder.Finish()
    End Function

#End Region


#Region "TextOption"

    ''' <summary>
    ''' Parent schema holding the list of text condition entities.
    ''' </summary>
    Public Function TextOptionSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{BAC6900B-EE7F-4617-AB6B-1396CADD361E}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("TextOption")

        'array of conditions 
        Dim conditions = builder.AddArrayField("Conditions", GetType(Entity))
        ' Same GUID as TextOptionConditionSchema, which defines each entry of Conditions.
        conditions.SetSubSchemaGUID(New Guid("{68F77979-3722-4F19-8E00-224946416A8B}"))

        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Child entry of TextOptionSchema. It stores three independent strings plus a ReplaceText
    ''' flag; how they are combined is decided by the reading code.
    ''' </summary>
    Public Function TextOptionConditionSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{68F77979-3722-4F19-8E00-224946416A8B}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("TextOptionCondition")
        'rule
        builder.AddSimpleField("Rule", GetType(String))

        builder.AddSimpleField("Prefix", GetType(String))
        builder.AddSimpleField("Text", GetType(String))
        builder.AddSimpleField("Suffix", GetType(String))
        builder.AddSimpleField("ReplaceText", GetType(Boolean))

        Return builder.Finish()
    End Function

#End Region


#Region "Option Label"

    ''' <summary>
    ''' Fieldless marker schema; an element either has an entity of it or does not.
    ''' </summary>
    Public Function ObjectOptionLabelSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{8D2259DA-1A5B-405A-B254-D0657B284BEE}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ObjectOptionLabel")
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Fieldless marker schema, distinguished from the other label markers only by its GUID and
    ''' name.
    ''' </summary>
    Public Function PropertyOptionLabelSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{E894A214-B191-4A86-8B29-8841B6990D31}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("PropertyOptionLabel")
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Fieldless marker schema.
    ''' </summary>
    Public Function TextOptionLabelSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{53529873-E8A8-4BAC-8435-9F20C6C4E746}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("TextOptionLabel")
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Fieldless marker schema.
    ''' </summary>
    Public Function TransformOptionLabelSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{96F4249C-0D82-4AC9-B36A-0C2A4D379491}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("TransformOptionLabel")
        Return builder.Finish()
    End Function

    ''' <summary>
    ''' Fieldless marker schema.
    ''' </summary>
    Public Function ExtOpeningAutoDimLabelSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{94EB0793-060B-441C-8FA0-5E9D3933DA3B}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ExtOpeningAutoDimLabel")
        Return builder.Finish()
    End Function

#End Region

#Region "ScopeBoxOption"
    ''' <summary>
    ''' Fieldless marker schema, paired by name with ScopeBoxOptionSchema below but not linked to it
    ''' by any GUID.
    ''' </summary>
    Public Function ScopeBoxOptionLabelSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{EC60853C-7D67-4B0B-81DD-44CB8A24B487}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ScopeBoxOptionLabel")
        Return builder.Finish()
    End Function
    ''' <summary>
    ''' Parent schema holding the list of scope box condition entities.
    ''' </summary>
    Public Function ScopeBoxOptionSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{28CE066A-A032-4C94-A581-0E0C6870D3D6}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ScopeBoxOption")
        'array of conditions 
        Dim conditions = builder.AddArrayField("Conditions", GetType(Entity))
        ' Same GUID as ScopeBoxOptionConditionSchema, which defines each entry of Conditions.
        conditions.SetSubSchemaGUID(New Guid("{93273BEA-8D81-4086-AFE8-0FB0784312C1}"))

        Return builder.Finish()
    End Function
    ''' <summary>
    ''' Child entry of ScopeBoxOptionSchema. It holds a rule and four plane references, two marked
    ''' From and two marked To, each stored as its own ElementId field.
    ''' </summary>
    Public Function ScopeBoxOptionConditionSchema() As Schema
        Dim builder = New SchemaBuilder(New Guid("{93273BEA-8D81-4086-AFE8-0FB0784312C1}"))
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("ScopeBoxOptionCondition")
        'rule
        builder.AddSimpleField("Rule", GetType(String))
        builder.AddSimpleField("FromPlane1", GetType(ElementId))
        builder.AddSimpleField("FromPlane2", GetType(ElementId))
        builder.AddSimpleField("ToPlane1", GetType(ElementId))
        builder.AddSimpleField("ToPlane2", GetType(ElementId))
        Return builder.Finish()
    End Function

#End Region

End Module
