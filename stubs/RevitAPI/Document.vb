' Stand-in for the Revit API (RevitAPI.dll): Document, the in-memory element store, and its snapshots for rollback.
Imports System.Collections.Generic
Imports System.Reflection
Imports Autodesk.Revit.ApplicationServices

Namespace Autodesk.Revit.DB

    Partial Public Class Document
        Friend _elements As New SortedDictionary(Of Integer, Element)
        Friend _nextId As Integer = 100000
        Friend _worksets As New List(Of Workset)
        Friend _openCount As Integer
        Friend _openTransaction As Object
        Friend ReadOnly _failures As New List(Of FailureMessage)
        Private ReadOnly _app As Application
        Private ReadOnly _settings As Settings
        Private _create As Creation.Document
        Friend _activeView As ElementId = ElementId.InvalidElementId

        ''' <summary>
        ''' Revit has no public constructor for Document. Here one builds an empty document,
        ''' registers it in the application's Documents, and adds a project-information element and
        ''' a thin-lines subcategory of Lines.
        ''' </summary>
        Public Sub New(Optional app As Application = Nothing)
            _app = If(app, New Application())
            _settings = New Settings(Me)
            _create = New Creation.Document(Me)
            _app.Documents.Insert(Me)
            Dim info As New ProjectInfo(Me)
            _settings.Categories.NewSubcategory(Category.GetCategory(Me, BuiltInCategory.OST_Lines), "<Thin Lines>")
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return _app
            End Get
        End Property

        Public ReadOnly Property Create As Creation.Document
            Get
                Return _create
            End Get
        End Property

        Public ReadOnly Property Settings As Settings
            Get
                Return _settings
            End Get
        End Property

        ''' <summary>
        ''' Settable here, while Revit's PathName is read-only and changes only when the file is
        ''' saved.
        ''' </summary>
        Public Property PathName As String = ""

        Public ReadOnly Property Title As String
            Get
                If String.IsNullOrEmpty(PathName) Then Return "Project1"
                Return IO.Path.GetFileNameWithoutExtension(PathName)
            End Get
        End Property

        ''' <summary>
        ''' These flags are plain settable properties here, while Revit exposes them read-only,
        ''' taken from the file itself.
        ''' </summary>
        Public Property IsWorkshared As Boolean
        Public Property IsModelInCloud As Boolean
        Public Property IsDetached As Boolean
        Public Property IsLinked As Boolean
        Public Property IsReadOnlyFile As Boolean
        Public Property OwnerFamily As Family
        ''' <summary>Path of the central model when the document is workshared.</summary>
        Public Property CentralModelPath As String

        Public ReadOnly Property IsValidObject As Boolean
            Get
                Return _app.Documents.Contains(Me)
            End Get
        End Property

        ''' <summary>Revit's ActiveView is read-only; the UI stand-in and tests set it here.</summary>
        Public Property ActiveView As View
            Get
                Return TryCast(GetElement(_activeView), View)
            End Get
            Set(value As View)
                _activeView = If(value Is Nothing, ElementId.InvalidElementId, value.Id)
            End Set
        End Property

        Public ReadOnly Property ProjectInformation As ProjectInfo
            Get
                Return _elements.Values.OfType(Of ProjectInfo)().FirstOrDefault()
            End Get
        End Property

        ' ---- the element store ----
        Friend Function NextId() As ElementId
            _nextId += 1
            Return New ElementId(_nextId)
        End Function

        Friend Sub AddElement(elem As Element)
            _elements(elem.Id.IntegerValue) = elem
        End Sub

        Friend Function AllElements() As IEnumerable(Of Element)
            Return _elements.Values
        End Function

        Public Function GetElement(id As ElementId) As Element
            Dim e As Element = Nothing
            If id Is Nothing OrElse Not _elements.TryGetValue(id.IntegerValue, e) Then Return Nothing
            Return e
        End Function

        Public Function GetElement(uniqueId As String) As Element
            Return _elements.Values.FirstOrDefault(Function(e) e.UniqueId = uniqueId)
        End Function

        Public Function GetElement(reference As Reference) As Element
            If reference Is Nothing Then Return Nothing
            Return GetElement(reference.ElementId)
        End Function

        Public Function Delete(id As ElementId) As ICollection(Of ElementId)
            Return Delete(New List(Of ElementId) From {id})
        End Function

        ''' <summary>Deletes the elements and, as Revit does, every element that depends on one of them.</summary>
        Public Function Delete(ids As ICollection(Of ElementId)) As ICollection(Of ElementId)
            Dim gone As New List(Of ElementId)
            For Each id In ids
                If GetElement(id) Is Nothing Then Throw New ArgumentException("The element " & id.ToString() & " is not in the document.")
                If Not gone.Contains(id) Then gone.Add(id)
            Next
            Dim i = 0
            While i < gone.Count
                Dim current = gone(i)
                For Each e In _elements.Values
                    If Not gone.Contains(e.Id) AndAlso e.DependsOn(current) Then gone.Add(e.Id)
                Next
                i += 1
            End While
            For Each id In gone
                Dim e = _elements(id.IntegerValue)
                _elements.Remove(id.IntegerValue)
                e._valid = False
            Next
            Return gone
        End Function

        ''' <summary>A copy of elem under a new id, with its parameters and entities.</summary>
        Friend Function CopyElement(elem As Element, Optional target As Document = Nothing) As Element
            Dim dst = If(target, Me)
            Dim copy = ObjectCopy.Clone(elem)
            copy._doc = dst
            copy._id = dst.NextId()
            copy._uniqueId = Guid.NewGuid().ToString() & "-" & copy._id.IntegerValue.ToString("x8")
            For Each p In copy._params.Values
                p._element = copy
            Next
            If copy._location IsNot Nothing Then copy._location._owner = copy
            copy.OnCopied(elem)
            dst.AddElement(copy)
            Return copy
        End Function

        ''' <summary>
        ''' Empty in this stub; Revit's Regenerate updates geometry and dependent elements after
        ''' changes.
        ''' </summary>
        Public Sub Regenerate()
        End Sub

        Public Function GetDefaultElementTypeId(group As ElementTypeGroup) As ElementId
            Dim id As ElementId = Nothing
            If _defaultTypes.TryGetValue(group, id) AndAlso GetElement(id) IsNot Nothing Then Return id
            Return ElementId.InvalidElementId
        End Function

        ''' <summary>
        ''' Stores any id without checking that it is a type of that group or even exists. Revit
        ''' throws an ArgumentException for an id that is not a valid type for the group.
        ''' </summary>
        Public Sub SetDefaultElementTypeId(group As ElementTypeGroup, typeId As ElementId)
            _defaultTypes(group) = typeId
        End Sub

        Friend _defaultTypes As New Dictionary(Of ElementTypeGroup, ElementId)

        ''' <summary>
        ''' Gives new default Units on every call and ignores any project setting, unlike Revit,
        ''' which returns the document's own units.
        ''' </summary>
        Public Function GetUnits() As Units
            Return New Units()
        End Function

        ' ---- snapshots for rollback ----
        Friend Function TakeSnapshot() As DocumentState
            Return New DocumentState(Me)
        End Function
    End Class

    ''' <summary>The whole state of a document at one moment; Restore puts it back into the same element objects.</summary>
    Friend Class DocumentState
        Private ReadOnly _doc As Document
        Private ReadOnly _originals As List(Of Element)
        Private ReadOnly _copies As List(Of Element)
        Private ReadOnly _nextId As Integer
        Private ReadOnly _worksets As List(Of Workset)
        Private ReadOnly _defaults As Dictionary(Of ElementTypeGroup, ElementId)
        Private ReadOnly _categories As Dictionary(Of Integer, Category)
        Private ReadOnly _activeView As ElementId

        Public Sub New(doc As Document)
            _doc = doc
            _originals = doc._elements.Values.ToList()
            _copies = _originals.Select(Function(e) ObjectCopy.Clone(e)).ToList()
            _nextId = doc._nextId
            _worksets = doc._worksets.Select(Function(w) DirectCast(ObjectCopy.CloneAny(w), Workset)).ToList()
            _defaults = New Dictionary(Of ElementTypeGroup, ElementId)(doc._defaultTypes)
            _categories = New Dictionary(Of Integer, Category)(doc.Settings.Categories._items)
            _activeView = doc._activeView
        End Sub

        Public Sub Restore()
            For Each e In _doc._elements.Values
                e._valid = False
            Next
            _doc._elements.Clear()
            For i = 0 To _originals.Count - 1
                ObjectCopy.CopyFields(_copies(i), _originals(i))
                _originals(i)._valid = True
                _doc._elements(_originals(i).Id.IntegerValue) = _originals(i)
            Next
            _doc._nextId = _nextId
            _doc._worksets = _worksets
            _doc._defaultTypes = _defaults
            _doc.Settings.Categories._items.Clear()
            For Each kv In _categories
                _doc.Settings.Categories._items(kv.Key) = kv.Value
            Next
            _doc._activeView = _activeView
        End Sub
    End Class

    ''' <summary>Field-by-field copies of elements: collections, locations, boxes and ICloneable values are copied, the rest shared.</summary>
    Friend Module ObjectCopy
        Private ReadOnly _fields As New Dictionary(Of Type, List(Of FieldInfo))

        Friend Function FieldsOf(t As Type) As List(Of FieldInfo)
            SyncLock _fields
                Dim list As List(Of FieldInfo) = Nothing
                If Not _fields.TryGetValue(t, list) Then
                    list = New List(Of FieldInfo)
                    Dim cur = t
                    While cur IsNot Nothing AndAlso cur IsNot GetType(Object)
                        list.AddRange(cur.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).
                                      Where(Function(f) Not GetType([Delegate]).IsAssignableFrom(f.FieldType)))
                        cur = cur.BaseType
                    End While
                    _fields(t) = list
                End If
                Return list
            End SyncLock
        End Function

        Friend Function Clone(elem As Element) As Element
            Return DirectCast(CloneAny(elem), Element)
        End Function

        Friend Function CloneAny(obj As Object) As Object
            If obj Is Nothing Then Return Nothing
            Dim copy = Runtime.Serialization.FormatterServices.GetUninitializedObject(obj.GetType())
            For Each f In FieldsOf(obj.GetType())
                f.SetValue(copy, CopyValue(f.GetValue(obj)))
            Next
            Return copy
        End Function

        Friend Sub CopyFields(src As Object, dst As Object)
            For Each f In FieldsOf(src.GetType())
                f.SetValue(dst, CopyValue(f.GetValue(src)))
            Next
        End Sub

        Private Function CopyValue(v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is String OrElse v.GetType().IsValueType Then Return v
            If TypeOf v Is Dictionary(Of Integer, Parameter) Then
                Dim d As New Dictionary(Of Integer, Parameter)
                For Each kv In DirectCast(v, Dictionary(Of Integer, Parameter))
                    d(kv.Key) = DirectCast(kv.Value.MemberwiseCopy(), Parameter)
                Next
                Return d
            End If
            If TypeOf v Is Location OrElse TypeOf v Is BoundingBoxXYZ Then Return CloneAny(v)
            If TypeOf v Is ICloneable Then Return DirectCast(v, ICloneable).Clone()
            Dim t = v.GetType()
            If t.IsGenericType AndAlso (TypeOf v Is Collections.IList OrElse TypeOf v Is Collections.IDictionary OrElse
                                       t.GetGenericTypeDefinition() Is GetType(HashSet(Of ))) Then
                Return Activator.CreateInstance(t, v)
            End If
            Return v
        End Function
    End Module

End Namespace
