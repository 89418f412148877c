' Defines the Revit Extensible Storage schemas used to attach settings, option rules and markers
' to elements in a Revit document. Each public function builds one schema from scratch: a fixed
' GUID, public read and write access, a schema name, then zero or more fields, and returns the
' result of Finish. Nothing is cached or shared between calls, and no function looks up a schema
' that is already registered. Parent schemas with Entity fields name a child schema by GUID, and
' every such GUID matches the GUID of another function in this module. To fill such a field, a
' caller builds the child Entity from that child function's schema first.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage

''' <summary>
''' Holds only stateless functions. Calling one twice runs a new SchemaBuilder with the same
''' hard-coded GUID each time, so callers that need the registered schema again decide themselves
''' whether to reuse it.
''' </summary>
Public Module MySchemas

#Region "Project Schemas"

  ''' <summary>
  ''' Stores a single String under the field name "Value". Callers read it with Entity.Get(Of
  ''' String)("Value") against the schema this returns.
  ''' </summary>
  Public Function LotSpecProjectFolderSchema() As Schema
    ' The GUID is what identifies the schema inside saved documents. Changing it means entities
    ' already stored under the old GUID are no longer found through this function.
    Dim schemaGuid As Guid = New Guid("{f4bf937a-a44f-4668-8d4d-12217a48cb4b}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    ' Public read and write let any add-in open entities of this schema without a vendor id. The
    ' same two access calls appear in every function below.
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    ' Schema names must be valid identifiers made of letters, digits and underscores, so spaces or
    ' punctuation here would make the builder reject the name.
    builder.SetSchemaName("LotSpecProjectFolder")
    builder.AddSimpleField("Value", GetType(String))

    ' Finish turns the builder into a fixed schema. Because a built schema cannot be altered for
    ' the same GUID, adding or renaming a field requires a new GUID rather than an edit here.
    Return builder.Finish()
  End Function
#End Region

#Region "Solve View Schemas"

  ''' <summary>
  ''' Holds one Boolean "Value". An entity of this schema reads back True or False with Get(Of
  ''' Boolean).
  ''' </summary>
  Public Function PurgeAfterSolveSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{648c99d1-7d0c-46ff-b75c-bb830c3e2453}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("PurgeAfterSolveSchema")
    builder.AddSimpleField("Value", GetType(Boolean))

    Return builder.Finish()
  End Function


  ''' <summary>
  ''' Defines no fields, so an entity of this schema carries nothing beyond its presence on an
  ''' element.
  ''' </summary>
  Public Function LotViewSheetSetSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{130A1AB9-DCE6-41AB-953D-D1EC553C5E6A}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("LotViewSheetSet")

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Holds one ElementId "Value". ElementId fields need no spec or unit, unlike the Double fields
  ''' further down.
  ''' </summary>
  Public Function PrimarySolveViewSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{442F30AA-A523-4914-8764-1BD442852C3A}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("PrimarySolveView")
    builder.AddSimpleField("Value", GetType(ElementId))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Field-less like LotViewSheetSetSchema, but under its own GUID, so both markers can sit on the
  ''' same element independently.
  ''' </summary>
  Public Function SolveViewSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{6CB8573E-800F-4F02-9A6D-28728EF52290}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("SolveView")

    Return builder.Finish()
  End Function

#End Region

#Region "Export View Schemas"

  ''' <summary>
  ''' Another field-less schema. Only the existence of the entity on an element can be tested.
  ''' </summary>
  Public Function ExportViewSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{5B3FD02B-09FE-46FF-8B1E-703CD3CC69D0}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExportView")

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Field-less, with its own GUID separate from ExportViewSchema, so the two markers are stored
  ''' and queried independently.
  ''' </summary>
  Public Function ExportFBXViewSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{25fbf45e-ff1b-45b5-8fe4-0bdc1a2de646}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExportFBXView")

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Field-less marker schema with its own GUID.
  ''' </summary>
  Public Function ExportIFCViewSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{4A553AEC-D9F2-4130-A2B8-547E9AD609DE}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExportIFCView")

    Return builder.Finish()
  End Function
  ''' <summary>
  ''' Stores the source view as a plain Integer rather than an ElementId, so converting to and from
  ''' an ElementId is left to the code that reads or writes it.
  ''' </summary>
  Public Function MasterSetViewSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{01A6282A-C29F-4F52-930C-3DF2A7909BFA}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("MasterSetView")
    ' Integer fields take no spec, so the returned FieldBuilder needs no further setup before
    ' Finish.
    Dim field As FieldBuilder = builder.AddSimpleField("SourceViewId", GetType(Integer))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Two independent String fields. An entity can hold, for example, OptionSetCode "A" together
  ''' with the name of its source view.
  ''' </summary>
  Public Function MasterSetDataSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{DC30A706-3674-47BF-9CAB-FF02FD6B7B01}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("MasterSetData")

    builder.AddSimpleField("OptionSetCode", GetType(String))
    builder.AddSimpleField("SourceViewName", GetType(String))

    Return builder.Finish()
  End Function


  ''' <summary>
  ''' Parent of a list of view-map entries. The "ViewMaps" field holds an IList(Of Entity) whose
  ''' items must all be entities of MasterSetViewMapSchema.
  ''' </summary>
  Public Function MasterSetViewMappingSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{7F1B82CF-016A-4DF0-A5DF-D3F1FC23E6C9}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("MasterSetViewMapping")

    Dim field As FieldBuilder = builder.AddArrayField("ViewMaps", GetType(Entity))
    ' This GUID must equal the one in MasterSetViewMapSchema. If either side changes alone, the
    ' array no longer accepts the child entities.
    field.SetSubSchemaGUID(New Guid("{724DCC5F-1832-4C76-A6C5-3EA0D83D5C23}"))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Child record for MasterSetViewMappingSchema, one entry per mapping. It pairs two Integer type
  ''' codes and a String value with a target parameter kept as an Integer.
  ''' </summary>
  Public Function MasterSetViewMapSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{724DCC5F-1832-4C76-A6C5-3EA0D83D5C23}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("MasterSetViewMap")

    ' Both type fields are stored as Integer. Translating them to and from any enumeration is up
    ' to the caller, since the schema holds only the numbers.
    builder.AddSimpleField("SourceValueType", GetType(Integer))
    builder.AddSimpleField("SourceViewType", GetType(Integer))
    builder.AddSimpleField("SourceValue", GetType(String))
    builder.AddSimpleField("TargetParameterId", GetType(Integer))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' An array field of String values, read and written as IList(Of String). An empty list is a
  ''' valid value.
  ''' </summary>
  Public Function ExportViewOptionSetsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{F70D271B-813C-4F4F-B5EC-E2F5C1F70081}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExportViewOptionSets")
    builder.AddArrayField("OptionSets", GetType(String))


    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Same shape as ExportViewOptionSetsSchema, a String list, but under a different GUID and field
  ''' name, so the two lists are kept apart on one element.
  ''' </summary>
  Public Function SolvedProjectOptionsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{2E5BF473-6DCD-4C70-8E32-FD76C6BA36A2}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("SolvedProjectOptions")

    builder.AddArrayField("Options", GetType(String))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Holds one ElementId "Value". A stored ElementId can point to an element that was later
  ''' deleted, so readers look it up in the document before use.
  ''' </summary>
  Public Function ExportDWGSettingsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{C1E96F47-02A9-41D2-A781-5C39442B6883}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExportDWGSettings")

    builder.AddSimpleField("Value", GetType(ElementId))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Single ElementId "Value", the same layout as the following schemas up to
  ''' IntAutoDimOffsetLineStyleSchema. Only the GUID and name tell them apart.
  ''' </summary>
  Public Function OptionSetViewTemplateSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{C3803BA2-6BFA-46BE-847B-834295A5D79A}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("OptionSetViewTemplate")
    builder.AddSimpleField("Value", GetType(ElementId))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Single ElementId "Value" under its own GUID.
  ''' </summary>
  Public Function OptionSetScopeBoxSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{8FB49268-E12C-4C85-AC7E-892E6D85D6DA}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("OptionSetScopeBox")
    builder.AddSimpleField("Value", GetType(ElementId))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Single ElementId "Value" under its own GUID.
  ''' </summary>
  Public Function OptionLabelTextTypeSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{30BBDD3D-CA9C-45DA-B382-491F187EC3BF}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("OptionLabelTextType")
    builder.AddSimpleField("Value", GetType(ElementId))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Single ElementId "Value". The schema name below is used exactly as written, and readers match
  ''' it only if they use the same spelling.
  ''' </summary>
  Public Function OptionLabelLineStyleSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{2D4A784F-4FA4-40A6-88BE-B6C3E97760B5}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("OptionLabelLineStlye")
    builder.AddSimpleField("Value", GetType(ElementId))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Single ElementId "Value" under its own GUID.
  ''' </summary>
  Public Function IntAutoDimReferenceLineStyleSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{72C548DF-2DDD-4E59-9235-AB056CCE4EF4}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("IntAutoDimReferenceLineStlye")
    builder.AddSimpleField("Value", GetType(ElementId))

    Return builder.Finish()
  End Function


  ''' <summary>
  ''' Single ElementId "Value" under its own GUID.
  ''' </summary>
  Public Function IntAutoDimOffsetLineStyleSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{3bcdaaee-24f5-4e20-a04d-aaaeb4612ba8}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("IntAutoDimOffsetLineStlye")
    builder.AddSimpleField("Value", GetType(ElementId))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Holds one Integer "Value". What each number means is decided by the code that reads it, not by
  ''' the schema.
  ''' </summary>
  Public Function IntAutoDimWallModeSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{a6037b17-fdb9-48ee-87a0-29f7cda55749}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("IntAutoDimWallMode")
    builder.AddSimpleField("Value", GetType(Integer))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Single String "Value". This and the next five functions share this exact layout and differ
  ''' only in GUID and name, so each kind of setting is stored and cleared separately.
  ''' </summary>
  Public Function IntAutoDimHideDimensionsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{c8ea65f5-2b1d-4c6b-8fe0-df747abe8f41}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("IntAutoDimHideDimensions")
    builder.AddSimpleField("Value", GetType(String))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Same single-String layout as IntAutoDimHideDimensionsSchema, with its own GUID.
  ''' </summary>
  Public Function ExtOpgAutoDimHideDimensionsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{71839b0d-6c72-4283-b220-f3eb28c238f5}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExtOpgAutoDimHideDimensions")
    builder.AddSimpleField("Value", GetType(String))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Same single-String layout, with its own GUID.
  ''' </summary>
  Public Function ExtWallAutoDimHideDimensionsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{e1dd215a-3cf5-4a80-97de-dbdaf7330156}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExtWallAutoDimHideDimensions")
    builder.AddSimpleField("Value", GetType(String))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Same single-String layout, with its own GUID.
  ''' </summary>
  Public Function IntAutoDimRelocateDimensionsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{17d3ab2a-60b1-460e-8091-47b60d49691c}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("IntAutoDimRelocateDimensions")
    builder.AddSimpleField("Value", GetType(String))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Same single-String layout, with its own GUID.
  ''' </summary>
  Public Function ExtOpgAutoDimRelocateDimensionsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{e76c641b-3653-467c-96c7-dfddd1121494}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExtOpgAutoDimRelocateDimensions")
    builder.AddSimpleField("Value", GetType(String))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Same single-String layout, with its own GUID.
  ''' </summary>
  Public Function ExtWallAutoDimRelocateDimensionsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{4e07a141-47a0-4c49-958b-0c1bcf0d0f7a}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExtWallAutoDimRelocateDimensions")
    builder.AddSimpleField("Value", GetType(String))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Combines a Boolean flag with a list of per-wall-type entries. A stored entity can set the flag
  ''' to True and still carry entries, because the schema enforces no link between the two fields.
  ''' </summary>
  Public Function IntAutoDimWallTypeOverridesSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{c2271e4c-3aea-4a94-9988-853dda50723b}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("IntAutoDimWallTypeOverrides")
    builder.AddSimpleField("IgnoreProjectWallTypeOverrides", GetType(Boolean))
    Dim field As FieldBuilder = builder.AddArrayField("WallTypeOverrides", GetType(Entity))
    ' Must match the GUID in IntAutoDimWallTypeOverrideSchema, so that the "WallTypeOverrides"
    ' list accepts only those child entities.
    field.SetSubSchemaGUID(New Guid("{2f86826d-d3d1-4bdf-b138-7f402918bcce}"))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Child entry pairing a wall type's ElementId with an Integer. For example, one entry could hold
  ''' a wall type id with Value 1 and another a different id with Value 0. The schema does not stop
  ''' two entries from naming the same wall type.
  ''' </summary>
  Public Function IntAutoDimWallTypeOverrideSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{2f86826d-d3d1-4bdf-b138-7f402918bcce}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("IntAutoDimWallTypeOverride")
    builder.AddSimpleField("WallTypeId", GetType(ElementId))
    builder.AddSimpleField("Value", GetType(Integer))
    Return builder.Finish()
  End Function


  ''' <summary>
  ''' Parent holding only a list of per-view entries, with no flag, unlike
  ''' IntAutoDimWallTypeOverridesSchema.
  ''' </summary>
  Public Function IntAutoDimWallInstanceOverridesSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{65584f2c-c57c-4e43-89ac-baa18f981baf}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("IntAutoDimWallInstanceOverrides")
    Dim field As FieldBuilder = builder.AddArrayField("WallInstanceOverrides", GetType(Entity))
    ' Must equal the GUID of IntAutoDimWallInstanceOverrideSchema, so that the list holds that
    ' child type.
    field.SetSubSchemaGUID(New Guid("{5a76dd5e-9668-4388-b742-5ae18e9dd5e0}"))
    Return builder.Finish()
  End Function


  ''' <summary>
  ''' Child entry pairing a view's ElementId with an Integer "Value". It has the same shape as the
  ''' wall-type child but a different key field and GUID.
  ''' </summary>
  Public Function IntAutoDimWallInstanceOverrideSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{5a76dd5e-9668-4388-b742-5ae18e9dd5e0}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("IntAutoDimWallInstanceOverride")
    builder.AddSimpleField("ViewId", GetType(ElementId))
    builder.AddSimpleField("Value", GetType(Integer))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Single ElementId "Value" under its own GUID.
  ''' </summary>
  Public Function AutoDimWallTypeSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{F6BB0693-228B-4144-9DCA-F1A0E4663BA7}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("AutoDimWallType")
    builder.AddSimpleField("Value", GetType(ElementId))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Single ElementId "Value" under its own GUID.
  ''' </summary>
  Public Function AutoDimOpeningTypeSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{A5B6BF81-2F74-4633-9CBA-FCCB4817CE4B}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("AutoDimOpeningType")
    builder.AddSimpleField("Value", GetType(ElementId))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Single ElementId "Value" under its own GUID.
  ''' </summary>
  Public Function AutoDimIntTypeSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{69cc6417-baf6-4687-a4e2-bb5786322887}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("AutoDimIntType")
    builder.AddSimpleField("Value", GetType(ElementId))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Eight Double fields, four offsets and four spacings, one per side. Each is tagged as a length,
  ''' so readers and writers must pass a unit to Get and Set.
  ''' </summary>
  Public Function AutoDimSpacingSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{CC4E23D5-AF00-4B1C-9B83-EC827C0FEE5B}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("AutoDimSpacing")

    Dim field As FieldBuilder

    field = builder.AddSimpleField("FrontOffset", GetType(Double))
    ' Double fields require a spec. With Length, values are stored in internal feet. For example,
    ' writing 600 with UnitTypeId.Millimeters stores 600 / 304.8 ≈ 1.9685, and reading with
    ' UnitTypeId.Feet returns that number.
    field.SetSpec(SpecTypeId.Length)
    field = builder.AddSimpleField("BackOffset", GetType(Double))
    field.SetSpec(SpecTypeId.Length)
    field = builder.AddSimpleField("LeftOffset", GetType(Double))
    field.SetSpec(SpecTypeId.Length)
    field = builder.AddSimpleField("RightOffset", GetType(Double))
    field.SetSpec(SpecTypeId.Length)


    ' The spacing fields follow the same rule as the offsets. Leaving SetSpec off any one of them
    ' would make Finish reject the schema.
    field = builder.AddSimpleField("FrontSpacing", GetType(Double))
    field.SetSpec(SpecTypeId.Length)
    field = builder.AddSimpleField("BackSpacing", GetType(Double))
    field.SetSpec(SpecTypeId.Length)
    field = builder.AddSimpleField("LeftSpacing", GetType(Double))
    field.SetSpec(SpecTypeId.Length)
    field = builder.AddSimpleField("RightSpacing", GetType(Double))
    field.SetSpec(SpecTypeId.Length)

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Four Boolean flags and four String rules, one of each per side. Neither type needs a spec, so
  ''' the FieldBuilder results are not configured further.
  ''' </summary>
  Public Function ExtAutoDimHideOverallSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{5dfe8351-a9dc-47b5-86f1-d022169ef214}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExtAutoDimHideOverall")

    Dim field As FieldBuilder
    field = builder.AddSimpleField("HideFront", GetType(Boolean))
    field = builder.AddSimpleField("HideBack", GetType(Boolean))
    field = builder.AddSimpleField("HideLeft", GetType(Boolean))
    field = builder.AddSimpleField("HideRight", GetType(Boolean))

    ' Each side's rule is a separate String. A side can carry a rule while its Hide flag is False,
    ' because the schema keeps the two independent.
    field = builder.AddSimpleField("HideFrontRule", GetType(String))
    field = builder.AddSimpleField("HideBackRule", GetType(String))
    field = builder.AddSimpleField("HideLeftRule", GetType(String))
    field = builder.AddSimpleField("HideRightRule", GetType(String))



    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Parent whose "Conditions" list holds ExtOpeningAutoDimConditionSchema entities.
  ''' </summary>
  Public Function ExtOpeningAutoDimSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{0651B18A-F04A-41DF-8272-B616443C09ED}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExtOpeningAutoDim")

    Dim field As FieldBuilder
    field = builder.AddArrayField("Conditions", GetType(Entity))
    ' Must match the GUID in ExtOpeningAutoDimConditionSchema. The name registered there differs
    ' from the function name, but only the GUID links the two.
    field.SetSubSchemaGUID(New Guid("{E58FF566-D3D9-4A8E-BE3C-59FFAE2F3EFA}"))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' One condition for opening dimensions: a view id, four side flags, three dimension-position
  ''' flags and a rule string. All of them are independent simple fields with no spec.
  ''' </summary>
  Public Function ExtOpeningAutoDimConditionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{E58FF566-D3D9-4A8E-BE3C-59FFAE2F3EFA}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExtOpeningAutoDimConditions")

    ' The view is kept as an ElementId, so the condition can be tied to one view and checked
    ' against the document when read.
    builder.AddSimpleField("View", GetType(ElementId))
    builder.AddSimpleField("IsFront", GetType(Boolean))
    builder.AddSimpleField("IsBack", GetType(Boolean))
    builder.AddSimpleField("IsLeft", GetType(Boolean))
    builder.AddSimpleField("IsRight", GetType(Boolean))
    builder.AddSimpleField("DimLeft", GetType(Boolean))
    builder.AddSimpleField("DimRight", GetType(Boolean))
    builder.AddSimpleField("DimCenter", GetType(Boolean))
    builder.AddSimpleField("Rule", GetType(String))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Pairs an ElementId for an offset line with an Integer orientation code. The code's meaning is
  ''' left to the caller.
  ''' </summary>
  Public Function InteriorAutoDimLineSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{18cbf390-46ea-4369-a0fd-5be53d4b433e}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("InteriorAutoDimLine")

    builder.AddSimpleField("OffsetLineId", GetType(ElementId))
    builder.AddSimpleField("ExteriorOrientation", GetType(Integer))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Single ElementId "Value" under its own GUID.
  ''' </summary>
  Public Function ReferencePlaneSubCategorySchema() As Schema
    Dim schemaGuid As Guid = New Guid("{830C8FC5-3A73-4DEC-AFF9-3C3EB1AD4BA3}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ReferencePlaneSubCategory")

    builder.AddSimpleField("Value", GetType(ElementId))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Parent whose "Conditions" list holds GlobalParameterOptionConditionSchema entities.
  ''' </summary>
  Public Function GlobalParameterOptionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{1E053A2C-FD36-456C-86AE-70D5E9C32B1E}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("GlobalParameterOption")

    Dim field As FieldBuilder
    field = builder.AddArrayField("Conditions", GetType(Entity))
    ' Must match the GUID of GlobalParameterOptionConditionSchema.
    field.SetSubSchemaGUID(New Guid("{0E993A60-7C95-47B3-9B53-BA7ED3529568}"))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Each condition pairs a rule string with a value kept as text, so any value type must be turned
  ''' into a String before it is stored.
  ''' </summary>
  Public Function GlobalParameterOptionConditionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{0E993A60-7C95-47B3-9B53-BA7ED3529568}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("GlobalParameterOptionCondition")

    builder.AddSimpleField("Rule", GetType(String))
    builder.AddSimpleField("ValueAsString", GetType(String))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Parent whose "Options" list holds WorksetOptionSchema entities.
  ''' </summary>
  Public Function WorksetOptionsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{4df0f78d-b95c-417c-abb0-41990a9f46c0}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("WorksetOptions")

    Dim field As FieldBuilder
    field = builder.AddArrayField("Options", GetType(Entity))
    ' Must equal the GUID in WorksetOptionSchema.
    field.SetSubSchemaGUID(New Guid("{3a54da8e-87f8-4099-b272-7143fe4aba92}"))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' The workset is kept as a plain Integer alongside a rule string, so converting to and from a
  ''' WorksetId is up to the caller.
  ''' </summary>
  Public Function WorksetOptionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{3a54da8e-87f8-4099-b272-7143fe4aba92}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("WorksetOption")

    builder.AddSimpleField("WorksetId", GetType(Integer))
    builder.AddSimpleField("Rule", GetType(String))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Holds only a rule string, with no list of conditions, unlike the other option schemas around
  ''' it.
  ''' </summary>
  Public Function ObjectOptionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{E827838D-BECE-4D56-B6E2-17D8DAD1A091}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ObjectOption")
    builder.AddSimpleField("Rule", GetType(String))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Parent whose "Conditions" list holds TransformOptionConditionSchema entities.
  ''' </summary>
  Public Function TransformOptionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{CE5159F9-8BC0-4D4B-BA9E-B31A59BD683D}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("TransformOption")

    Dim field As FieldBuilder
    field = builder.AddArrayField("Conditions", GetType(Entity))
    ' Must equal the GUID in TransformOptionConditionSchema.
    field.SetSubSchemaGUID(New Guid("{E2786AD9-62B9-42A2-B005-E22D72B9E990}"))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' One transform step: a rule, an optional translation by X, Y and Z, an optional rotation
  ''' between two plane ids by an angle, an optional mirror about a plane, and a copy flag. Each
  ''' Boolean decides whether its group of values applies.
  ''' </summary>
  Public Function TransformOptionConditionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{E2786AD9-62B9-42A2-B005-E22D72B9E990}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("TransformOptionCondition")

    Dim field As FieldBuilder
    builder.AddSimpleField("Rule", GetType(String))
    builder.AddSimpleField("Translate", GetType(Boolean))
    ' X, Y and Z are lengths in internal feet. A move of 1000 mm written with
    ' UnitTypeId.Millimeters is stored as about 3.2808.
    field = builder.AddSimpleField("X", GetType(Double))
    field.SetSpec(SpecTypeId.Length)
    field = builder.AddSimpleField("Y", GetType(Double))
    field.SetSpec(SpecTypeId.Length)
    field = builder.AddSimpleField("Z", GetType(Double))
    field.SetSpec(SpecTypeId.Length)
    builder.AddSimpleField("Rotate", GetType(Boolean))
    builder.AddSimpleField("RotatePlane1", GetType(ElementId))
    builder.AddSimpleField("RotatePlane2", GetType(ElementId))
    ' Angle fields are stored in radians. Writing 90 with UnitTypeId.Degrees stores about 1.5708.
    field = builder.AddSimpleField("RotateAngle", GetType(Double))
    field.SetSpec(SpecTypeId.Angle)
    builder.AddSimpleField("Mirror", GetType(Boolean))
    ' The mirror plane is a separate ElementId from the two rotate planes, so mirror and rotate
    ' can refer to different elements.
    builder.AddSimpleField("MirrorPlane", GetType(ElementId))
    builder.AddSimpleField("Copy", GetType(Boolean))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Parent whose "Conditions" list holds PropertyOptionConditionSchema entities.
  ''' BatchPropertyOptionSchema also embeds this schema by its GUID.
  ''' </summary>
  Public Function PropertyOptionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{0F63B8B0-B5BB-436C-AAB1-B9A18AE37EC7}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("PropertyOption")

    Dim field As FieldBuilder
    field = builder.AddArrayField("Conditions", GetType(Entity))
    ' Must equal the GUID in PropertyOptionConditionSchema.
    field.SetSubSchemaGUID(New Guid("{796E958A-EEC3-49BC-8A94-51540AAF6D9E}"))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' A rule, the target parameter's ElementId, and the value kept both as an ElementId and as a
  ''' String. This lets one condition hold either an element-valued or a text value.
  ''' </summary>
  Public Function PropertyOptionConditionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{796E958A-EEC3-49BC-8A94-51540AAF6D9E}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("PropertyOptionCondition")

    builder.AddSimpleField("Rule", GetType(String))
    builder.AddSimpleField("ParameterId", GetType(ElementId))
    builder.AddSimpleField("AsElementId", GetType(ElementId))
    builder.AddSimpleField("AsString", GetType(String))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Parent whose "Options" list holds BatchPropertyOptionSchema entities.
  ''' </summary>
  Public Function BatchPropertyOptionsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{578AF20B-2F03-4C6D-9196-2EC8FC5C8F2E}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("BatchPropertyOptions")

    Dim field As FieldBuilder
    field = builder.AddArrayField("Options", GetType(Entity))
    ' Must equal the GUID in BatchPropertyOptionSchema.
    field.SetSubSchemaGUID(New Guid("{1817DAEC-7C55-4374-BC9F-013750219941}"))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' One batch option: its own Guid, a name, a category ElementId and a disabled flag, plus one
  ''' embedded PropertyOption entity and a list of filter entities. This makes it three levels deep
  ''' with its filter conditions.
  ''' </summary>
  Public Function BatchPropertyOptionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{1817DAEC-7C55-4374-BC9F-013750219941}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("BatchPropertyOption")

    ' Guid is a directly supported simple field type, so the option's identity is stored without
    ' conversion to text.
    builder.AddSimpleField("GUID", GetType(Guid))
    builder.AddSimpleField("Name", GetType(String))
    builder.AddSimpleField("Category", GetType(ElementId))
    builder.AddSimpleField("IsDisabled", GetType(Boolean))

    Dim field As FieldBuilder
    ' A simple, not array, Entity field holds exactly one child entity. The sub-schema GUID below
    ' is the one PropertyOptionSchema registers.
    field = builder.AddSimpleField("PropertyOption", GetType(Entity))
    field.SetSubSchemaGUID(New Guid("{0F63B8B0-B5BB-436C-AAB1-B9A18AE37EC7}"))

    Dim field2 As FieldBuilder
    field2 = builder.AddArrayField("Filters", GetType(Entity))
    ' Must equal the GUID in BatchPropertyOptionFilterSchema.
    field2.SetSubSchemaGUID(New Guid("{E13E0843-BB6D-4362-9B76-9D2CCDA158A5}"))

    Return builder.Finish()

  End Function

  ''' <summary>
  ''' Filter holding a "Conditions" list of BatchPropertyOptionFilterConditionSchema entities.
  ''' </summary>
  Public Function BatchPropertyOptionFilterSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{E13E0843-BB6D-4362-9B76-9D2CCDA158A5}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("BatchPropertyOptionFilter")

    Dim field As FieldBuilder
    field = builder.AddArrayField("Conditions", GetType(Entity))
    ' Must equal the GUID in BatchPropertyOptionFilterConditionSchema.
    field.SetSubSchemaGUID(New Guid("{4EEC1D08-BBB0-4ED9-82C7-F4DBFD8C7790}"))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' A parameter id, an equality flag, and the compared value as both ElementId and String. With
  ''' IsEqual it records whether a match or a mismatch is wanted.
  ''' </summary>
  Public Function BatchPropertyOptionFilterConditionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{4EEC1D08-BBB0-4ED9-82C7-F4DBFD8C7790}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("BatchPropertyOptionFilterCondition")

    builder.AddSimpleField("ParameterId", GetType(ElementId))

    builder.AddSimpleField("IsEqual", GetType(Boolean))

    builder.AddSimpleField("AsElementId", GetType(ElementId))
    builder.AddSimpleField("AsString", GetType(String))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' List of Guid values, read and written as IList(Of Guid).
  ''' </summary>
  Public Function IncludeBatchOptionsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{B2C369C5-7676-4806-9A91-85FEADCA2029}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("IncludeBatchOptions")
    builder.AddArrayField("GUIDS", GetType(Guid))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Same layout and field name as IncludeBatchOptionsSchema, but a different GUID. Both lists can
  ''' therefore be stored on one element without overwriting each other.
  ''' </summary>
  Public Function ExcludeBatchOptionsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{4DC41746-ACAB-4045-9EB6-2B3A33ED8026}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExcludeBatchOptions")
    builder.AddArrayField("GUIDS", GetType(Guid))
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Parent whose "Conditions" list holds TextOptionConditionSchema entities.
  ''' </summary>
  Public Function TextOptionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{BAC6900B-EE7F-4617-AB6B-1396CADD361E}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("TextOption")

    Dim field As FieldBuilder
    field = builder.AddArrayField("Conditions", GetType(Entity))
    ' Must equal the GUID in TextOptionConditionSchema.
    field.SetSubSchemaGUID(New Guid("{68F77979-3722-4F19-8E00-224946416A8B}"))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' A rule, three text parts and a ReplaceText flag. All four strings are independent fields, so
  ''' an empty prefix or suffix is stored as its own value.
  ''' </summary>
  Public Function TextOptionConditionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{68F77979-3722-4F19-8E00-224946416A8B}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("TextOptionCondition")

    builder.AddSimpleField("Rule", GetType(String))
    builder.AddSimpleField("Prefix", GetType(String))
    builder.AddSimpleField("Text", GetType(String))
    builder.AddSimpleField("Suffix", GetType(String))
    builder.AddSimpleField("ReplaceText", GetType(Boolean))


    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Field-less marker schema. This and the label schemas after it differ only in GUID and name.
  ''' </summary>
  Public Function ObjectOptionLabelSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{8D2259DA-1A5B-405A-B254-D0657B284BEE}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ObjectOptionLabel")

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Field-less marker schema with its own GUID.
  ''' </summary>
  Public Function PropertyOptionLabelSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{E894A214-B191-4A86-8B29-8841B6990D31}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("PropertyOptionLabel")

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Field-less marker schema with its own GUID.
  ''' </summary>
  Public Function TextOptionLabelSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{53529873-E8A8-4BAC-8435-9F20C6C4E746}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("TextOptionLabel")

    Return builder.Finish()
  End Function


  ''' <summary>
  ''' Field-less marker schema. The differently named local GUID variable makes no difference to the
  ''' result.
  ''' </summary>
  Public Function TransformOptionLabelSchema() As Schema
    Dim TransformOptionLabelGUID As Guid = New Guid("{96F4249C-0D82-4AC9-B36A-0C2A4D379491}")
    Dim builder As SchemaBuilder = New SchemaBuilder(TransformOptionLabelGUID)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("TransformOptionLabel")
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Field-less marker schema with its own GUID.
  ''' </summary>
  Public Function ExtOpeningAutoDimLabelSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{94EB0793-060B-441C-8FA0-5E9D3933DA3B}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ExtOpeningAutoDimLabel")
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Field-less marker schema with its own GUID.
  ''' </summary>
  Public Function IntAutoDimLineLabelsSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{ba8b303d-58e7-4a39-8b5c-117f3d7b2bab}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("IntAutoDimLineLabels")
    Return builder.Finish()
  End Function


  ''' <summary>
  ''' Field-less marker schema with its own GUID.
  ''' </summary>
  Public Function IntAutoDimWallOverrideLabelSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{8626f72a-ba1c-46b9-a012-0a1476a6ee6f}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("IntAutoDimWallOverrideLabel")
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Field-less marker schema with its own GUID.
  ''' </summary>
  Public Function ScopeBoxOptionLabelSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{EC60853C-7D67-4B0B-81DD-44CB8A24B487}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ScopeBoxOptionLabel")
    Return builder.Finish()
  End Function

  ''' <summary>
  ''' Parent whose "Conditions" list holds ScopeBoxOptionConditionSchema entities.
  ''' </summary>
  Public Function ScopeBoxOptionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{28CE066A-A032-4C94-A581-0E0C6870D3D6}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ScopeBoxOption")

    Dim field As FieldBuilder
    field = builder.AddArrayField("Conditions", GetType(Entity))
    ' Must equal the GUID in ScopeBoxOptionConditionSchema.
    field.SetSubSchemaGUID(New Guid("{93273BEA-8D81-4086-AFE8-0FB0784312C1}"))

    Return builder.Finish()
  End Function

  ''' <summary>
  ''' A rule plus two "from" and two "to" plane ElementIds. Any of the four ids may refer to an
  ''' element that no longer exists when read.
  ''' </summary>
  Public Function ScopeBoxOptionConditionSchema() As Schema
    Dim schemaGuid As Guid = New Guid("{93273BEA-8D81-4086-AFE8-0FB0784312C1}")
    Dim builder As SchemaBuilder = New SchemaBuilder(schemaGuid)
    builder.SetReadAccessLevel(AccessLevel.Public)
    builder.SetWriteAccessLevel(AccessLevel.Public)
    builder.SetSchemaName("ScopeBoxOptionCondition")

    builder.AddSimpleField("Rule", GetType(String))
    builder.AddSimpleField("FromPlane1", GetType(ElementId))
    builder.AddSimpleField("FromPlane2", GetType(ElementId))
    builder.AddSimpleField("ToPlane1", GetType(ElementId))
    builder.AddSimpleField("ToPlane2", GetType(ElementId))

    Return builder.Finish()
  End Function

#End Region

End Module
