' Stand-in for the Revit API (RevitAPI.dll): model paths, save/open/close of documents and exports.
' A saved document is an XML file of the stand-in's own: schemas, subcategories, worksets, and every element with all its fields.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Reflection
Imports System.Xml.Linq
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB.ExtensibleStorage

Namespace Autodesk.Revit.DB

    Public Class ModelPath
        Friend ReadOnly _path As String

        Friend Sub New(path As String)
            _path = If(path, "")
        End Sub

        Public ReadOnly Property Empty As Boolean
            Get
                Return _path = ""
            End Get
        End Property

    End Class

    Public Class FilePath
        Inherits ModelPath

        Public Sub New(path As String)
            MyBase.New(path)
        End Sub
    End Class

    Public NotInheritable Class ModelPathUtils
        ''' <summary>
        ''' This always gives a FilePath, whatever the path looks like; Revit gives a server path
        ''' for Revit Server locations.
        ''' </summary>
        Public Shared Function ConvertUserVisiblePathToModelPath(path As String) As ModelPath
            Return New FilePath(path)
        End Function

        Public Shared Function ConvertModelPathToUserVisiblePath(path As ModelPath) As String
            Return If(path Is Nothing, "", path._path)
        End Function
    End Class

    Public Class OpenOptions
        Public Property DetachFromCentralOption As DetachFromCentralOption = DetachFromCentralOption.DoNotDetach
    End Class

    Public Class WorksharingSaveAsOptions
        Public Property SaveAsCentral As Boolean
    End Class

    Public Class SaveAsOptions
        Private _worksharing As WorksharingSaveAsOptions

        Public Property OverwriteExistingFile As Boolean

        Public Sub SetWorksharingOptions(options As WorksharingSaveAsOptions)
            _worksharing = options
        End Sub

        Public Function GetWorksharingOptions() As WorksharingSaveAsOptions
            Return _worksharing
        End Function
    End Class

    Partial Public Class Document
        Private Sub CheckNoTransaction()
            If _openCount > 0 Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The document has an open transaction.")
        End Sub

        Public Sub Save()
            CheckNoTransaction()
            If String.IsNullOrEmpty(PathName) Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The document has never been saved.")
            DocumentFile.Write(Me, PathName)
            Application.RaiseDocumentSaved(Me)
        End Sub

        ''' <summary>
        ''' This only writes the same local XML file that Save writes; Revit's SaveCloudModel saves
        ''' the model to the cloud.
        ''' </summary>
        Public Sub SaveCloudModel()
            Save()
        End Sub

        Public Sub SaveAs(path As String)
            SaveAs(New FilePath(path), New SaveAsOptions())
        End Sub

        Public Sub SaveAs(path As String, options As SaveAsOptions)
            SaveAs(New FilePath(path), options)
        End Sub

        Public Sub SaveAs(path As ModelPath, options As SaveAsOptions)
            CheckNoTransaction()
            Dim file = ModelPathUtils.ConvertModelPathToUserVisiblePath(path)
            If IO.File.Exists(file) AndAlso (options Is Nothing OrElse Not options.OverwriteExistingFile) Then
                Throw New Autodesk.Revit.Exceptions.FileArgumentAlreadyExistsException("The file " & file & " already exists.")
            End If
            Dim ws = If(options Is Nothing, Nothing, options.GetWorksharingOptions())
            If IsWorkshared AndAlso ws IsNot Nothing AndAlso ws.SaveAsCentral Then
                CentralModelPath = file
                IsDetached = False
            End If
            Dim original = PathName
            PathName = file
            DocumentFile.Write(Me, file)
            Application.RaiseDocumentSavedAs(Me, original)
        End Sub

        ''' <summary>Closes the document, saving it first when asked and it has a path.</summary>
        Public Function Close(Optional saveModified As Boolean = True) As Boolean
            CheckNoTransaction()
            If saveModified AndAlso Not String.IsNullOrEmpty(PathName) Then Save()
            Application.Documents.Erase(Me)
            Return True
        End Function

        Public Function GetCloudModelPath() As ModelPath
            If Not IsModelInCloud Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The document is not a cloud model.")
            Return New ModelPath(PathName)
        End Function

        Public Function GetWorksharingCentralModelPath() As ModelPath
            If Not IsWorkshared Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The document is not workshared.")
            Return New FilePath(If(CentralModelPath, PathName))
        End Function

        ''' <summary>Loads the family file as a family named after it; False when the file is missing or the family is already loaded.</summary>
        Public Function LoadFamily(fileName As String) As Boolean
            Dim name = IO.Path.GetFileNameWithoutExtension(fileName)
            If Not IO.File.Exists(fileName) OrElse _elements.Values.OfType(Of Family)().Any(Function(f) f.Name = name) Then Return False
            Dim loaded As New Family(Me, name, CType(-1, BuiltInCategory))
            Return True
        End Function

        ''' <summary>
        ''' Every export overload writes one small XML file that lists names or ids, whatever
        ''' extension it is given, and ignores its options argument; Revit writes real DWF, DWFx,
        ''' FBX, IFC or DWG output.
        ''' </summary>
        Private Function WriteExport(folder As String, name As String, extension As String, what As IEnumerable(Of String)) As Boolean
            IO.Directory.CreateDirectory(folder)
            Dim x As New XElement("Export", New XAttribute("document", Title), New XAttribute("format", extension),
                                  what.Select(Function(s) New XElement("Item", s)))
            x.Save(IO.Path.Combine(folder, name & "." & extension))
            Return True
        End Function

        Private Function ViewNames(views As ViewSet) As IEnumerable(Of String)
            Return views.Cast(Of View)().Select(Function(v) v.Name).ToList()
        End Function

        Public Function Export(folder As String, name As String, views As ViewSet, options As DWFExportOptions) As Boolean
            Return WriteExport(folder, name, "dwf", ViewNames(views))
        End Function

        Public Function Export(folder As String, name As String, views As ViewSet, options As DWFXExportOptions) As Boolean
            Return WriteExport(folder, name, "dwfx", ViewNames(views))
        End Function

        Public Function Export(folder As String, name As String, views As ViewSet, options As FBXExportOptions) As Boolean
            Return WriteExport(folder, name, "fbx", ViewNames(views))
        End Function

        Public Function Export(folder As String, name As String, options As IFCExportOptions) As Boolean
            Return WriteExport(folder, name, "ifc", _elements.Values.Where(Function(e) Not TypeOf e Is ElementType AndAlso e._categoryId <> -1).Select(Function(e) e.Id.ToString() & " " & e.Name))
        End Function

        Public Function Export(folder As String, name As String, viewIds As ICollection(Of ElementId), options As DWGExportOptions) As Boolean
            Return WriteExport(folder, name, "dwg", viewIds.Select(Function(id) GetElement(id)).OfType(Of View)().Select(Function(v) v.Name))
        End Function
    End Class

    ''' <summary>Writes a document as XML and reads it back: each object is written field by field.</summary>
    Friend Module DocumentFile
        Private Function Attr(x As XElement, name As String) As String
            Dim a = x.Attribute(name)
            Return If(a Is Nothing, Nothing, a.Value)
        End Function

        Friend Sub Write(doc As Document, path As String)
            Dim root As New XElement("RevitStandInDocument",
                New XAttribute("nextId", doc._nextId), New XAttribute("workshared", doc.IsWorkshared),
                New XAttribute("cloud", doc.IsModelInCloud), New XAttribute("central", If(doc.CentralModelPath, "")),
                New XAttribute("activeView", If(doc.ActiveView Is Nothing, -1, doc.ActiveView.Id.IntegerValue)))
            Dim used As New HashSet(Of Guid)
            For Each e In doc._elements.Values
                CollectSchemas(e._entities.Values, used)
            Next
            For Each g In used
                Dim s = Schema.Lookup(g)
                If s Is Nothing Then Continue For
                root.Add(New XElement("Schema", New XAttribute("guid", g), New XAttribute("name", s.SchemaName),
                    s.ListFields().Select(Function(f) New XElement("Field", New XAttribute("name", f.FieldName), New XAttribute("container", f.ContainerType.ToString()),
                        New XAttribute("type", f.ValueType.AssemblyQualifiedName), New XAttribute("key", If(f.KeyType Is Nothing, "", f.KeyType.AssemblyQualifiedName)),
                        New XAttribute("sub", f.SubSchemaGUID), New XAttribute("spec", If(f._spec Is Nothing, "", f._spec.TypeId))))))
            Next
            For Each c In doc.Settings.Categories._items.Values.Where(Function(cat) cat.Parent IsNot Nothing)
                root.Add(New XElement("Subcategory", New XAttribute("id", c.Id.IntegerValue), New XAttribute("parent", c.Parent.Id.IntegerValue),
                    WriteValue("data", c)))
            Next
            For Each kv In doc._defaultTypes
                root.Add(New XElement("DefaultType", New XAttribute("group", kv.Key.ToString()), New XAttribute("id", kv.Value.IntegerValue)))
            Next
            root.Add(WriteValue("Worksets", doc._worksets))
            For Each e In doc._elements.Values
                root.Add(WriteObject("Element", e))
            Next
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(path)))
            root.Save(path)
        End Sub

        Private Sub CollectSchemas(entities As IEnumerable, used As HashSet(Of Guid))
            For Each ent As Entity In entities
                If used.Add(ent._schemaGuid) Then
                    Dim s = Schema.Lookup(ent._schemaGuid)
                    If s IsNot Nothing Then
                        For Each f In s.ListFields()
                            If f.SubSchemaGUID <> Guid.Empty AndAlso Schema.Lookup(f.SubSchemaGUID) IsNot Nothing Then used.Add(f.SubSchemaGUID)
                        Next
                    End If
                End If
            Next
        End Sub

        Private Function WriteObject(tag As String, obj As Object) As XElement
            Dim x As New XElement(tag, New XAttribute("t", obj.GetType().AssemblyQualifiedName))
            For Each f In ObjectCopy.FieldsOf(obj.GetType())
                Dim v = f.GetValue(obj)
                If v Is Nothing Then Continue For
                x.Add(WriteValue("f", v, f.DeclaringType.Name & "." & f.Name))
            Next
            Return x
        End Function

        Private Function WriteValue(tag As String, v As Object, Optional name As String = Nothing) As XElement
            Dim x As XElement
            Dim t = v.GetType()
            If TypeOf v Is Document Then
                x = New XElement(tag, New XAttribute("k", "doc"))
            ElseIf TypeOf v Is Element Then
                x = New XElement(tag, New XAttribute("k", "elem"), DirectCast(v, Element).Id.IntegerValue)
            ElseIf TypeOf v Is Category AndAlso tag <> "data" Then
                x = New XElement(tag, New XAttribute("k", "cat"), DirectCast(v, Category).Id.IntegerValue)
            ElseIf TypeOf v Is ElementId Then
                x = New XElement(tag, New XAttribute("k", "id"), DirectCast(v, ElementId).IntegerValue)
            ElseIf t.IsEnum Then
                x = New XElement(tag, New XAttribute("k", "enum"), New XAttribute("t", t.AssemblyQualifiedName), Convert.ToInt64(v))
            ElseIf TypeOf v Is String OrElse t.IsPrimitive OrElse TypeOf v Is Guid OrElse TypeOf v Is Decimal OrElse TypeOf v Is DateTime Then
                x = New XElement(tag, New XAttribute("k", "v"), New XAttribute("t", t.AssemblyQualifiedName), Convert.ToString(If(TypeOf v Is Double, CDbl(v).ToString("R", CultureInfo.InvariantCulture), v), CultureInfo.InvariantCulture))
            ElseIf t.IsArray Then
                x = New XElement(tag, New XAttribute("k", "array"), New XAttribute("t", t.AssemblyQualifiedName))
                For Each item In DirectCast(v, Array)
                    x.Add(If(item Is Nothing, New XElement("i", New XAttribute("k", "null")), WriteValue("i", item)))
                Next
            ElseIf TypeOf v Is IDictionary Then
                x = New XElement(tag, New XAttribute("k", "map"), New XAttribute("t", t.AssemblyQualifiedName))
                Dim d = DirectCast(v, IDictionary)
                For Each key In d.Keys
                    x.Add(New XElement("e", WriteValue("key", key), If(d(key) Is Nothing, New XElement("val", New XAttribute("k", "null")), WriteValue("val", d(key)))))
                Next
            ElseIf t.IsGenericType AndAlso TypeOf v Is IEnumerable AndAlso t.GetMethod("Add") IsNot Nothing Then
                x = New XElement(tag, New XAttribute("k", "list"), New XAttribute("t", t.AssemblyQualifiedName))
                For Each item In DirectCast(v, IEnumerable)
                    x.Add(If(item Is Nothing, New XElement("i", New XAttribute("k", "null")), WriteValue("i", item)))
                Next
            Else
                x = WriteObject(tag, v)
                x.Add(New XAttribute("k", "obj"))
            End If
            If name IsNot Nothing Then x.Add(New XAttribute("n", name))
            Return x
        End Function

        Friend Function Read(app As Application, path As String) As Document
            If Not IO.File.Exists(path) Then Throw New Autodesk.Revit.Exceptions.FileNotFoundException("The file " & path & " does not exist.")
            Dim root = XElement.Load(path)
            If root.Name <> "RevitStandInDocument" Then Throw New Autodesk.Revit.Exceptions.FileArgumentNotFoundException("The file " & path & " is not a model.")
            Dim doc As New Document(app)
            doc._elements.Clear()
            doc.Settings.Categories._items.Clear()
            doc.PathName = path
            doc.IsWorkshared = CBool(Attr(root, "workshared"))
            doc.IsModelInCloud = CBool(Attr(root, "cloud"))
            doc.CentralModelPath = If(Attr(root, "central") = "", Nothing, Attr(root, "central"))
            For Each s In root.Elements("Schema")
                Dim b As New SchemaBuilder(New Guid(Attr(s, "guid")))
                b.SetSchemaName(Attr(s, "name"))
                For Each f In s.Elements("Field")
                    Dim vt = Type.GetType(Attr(f, "type"), True)
                    Dim fb As FieldBuilder
                    Select Case Attr(f, "container")
                        Case "Array" : fb = b.AddArrayField(Attr(f, "name"), vt)
                        Case "Map" : fb = b.AddMapField(Attr(f, "name"), Type.GetType(Attr(f, "key"), True), vt)
                        Case Else : fb = b.AddSimpleField(Attr(f, "name"), vt)
                    End Select
                    fb.SetSubSchemaGUID(New Guid(Attr(f, "sub")))
                    If Attr(f, "spec") <> "" Then fb.SetSpec(New ForgeTypeId(Attr(f, "spec")))
                Next
                b.Finish()
            Next
            Dim shells As New Dictionary(Of Integer, Element)
            For Each ex In root.Elements("Element")
                Dim e = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(Type.GetType(Attr(ex, "t"), True)), Element)
                Dim idField = ex.Elements("f").First(Function(f) Attr(f, "n") = "Element._id")
                shells(CInt(idField.Value)) = e
            Next
            Dim ctx As New ReadContext With {.Doc = doc, .Shells = shells}
            For Each sx In root.Elements("Subcategory")
                Dim parent = doc.Settings.Categories.ById(CInt(Attr(sx, "parent")))
                Dim c As New Category(doc, CInt(Attr(sx, "id")), "", parent)
                doc.Settings.Categories._items(c.Id.IntegerValue) = c
                FillObject(sx.Element("data"), c, ctx)
            Next
            For Each dx In root.Elements("DefaultType")
                doc._defaultTypes([Enum].Parse(GetType(ElementTypeGroup), Attr(dx, "group"))) = New ElementId(CInt(Attr(dx, "id")))
            Next
            doc._worksets = DirectCast(ReadValue(root.Element("Worksets"), ctx), List(Of Workset))
            For Each ex In root.Elements("Element")
                Dim idField = ex.Elements("f").First(Function(f) Attr(f, "n") = "Element._id")
                Dim e = shells(CInt(idField.Value))
                FillObject(ex, e, ctx)
                doc._elements(e.Id.IntegerValue) = e
            Next
            doc._nextId = CInt(Attr(root, "nextId"))
            doc.ActiveView = TryCast(doc.GetElement(New ElementId(CInt(Attr(root, "activeView")))), View)
            Return doc
        End Function

        Private Class ReadContext
            Public Doc As Document
            Public Shells As Dictionary(Of Integer, Element)
        End Class

        Private Sub FillObject(x As XElement, obj As Object, ctx As ReadContext)
            Dim fields = ObjectCopy.FieldsOf(obj.GetType())
            For Each fx In x.Elements("f")
                Dim f = fields.FirstOrDefault(Function(fi) fi.DeclaringType.Name & "." & fi.Name = Attr(fx, "n"))
                If f IsNot Nothing Then f.SetValue(obj, ReadValue(fx, ctx))
            Next
        End Sub

        Private Function ReadValue(x As XElement, ctx As ReadContext) As Object
            Select Case Attr(x, "k")
                Case "null" : Return Nothing
                Case "doc" : Return ctx.Doc
                Case "elem"
                    Dim e As Element = Nothing
                    ctx.Shells.TryGetValue(CInt(x.Value), e)
                    Return e
                Case "cat" : Return ctx.Doc.Settings.Categories.ById(CInt(x.Value))
                Case "id" : Return New ElementId(CInt(x.Value))
                Case "enum" : Return [Enum].ToObject(Type.GetType(Attr(x, "t"), True), Long.Parse(x.Value, CultureInfo.InvariantCulture))
                Case "v"
                    Dim t = Type.GetType(Attr(x, "t"), True)
                    If t Is GetType(Guid) Then Return New Guid(x.Value)
                    Return Convert.ChangeType(x.Value, t, CultureInfo.InvariantCulture)
                Case "array"
                    Dim items = x.Elements("i").Select(Function(i) ReadValue(i, ctx)).ToList()
                    Dim arr = Array.CreateInstance(Type.GetType(Attr(x, "t"), True).GetElementType(), items.Count)
                    For i = 0 To items.Count - 1
                        arr.SetValue(items(i), i)
                    Next
                    Return arr
                Case "map"
                    Dim d = DirectCast(Activator.CreateInstance(Type.GetType(Attr(x, "t"), True)), IDictionary)
                    For Each ex In x.Elements("e")
                        d(ReadValue(ex.Element("key"), ctx)) = ReadValue(ex.Element("val"), ctx)
                    Next
                    Return d
                Case "list"
                    Dim t = Type.GetType(Attr(x, "t"), True)
                    Dim lst = Activator.CreateInstance(t)
                    Dim add = t.GetMethod("Add")
                    For Each i In x.Elements("i")
                        add.Invoke(lst, New Object() {ReadValue(i, ctx)})
                    Next
                    Return lst
                Case Else
                    Dim obj = Runtime.Serialization.FormatterServices.GetUninitializedObject(Type.GetType(Attr(x, "t"), True))
                    FillObject(x, obj, ctx)
                    Return obj
            End Select
        End Function
    End Module

End Namespace
