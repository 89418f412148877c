' Stand-in for the Revit API (RevitAPI.dll): extensible storage (schemas registered once per GUID, entities of field values).
' Doubles on a field with a spec are kept in internal units (feet, radians) and read back in the unit asked for.
Imports System.Collections.Generic

Namespace Autodesk.Revit.DB.ExtensibleStorage

    Public Class Field
        Friend Sub New(schema As Schema, b As FieldBuilder)
            Me.Schema = schema
            FieldName = b._name
            ValueType = b._valueType
            KeyType = b._keyType
            ContainerType = b._container
            SubSchemaGUID = b._subSchema
            _spec = b._spec
        End Sub

        Friend ReadOnly _spec As ForgeTypeId

        Public ReadOnly Property Schema As Schema
        Public ReadOnly Property FieldName As String
        Public ReadOnly Property ValueType As Type
        Public ReadOnly Property KeyType As Type
        Public ReadOnly Property ContainerType As ContainerType
        Public ReadOnly Property SubSchemaGUID As Guid

        ''' <summary>The empty value Get returns for a field never set.</summary>
        Friend Function DefaultValue() As Object
            Select Case ContainerType
                Case ContainerType.Array
                    Return Activator.CreateInstance(GetType(List(Of )).MakeGenericType(ValueType))
                Case ContainerType.Map
                    Return Activator.CreateInstance(GetType(Dictionary(Of ,)).MakeGenericType(KeyType, ValueType))
            End Select
            If ValueType Is GetType(String) Then Return ""
            If ValueType Is GetType(ElementId) Then Return ElementId.InvalidElementId
            If ValueType Is GetType(Entity) Then Return New Entity()
            If ValueType Is GetType(XYZ) Then Return XYZ.Zero
            If ValueType Is GetType(UV) Then Return New UV()
            Return Activator.CreateInstance(ValueType)
        End Function

        ''' <summary>The type Get/Set must be called with for this field.</summary>
        Friend Function AccessType() As Type
            Select Case ContainerType
                Case ContainerType.Array
                    Return GetType(IList(Of )).MakeGenericType(ValueType)
                Case ContainerType.Map
                    Return GetType(IDictionary(Of ,)).MakeGenericType(KeyType, ValueType)
            End Select
            Return ValueType
        End Function
    End Class

    Public Class FieldBuilder
        Friend _name As String
        Friend _valueType As Type
        Friend _keyType As Type
        Friend _container As ContainerType
        Friend _subSchema As Guid
        Friend _spec As ForgeTypeId

        Friend Sub New(name As String, container As ContainerType, valueType As Type, Optional keyType As Type = Nothing)
            _name = name
            _container = container
            _valueType = valueType
            _keyType = keyType
        End Sub

        Public Function SetSpec(spec As ForgeTypeId) As FieldBuilder
            If _valueType IsNot GetType(Double) AndAlso _valueType IsNot GetType(XYZ) AndAlso _valueType IsNot GetType(UV) Then
                Throw New Autodesk.Revit.Exceptions.InvalidOperationException("Only floating-point fields take a spec.")
            End If
            _spec = spec
            Return Me
        End Function

        Public Function SetSubSchemaGUID(guid As Guid) As FieldBuilder
            _subSchema = guid
            Return Me
        End Function

    End Class

    Public Class SchemaBuilder
        Private ReadOnly _guid As Guid
        Private _name As String
        ''' <summary>
        ''' The read and write access levels are stored and exposed, but Entity.CheckField never
        ''' looks at them, so any caller can read and write every field; Revit refuses access to
        ''' Vendor or Application level fields from an add-in whose vendor or application does not
        ''' match.
        ''' </summary>
        Private _read As AccessLevel = AccessLevel.Public
        Private _write As AccessLevel = AccessLevel.Public
        Private ReadOnly _fields As New List(Of FieldBuilder)

        Public Sub New(guid As Guid)
            _guid = guid
        End Sub

        Public Function SetSchemaName(name As String) As SchemaBuilder
            If String.IsNullOrEmpty(name) OrElse Not Char.IsLetter(name(0)) OrElse Not name.All(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c) Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The schema name is not valid.")
            End If
            _name = name
            Return Me
        End Function

        Public Function SetReadAccessLevel(level As AccessLevel) As SchemaBuilder
            _read = level
            Return Me
        End Function

        Public Function SetWriteAccessLevel(level As AccessLevel) As SchemaBuilder
            _write = level
            Return Me
        End Function

        Private Function AddField(b As FieldBuilder) As FieldBuilder
            If _fields.Any(Function(f) f._name = b._name) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("A field named " & b._name & " already exists.")
            _fields.Add(b)
            Return b
        End Function

        Public Function AddSimpleField(name As String, valueType As Type) As FieldBuilder
            Return AddField(New FieldBuilder(name, ContainerType.Simple, valueType))
        End Function

        Public Function AddArrayField(name As String, valueType As Type) As FieldBuilder
            Return AddField(New FieldBuilder(name, ContainerType.Array, valueType))
        End Function

        Public Function AddMapField(name As String, keyType As Type, valueType As Type) As FieldBuilder
            Return AddField(New FieldBuilder(name, ContainerType.Map, valueType, keyType))
        End Function

        ''' <summary>Registers the schema; a GUID registered before gives back the schema already registered.</summary>
        Public Function Finish() As Schema
            SyncLock Schema._registry
                Dim existing As Schema = Nothing
                If Schema._registry.TryGetValue(_guid, existing) Then Return existing
                If _name Is Nothing Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The schema has no name.")
                Dim s As New Schema(_guid, _name, _read, _write, _fields)
                Schema._registry(_guid) = s
                Return s
            End SyncLock
        End Function
    End Class

    ''' <summary>
    ''' Schemas here can only be built, looked up by GUID and asked for their fields; Revit's Schema
    ''' also lists and erases schemas.
    ''' </summary>
    Public Class Schema
        Friend Shared ReadOnly _registry As New Dictionary(Of Guid, Schema)
        Private ReadOnly _fields As List(Of Field)

        Friend Sub New(guid As Guid, name As String, read As AccessLevel, write As AccessLevel, fields As IEnumerable(Of FieldBuilder))
            Me.GUID = guid
            SchemaName = name
            ReadAccessLevel = read
            WriteAccessLevel = write
            _fields = fields.Select(Function(b) New Field(Me, b)).ToList()
        End Sub

        Public ReadOnly Property GUID As Guid
        Public ReadOnly Property SchemaName As String
        Public ReadOnly Property ReadAccessLevel As AccessLevel
        Public ReadOnly Property WriteAccessLevel As AccessLevel

        Public Function GetField(name As String) As Field
            Return _fields.FirstOrDefault(Function(f) f.FieldName = name)
        End Function

        Public Function ListFields() As IList(Of Field)
            Return _fields.ToList()
        End Function

        Public Shared Function Lookup(guid As Guid) As Schema
            SyncLock _registry
                Dim s As Schema = Nothing
                _registry.TryGetValue(guid, s)
                Return s
            End SyncLock
        End Function

    End Class

    ''' <summary>The values of one schema's fields; Elements keep copies of the entities set on them.</summary>
    Public Class Entity
        Friend ReadOnly _schemaGuid As Guid
        Friend ReadOnly _values As New Dictionary(Of String, Object)

        Public Sub New()
        End Sub

        Public Sub New(schema As Schema)
            If schema Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentNullException("schema")
            _schemaGuid = schema.GUID
        End Sub

        Public Sub New(schemaGuid As Guid)
            If Schema.Lookup(schemaGuid) Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("No schema is registered with this GUID.")
            _schemaGuid = schemaGuid
        End Sub

        Public Sub New(other As Entity)
            _schemaGuid = other._schemaGuid
            For Each kv In other._values
                _values(kv.Key) = CopyValue(kv.Value)
            Next
        End Sub

        Public ReadOnly Property Schema As Schema
            Get
                Return Schema.Lookup(_schemaGuid)
            End Get
        End Property

        Public ReadOnly Property SchemaGUID As Guid
            Get
                Return _schemaGuid
            End Get
        End Property

        Public Function IsValid() As Boolean
            Return _schemaGuid <> Guid.Empty AndAlso Schema IsNot Nothing
        End Function

        Friend Shared Function CopyValue(v As Object) As Object
            If TypeOf v Is Entity Then Return New Entity(DirectCast(v, Entity))
            If TypeOf v Is IList Then
                Dim src = DirectCast(v, IList)
                Dim itemType = If(v.GetType().IsArray, v.GetType().GetElementType(), v.GetType().GetGenericArguments()(0))
                Dim dst = DirectCast(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(itemType)), IList)
                For Each item In src
                    dst.Add(CopyValue(item))
                Next
                Return dst
            End If
            If TypeOf v Is IDictionary Then
                Dim src = DirectCast(v, IDictionary)
                Dim args = v.GetType().GetGenericArguments()
                Dim dst = DirectCast(Activator.CreateInstance(GetType(Dictionary(Of ,)).MakeGenericType(args(0), args(1))), IDictionary)
                For Each k In src.Keys
                    dst(k) = CopyValue(src(k))
                Next
                Return dst
            End If
            Return v
        End Function

        Private Function CheckField(field As Field, t As Type, unit As ForgeTypeId) As Field
            If Not IsValid() Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The entity is not valid.")
            If field Is Nothing OrElse field.Schema.GUID <> _schemaGuid Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The field does not belong to the entity's schema.")
            If t IsNot field.AccessType() Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The field " & field.FieldName & " holds " & field.AccessType().Name & ", not " & t.Name & ".")
            If field._spec IsNot Nothing AndAlso unit Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The field " & field.FieldName & " needs a unit.")
            If field._spec Is Nothing AndAlso unit IsNot Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The field " & field.FieldName & " has no spec, so it takes no unit.")
            Return field
        End Function

        Private Function FieldNamed(name As String) As Field
            Dim s = Schema
            Dim f = If(s Is Nothing, Nothing, s.GetField(name))
            If f Is Nothing AndAlso IsValid() Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The schema has no field named " & name & ".")
            Return f
        End Function

        Private Shared Function Scale(v As Object, factor As Double) As Object
            If TypeOf v Is Double Then Return CDbl(v) * factor
            If TypeOf v Is XYZ Then Return DirectCast(v, XYZ).Multiply(factor)
            If TypeOf v Is UV Then
                Dim uv = DirectCast(v, UV)
                Return New UV(uv.U * factor, uv.V * factor)
            End If
            Return v
        End Function

        Public Function [Get](Of FieldType)(field As Field, unit As ForgeTypeId) As FieldType
            CheckField(field, GetType(FieldType), unit)
            Dim v As Object = Nothing
            If Not _values.TryGetValue(field.FieldName, v) Then Return DirectCast(field.DefaultValue(), FieldType)
            v = CopyValue(v)
            If unit IsNot Nothing Then v = Scale(v, 1 / UnitUtils.ToInternalFactor(unit))
            Return DirectCast(v, FieldType)
        End Function

        Public Function [Get](Of FieldType)(field As Field) As FieldType
            Return [Get](Of FieldType)(field, Nothing)
        End Function

        Public Function [Get](Of FieldType)(fieldName As String, unit As ForgeTypeId) As FieldType
            Return [Get](Of FieldType)(FieldNamed(fieldName), unit)
        End Function

        Public Function [Get](Of FieldType)(fieldName As String) As FieldType
            Return [Get](Of FieldType)(FieldNamed(fieldName), Nothing)
        End Function

        Public Sub [Set](Of FieldType)(field As Field, value As FieldType, unit As ForgeTypeId)
            CheckField(field, GetType(FieldType), unit)
            Dim v As Object = value
            If v Is Nothing Then v = field.DefaultValue()
            If TypeOf v Is Entity Then
                Dim sub_ = DirectCast(v, Entity)
                If sub_.IsValid() AndAlso field.SubSchemaGUID <> sub_._schemaGuid Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The entity's schema is not the field's sub-schema.")
            End If
            If TypeOf v Is IList AndAlso field.ValueType Is GetType(Entity) Then
                For Each e As Entity In DirectCast(v, IList)
                    If e Is Nothing OrElse Not e.IsValid() OrElse e._schemaGuid <> field.SubSchemaGUID Then Throw New Autodesk.Revit.Exceptions.ArgumentException("An entity in the list does not have the field's sub-schema.")
                Next
            End If
            v = CopyValue(v)
            If unit IsNot Nothing Then v = Scale(v, UnitUtils.ToInternalFactor(unit))
            _values(field.FieldName) = v
        End Sub

        Public Sub [Set](Of FieldType)(field As Field, value As FieldType)
            [Set](Of FieldType)(field, value, Nothing)
        End Sub

        Public Sub [Set](Of FieldType)(fieldName As String, value As FieldType, unit As ForgeTypeId)
            [Set](Of FieldType)(FieldNamed(fieldName), value, unit)
        End Sub

        Public Sub [Set](Of FieldType)(fieldName As String, value As FieldType)
            [Set](Of FieldType)(FieldNamed(fieldName), value, Nothing)
        End Sub

    End Class

End Namespace
