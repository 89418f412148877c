' Stand-in for the Revit API (RevitAPI.dll): ElementId, Element, ElementType, Parameter and the element store.
' How an element subclass joins a document: its constructor calls MyBase.New(doc, BuiltInCategory.OST_xxx); Element.New
' gives it the next id and adds it to doc. Parameters live in a table keyed by BuiltInParameter (or any integer id):
' AddParameter(id, name, StorageType[, value][, spec]) adds one; Parameter(bip)/LookupParameter(name) read it.
' Subclass fields of simple types (String, numbers, Boolean, enums, ElementId, XYZ, lists of these) are kept by
' Transaction rollback and by the saved file without extra work (other mutable objects: make them ICloneable).
' Hooks to override: DependsOn (cascade delete), OnParameterSet, OnTransformed, OnCopied.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports Autodesk.Revit.DB.ExtensibleStorage

Namespace Autodesk.Revit.DB

    Public Class ElementId
        Implements IComparable(Of ElementId)

        Private ReadOnly _value As Integer

        Public Sub New(id As Integer)
            _value = id
        End Sub

        Public ReadOnly Property IntegerValue As Integer
            Get
                Return _value
            End Get
        End Property

        Public Shared ReadOnly Property InvalidElementId As ElementId
            Get
                Return New ElementId(-1)
            End Get
        End Property

        Public Shared Operator =(a As ElementId, b As ElementId) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a._value = b._value
        End Operator

        Public Shared Operator <>(a As ElementId, b As ElementId) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, ElementId)
            Return other IsNot Nothing AndAlso other._value = _value
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _value
        End Function

        Public Function CompareTo(other As ElementId) As Integer Implements IComparable(Of ElementId).CompareTo
            Return _value.CompareTo(other._value)
        End Function

        Public Overrides Function ToString() As String
            Return _value.ToString()
        End Function
    End Class

    Public Class Element
        Friend _doc As Document
        Friend _id As ElementId
        Friend _valid As Boolean = True
        Friend _name As String = ""
        Friend _categoryId As Integer = -1
        Friend _typeId As ElementId = ElementId.InvalidElementId
        Friend _uniqueId As String
        Friend _pinned As Boolean
        Friend _ownerViewId As ElementId = ElementId.InvalidElementId
        Friend _groupId As ElementId = ElementId.InvalidElementId
        Friend _worksetId As Integer = 0
        Friend _location As Location
        Friend _box As BoundingBoxXYZ
        Friend _params As New Dictionary(Of Integer, Parameter)
        Friend _entities As New Dictionary(Of Guid, Entity)
        Friend _hidden As New List(Of Integer)

        ''' <summary>Creates the element in doc under the next free id.</summary>
        Public Sub New(doc As Document, Optional category As BuiltInCategory = CType(-1, BuiltInCategory))
            _doc = doc
            _categoryId = CInt(category)
            _id = doc.NextId()
            _uniqueId = Guid.NewGuid().ToString() & "-" & _id.IntegerValue.ToString("x8")
            doc.AddElement(Me)
        End Sub

        Public ReadOnly Property Id As ElementId
            Get
                Return _id
            End Get
        End Property

        Public Overridable Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property

        Public ReadOnly Property Document As Document
            Get
                Return _doc
            End Get
        End Property

        Public ReadOnly Property UniqueId As String
            Get
                Return _uniqueId
            End Get
        End Property

        Public ReadOnly Property IsValidObject As Boolean
            Get
                Return _valid
            End Get
        End Property

        Public Property Pinned As Boolean
            Get
                Return _pinned
            End Get
            Set(value As Boolean)
                _pinned = value
            End Set
        End Property

        Public Property OwnerViewId As ElementId
            Get
                Return _ownerViewId
            End Get
            Set(value As ElementId)
                ' Settable in this stub, while Revit's Element.OwnerViewId is read-only.
                _ownerViewId = value
            End Set
        End Property

        Public ReadOnly Property ViewSpecific As Boolean
            Get
                Return _ownerViewId <> ElementId.InvalidElementId
            End Get
        End Property

        Public Property GroupId As ElementId
            Get
                Return _groupId
            End Get
            Set(value As ElementId)
                ' Settable in this stub, while Revit's Element.GroupId is read-only.
                _groupId = value
            End Set
        End Property

        Public Property WorksetId As WorksetId
            Get
                Return New WorksetId(_worksetId)
            End Get
            Set(value As WorksetId)
                ' Settable in this stub, while Revit's Element.WorksetId is read-only and the
                ' workset is changed through the element's workset parameter.
                _worksetId = value.IntegerValue
            End Set
        End Property

        Public Property Category As Category
            Get
                If _categoryId = -1 Then Return Nothing
                Return _doc.Settings.Categories.ById(_categoryId)
            End Get
            Set(value As Category)
                ' Settable in this stub, while Revit's Element.Category is read-only.
                _categoryId = If(value Is Nothing, -1, value.Id.IntegerValue)
            End Set
        End Property

        Public Property Location As Location
            Get
                Return _location
            End Get
            Set(value As Location)
                ' Settable in this stub, while Revit's Element.Location has no setter and a
                ' location is changed through its own members.
                _location = value
                If value IsNot Nothing Then value._owner = Me
            End Set
        End Property

        ''' <summary>The element's box (the same in every view).</summary>
        Public Property BoundingBox(view As View) As BoundingBoxXYZ
            Get
                If _box Is Nothing Then Return Nothing
                Return New BoundingBoxXYZ With {.Min = _box.Min, .Max = _box.Max}
            End Get
            Set(value As BoundingBoxXYZ)
                ' Settable in this stub, while Revit's BoundingBox property can only be read.
                _box = value
            End Set
        End Property

        Public Overridable ReadOnly Property Geometry(options As Options) As GeometryElement
            Get
                ' Always gives an empty GeometryElement in this stub, unlike Revit, which returns
                ' the element's geometry, or null when it has none.
                Return New GeometryElement()
            End Get
        End Property

        ' ---- parameters ----
        Public Function AddParameter(id As Integer, name As String, storage As StorageType, Optional value As Object = Nothing, Optional spec As ForgeTypeId = Nothing) As Parameter
            Dim p As New Parameter(Me, id, New InternalDefinition(name, spec), storage)
            If value IsNot Nothing Then p._value = value
            _params(id) = p
            Return p
        End Function

        Public ReadOnly Property Parameter(bip As BuiltInParameter) As Parameter
            Get
                Dim p As Parameter = Nothing
                _params.TryGetValue(CInt(bip), p)
                Return p
            End Get
        End Property

        Public ReadOnly Property Parameter(definition As Definition) As Parameter
            Get
                Return _params.Values.FirstOrDefault(Function(p) p.Definition.Name = definition.Name)
            End Get
        End Property

        Public ReadOnly Property Parameters As ParameterSet
            Get
                Return New ParameterSet(_params.Values)
            End Get
        End Property

        Public Function LookupParameter(name As String) As Parameter
            Return _params.Values.FirstOrDefault(Function(p) p.Definition.Name = name)
        End Function

        Public Function GetParameters(name As String) As IList(Of Parameter)
            Return _params.Values.Where(Function(p) p.Definition.Name = name).ToList()
        End Function

        Public Function GetOrderedParameters() As IList(Of Parameter)
            Return _params.Values.ToList()
        End Function

        ' ---- types ----
        Public Function GetTypeId() As ElementId
            Return _typeId
        End Function

        Public Function ChangeTypeId(typeId As ElementId) As ElementId
            ' Takes any id without checking it, while Revit throws an ArgumentException when the
            ' id is not a valid type for the element.
            _typeId = typeId
            Return Id
        End Function

        Public Function GetValidTypes() As ICollection(Of ElementId)
            Dim own = TryCast(_doc.GetElement(_typeId), ElementType)
            If own Is Nothing Then Return New List(Of ElementId)
            Return own.GetSimilarTypes()
        End Function

        ' ---- extensible storage ----
        Public Function GetEntity(schema As Schema) As Entity
            Dim e As Entity = Nothing
            If schema IsNot Nothing AndAlso _entities.TryGetValue(schema.GUID, e) Then Return New Entity(e)
            Return New Entity()
        End Function

        Public Sub SetEntity(entity As Entity)
            If entity Is Nothing OrElse Not entity.IsValid() Then Throw New ArgumentException("The entity is not valid.")
            _entities(entity.SchemaGUID) = New Entity(entity)
        End Sub

        Public Function DeleteEntity(schema As Schema) As Boolean
            Return _entities.Remove(schema.GUID)
        End Function

        ' ---- views ----
        Public Function IsHidden(view As View) As Boolean
            Return _hidden.Contains(view.Id.IntegerValue)
        End Function

        Public Function CanBeHidden(view As View) As Boolean
            ' Link types can be hidden in a view, as Revit allows.
            Return TypeOf Me Is LinkTypeBase OrElse Not TypeOf Me Is View AndAlso Not TypeOf Me Is ElementType
        End Function

        Public Function CanHaveAnalyticalModel() As Boolean
            ' Always False in this stub, while Revit answers for each element.
            Return False
        End Function

        Public Overridable Function IsExternalFileReference() As Boolean
            Return False
        End Function

        Public Overridable Function GetExternalFileReference() As ExternalFileReference
            Return Nothing
        End Function

        Public Function GetGeometryObjectFromReference(reference As Reference) As GeometryObject
            ' Always Nothing in this stub, while Revit returns the geometry object that the
            ' reference points to.
            Return Nothing
        End Function

        ''' <summary>True when deleting the element with this id deletes this one too (its type, or the view that owns it); subclasses add hosts and levels.</summary>
        Protected Friend Overridable Function DependsOn(id As ElementId) As Boolean
            Return _typeId = id OrElse _ownerViewId = id
        End Function

        ''' <summary>Called after ElementTransformUtils moved, rotated or mirrored the element.</summary>
        Protected Friend Overridable Sub OnTransformed(t As Transform)
        End Sub

        ''' <summary>Called after Parameter.Set; override to keep a field in step with its parameter.</summary>
        Protected Friend Overridable Sub OnParameterSet(p As Parameter)
            ' A scope box is named by its name parameter.
            If p.Id.IntegerValue = BuiltInParameter.VOLUME_OF_INTEREST_NAME Then _name = p.AsString
        End Sub

        ''' <summary>Called after the element is copied (the copy is a shallow field copy); override to copy mutable state.</summary>
        Protected Friend Overridable Sub OnCopied(source As Element)
        End Sub
    End Class

    ''' <summary>C# accessor names that VB code calls by name.</summary>
    Public Module ElementAccessors
        <Extension>
        Public Function get_Parameter(elem As Element, bip As BuiltInParameter) As Parameter
            Return elem.Parameter(bip)
        End Function

        <Extension>
        Public Function get_Geometry(elem As Element, options As Options) As GeometryElement
            Return elem.Geometry(options)
        End Function

        <Extension>
        Public Function get_BoundingBox(elem As Element, view As View) As BoundingBoxXYZ
            Return elem.BoundingBox(view)
        End Function
    End Module

    Public Class ElementType
        Inherits Element

        Friend _familyName As String = ""

        Public Sub New(doc As Document, Optional category As BuiltInCategory = CType(-1, BuiltInCategory))
            MyBase.New(doc, category)
        End Sub

        Public Property FamilyName As String
            Get
                Return _familyName
            End Get
            Set(value As String)
                _familyName = value
            End Set
        End Property

        Public Overridable Function Duplicate(name As String) As ElementType
            ' No check for a name already in use here, while Revit's Duplicate throws an
            ' ArgumentException for a duplicate type name.
            Dim copy = DirectCast(_doc.CopyElement(Me), ElementType)
            copy.Name = name
            Return copy
        End Function

        Public Function GetSimilarTypes() As ICollection(Of ElementId)
            Return _doc.AllElements().Where(Function(e) e.GetType() Is Me.GetType() AndAlso e._categoryId = _categoryId AndAlso TypeOf e Is ElementType).
                Select(Function(e) e.Id).ToList()
        End Function
    End Class

    Public Class ParameterSet
        Inherits List(Of Parameter)

        Public Sub New(items As IEnumerable(Of Parameter))
            MyBase.New(items)
        End Sub

    End Class

End Namespace
