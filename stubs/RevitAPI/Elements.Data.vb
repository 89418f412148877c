' Stand-in for the Revit API (RevitAPI.dll): worksets, global parameters, Revit and CAD links, external file references,
' transmission data, Document.Link (CAD), export and import options, the unused-types performance rule, and macros.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices

Namespace Autodesk.Revit.DB

    Public Class WorksetId
        Private ReadOnly _value As Integer

        Public Sub New(id As Integer)
            _value = id
        End Sub

        Public ReadOnly Property IntegerValue As Integer
            Get
                Return _value
            End Get
        End Property

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is WorksetId AndAlso DirectCast(obj, WorksetId)._value = _value
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _value
        End Function
    End Class

    Public Class WorksetPreview
        Friend _id As Integer
        Friend _name As String

        Public ReadOnly Property Id As WorksetId
            Get
                Return New WorksetId(_id)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
    End Class

    Public Class Workset
        Inherits WorksetPreview

        Friend _kind As WorksetKind

        Public Sub New(id As Integer, name As String, kind As WorksetKind)
            _id = id
            _name = name
            _kind = kind
        End Sub

        Public ReadOnly Property Kind As WorksetKind
            Get
                Return _kind
            End Get
        End Property

        ''' <summary>Adds a user workset to a workshared document.</summary>
        Public Shared Function Create(document As Document, name As String) As Workset
            If Not document.IsWorkshared Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The document is not workshared.")
            If document._worksets.Any(Function(w) w._kind = WorksetKind.UserWorkset AndAlso w._name = name) Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The workset name is already in use.")
            End If
            Dim ws As New Workset(If(document._worksets.Count = 0, 0, document._worksets.Max(Function(w) w._id)) + 1, name, WorksetKind.UserWorkset)
            document._worksets.Add(ws)
            Return ws
        End Function
    End Class

    ''' <summary>All worksets of the document, of every kind.</summary>
    Public Class FilteredWorksetCollector
        Implements IEnumerable(Of Workset)

        Private ReadOnly _doc As Document

        Public Sub New(document As Document)
            _doc = document
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Workset) Implements IEnumerable(Of Workset).GetEnumerator
            Return _doc._worksets.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ' ---- global parameters ----

    Public MustInherit Class ParameterValue
    End Class

    Public Class StringParameterValue
        Inherits ParameterValue

        Public Sub New(value As String)
            Me.Value = value
        End Sub

        Public Property Value As String
    End Class

    Public Class IntegerParameterValue
        Inherits ParameterValue

        Public Sub New(value As Integer)
            Me.Value = value
        End Sub

        Public Property Value As Integer
    End Class

    Public Class DoubleParameterValue
        Inherits ParameterValue

        Public Sub New(value As Double)
            Me.Value = value
        End Sub

        Public Property Value As Double
    End Class

    Public Class ParameterElement
        Inherits Element

        Public Sub New(doc As Document)
            MyBase.New(doc)
        End Sub
    End Class

    ''' <summary>A global parameter: its storage (text, integer or number) is that of the value it was made with.</summary>
    Public Class GlobalParameter
        Inherits ParameterElement

        Friend _spec As String
        Friend _storage As StorageType
        Friend _value As Object
        Friend _formula As String = ""

        ''' <summary>
        ''' In Revit a global parameter comes from GlobalParameter.Create, which takes a name and a
        ''' spec but no value. This stub's public constructor takes a value, and the storage follows
        ''' the value's type rather than the spec.
        ''' </summary>
        Public Sub New(doc As Document, name As String, spec As ForgeTypeId, value As ParameterValue)
            MyBase.New(doc)
            _name = name
            _spec = If(spec Is Nothing, Nothing, spec.TypeId)
            _storage = If(TypeOf value Is StringParameterValue, StorageType.String, If(TypeOf value Is IntegerParameterValue, StorageType.Integer, StorageType.Double))
            SetValue(value)
        End Sub

        Public Function GetDefinition() As Definition
            Return New InternalDefinition(_name, If(_spec Is Nothing, Nothing, New ForgeTypeId(_spec)))
        End Function

        Public Function GetValue() As ParameterValue
            Select Case _storage
                Case StorageType.String : Return New StringParameterValue(CStr(_value))
                Case StorageType.Integer : Return New IntegerParameterValue(CInt(_value))
                Case Else : Return New DoubleParameterValue(CDbl(_value))
            End Select
        End Function

        Public Sub SetValue(value As ParameterValue)
            If IsDrivenByFormula Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The global parameter is driven by a formula.")
            If TypeOf value Is StringParameterValue AndAlso _storage = StorageType.String Then
                _value = DirectCast(value, StringParameterValue).Value
            ElseIf TypeOf value Is IntegerParameterValue AndAlso _storage = StorageType.Integer Then
                _value = DirectCast(value, IntegerParameterValue).Value
            ElseIf TypeOf value Is DoubleParameterValue AndAlso _storage = StorageType.Double Then
                _value = DirectCast(value, DoubleParameterValue).Value
            Else
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The value does not match the type of the global parameter.")
            End If
        End Sub

        Public Property Formula As String
            Get
                Return _formula
            End Get
            Set(value As String)
                _formula = If(value, "")
            End Set
        End Property

        Public ReadOnly Property IsDrivenByFormula As Boolean
            Get
                Return _formula <> ""
            End Get
        End Property
    End Class

    Public NotInheritable Class GlobalParametersManager
        Public Shared Function GetGlobalParametersOrdered(document As Document) As IList(Of ElementId)
            Return document.AllElements().OfType(Of GlobalParameter)().Select(Function(g) g.Id).ToList()
        End Function
    End Class

    ' ---- links and external files ----

    Public Class ExternalResourceType
        Friend ReadOnly _name As String

        Friend Sub New(name As String)
            _name = name
        End Sub
    End Class

    Public Class ExternalResourceTypes
        Public Class BuiltInExternalResourceTypes
            Public Shared ReadOnly Property RevitLink As New ExternalResourceType("RevitLink")
            Public Shared ReadOnly Property CADLink As New ExternalResourceType("CADLink")
        End Class
    End Class

    Public Class ExternalResourceReference
        Friend Sub New(path As String)
            InSessionPath = path
        End Sub

        Public ReadOnly Property InSessionPath As String
    End Class

    Public Class ExternalFileReference
        Friend ReadOnly _path As String
        Friend ReadOnly _pathType As PathType
        Friend ReadOnly _type As ExternalFileReferenceType
        Friend ReadOnly _status As LinkedFileStatus
        Friend ReadOnly _hostPath As String

        Friend Sub New(path As String, pathType As PathType, type As ExternalFileReferenceType, status As LinkedFileStatus, hostPath As String)
            _path = path
            _pathType = pathType
            _type = type
            _status = status
            _hostPath = hostPath
        End Sub

        Public ReadOnly Property PathType As PathType
            Get
                Return _pathType
            End Get
        End Property

        Public ReadOnly Property ExternalFileReferenceType As ExternalFileReferenceType
            Get
                Return _type
            End Get
        End Property

        ''' <summary>The path as stored: relative to the host model's folder when PathType is Relative.</summary>
        Public Function GetPath() As ModelPath
            If _pathType = PathType.Relative AndAlso Not String.IsNullOrEmpty(_hostPath) AndAlso IO.Path.IsPathRooted(_path) Then
                Return ModelPathUtils.ConvertUserVisiblePathToModelPath(RelativeTo(IO.Path.GetDirectoryName(_hostPath), _path))
            End If
            Return ModelPathUtils.ConvertUserVisiblePathToModelPath(_path)
        End Function

        Public Function GetAbsolutePath() As ModelPath
            Return ModelPathUtils.ConvertUserVisiblePathToModelPath(_path)
        End Function

        Public Function GetLinkedFileStatus() As LinkedFileStatus
            Return _status
        End Function

        Private Shared Function RelativeTo(folder As String, path As String) As String
            Dim f = New Uri(folder.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar)
            Return Uri.UnescapeDataString(f.MakeRelativeUri(New Uri(path)).ToString()).Replace("/"c, IO.Path.DirectorySeparatorChar)
        End Function
    End Class

    Public Class RevitLinkOptions
        Public Sub New(isRelative As Boolean)
            Me.IsRelative = isRelative
        End Sub

        Public Property IsRelative As Boolean
    End Class

    Public Class WorksetConfiguration
    End Class

    Public Interface ISaveSharedCoordinatesCallback
    End Interface

    Public Class LinkLoadResult
        Friend Sub New(id As ElementId, result As LinkLoadResultType)
            ElementId = id
            LoadResult = result
        End Sub

        Public ReadOnly Property ElementId As ElementId
        Public ReadOnly Property LoadResult As LinkLoadResultType
    End Class

    ''' <summary>The type of a Revit or CAD link: the linked file's path, how it is stored, and whether it is loaded.</summary>
    Public MustInherit Class LinkTypeBase
        Inherits ElementType

        Friend _path As String
        Friend _pathType As PathType
        Friend _status As LinkedFileStatus

        Friend Sub New(doc As Document, path As String, pathType As PathType)
            MyBase.New(doc, BuiltInCategory.INVALID)
            _pathType = pathType
            SetPath(path)
        End Sub

        Friend MustOverride ReadOnly Property ReferenceType As ExternalFileReferenceType

        ''' <summary>Points the link at path and loads it when the file exists.</summary>
        Friend Function SetPath(path As String) As LinkLoadResultType
            If Not IO.File.Exists(path) Then Throw New Autodesk.Revit.Exceptions.FileNotFoundException("The linked file """ & path & """ does not exist.")
            _path = IO.Path.GetFullPath(path)
            _name = IO.Path.GetFileName(path)
            _status = LinkedFileStatus.Loaded
            Return LinkLoadResultType.LinkLoaded
        End Function

        Public Overrides Function IsExternalFileReference() As Boolean
            Return True
        End Function

        Public Overrides Function GetExternalFileReference() As ExternalFileReference
            Return New ExternalFileReference(_path, _pathType, ReferenceType, _status, _doc.PathName)
        End Function

        ''' <summary>
        ''' The resourceType argument is ignored here, and the link's own path is always returned.
        ''' Revit returns the reference for the resource type that is asked for.
        ''' </summary>
        Public Function GetExternalResourceReference(resourceType As ExternalResourceType) As ExternalResourceReference
            Return New ExternalResourceReference(_path)
        End Function

        Public Function Reload() As LinkLoadResult
            _status = If(IO.File.Exists(_path), LinkedFileStatus.Loaded, LinkedFileStatus.NotFound)
            Return New LinkLoadResult(Id, If(_status = LinkedFileStatus.Loaded, LinkLoadResultType.LinkLoaded, LinkLoadResultType.LinkNotFound))
        End Function
    End Class

    Public Class RevitLinkType
        Inherits LinkTypeBase

        Friend _nested As Boolean

        Public Sub New(doc As Document, path As String, Optional pathType As PathType = PathType.Relative, Optional isNested As Boolean = False)
            MyBase.New(doc, path, pathType)
            _nested = isNested
        End Sub

        Friend Overrides ReadOnly Property ReferenceType As ExternalFileReferenceType
            Get
                Return ExternalFileReferenceType.RevitLink
            End Get
        End Property

        Public Shared Function Create(document As Document, path As ModelPath, options As RevitLinkOptions) As LinkLoadResult
            Dim t As New RevitLinkType(document, ModelPathUtils.ConvertModelPathToUserVisiblePath(path), If(options.IsRelative, PathType.Relative, PathType.Absolute))
            Return New LinkLoadResult(t.Id, LinkLoadResultType.LinkLoaded)
        End Function

        Public ReadOnly Property IsNestedLink As Boolean
            Get
                Return _nested
            End Get
        End Property

        ''' <summary>
        ''' The WorksetConfiguration is ignored here, so nothing decides which worksets open. Revit
        ''' uses it to choose the worksets of the linked model that are opened on reload.
        ''' </summary>
        Public Function LoadFrom(path As ModelPath, config As WorksetConfiguration) As LinkLoadResult
            Return New LinkLoadResult(Id, SetPath(ModelPathUtils.ConvertModelPathToUserVisiblePath(path)))
        End Function

        ''' <summary>
        ''' The callback is ignored here and the status simply becomes Unloaded. Revit calls it to
        ''' ask whether shared-coordinate changes to the link should be saved before unloading.
        ''' </summary>
        Public Sub Unload(callback As ISaveSharedCoordinatesCallback)
            _status = LinkedFileStatus.Unloaded
        End Sub
    End Class

    Public Class RevitLinkInstance
        Inherits Instance

        Private Sub New(doc As Document)
            MyBase.New(doc, BuiltInCategory.OST_RvtLinks)
        End Sub

        Public Shared Function Create(document As Document, revitLinkTypeId As ElementId) As RevitLinkInstance
            Dim t = TryCast(document.GetElement(revitLinkTypeId), RevitLinkType)
            If t Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("revitLinkTypeId is not a Revit link type.")
            Return New RevitLinkInstance(document) With {._typeId = revitLinkTypeId, ._name = t.Name}
        End Function

        ''' <summary>The linked document when the link is loaded: the open document of that path, or the file opened as a link.</summary>
        Public Function GetLinkDocument() As Document
            Dim t = TryCast(_doc.GetElement(_typeId), RevitLinkType)
            If t Is Nothing OrElse t._status <> LinkedFileStatus.Loaded OrElse Not IO.File.Exists(t._path) Then Return Nothing
            For Each d As Document In _doc.Application.Documents
                If String.Equals(d.PathName, t._path, StringComparison.OrdinalIgnoreCase) Then Return d
            Next
            Dim linked = _doc.Application.OpenDocumentFile(t._path)
            linked.IsLinked = True
            Return linked
        End Function
    End Class

    Public Class CADLinkType
        Inherits LinkTypeBase

        Public Sub New(doc As Document, path As String, Optional pathType As PathType = PathType.Relative)
            MyBase.New(doc, path, pathType)
        End Sub

        Friend Overrides ReadOnly Property ReferenceType As ExternalFileReferenceType
            Get
                Return ExternalFileReferenceType.CADLink
            End Get
        End Property

        Public Function LoadFrom(path As String) As LinkLoadResult
            Return New LinkLoadResult(Id, SetPath(path))
        End Function

        ''' <summary>
        ''' This is always False here, whatever the link. Revit returns True for a CAD link loaded
        ''' through an external resource server.
        ''' </summary>
        Public Function RefersToExternalResourceReferences() As Boolean
            Return False
        End Function
    End Class

    ''' <summary>The link paths saved in a model file, read and rewritten without opening the model in the session.</summary>
    Public Class TransmissionData
        Friend _refs As New Dictionary(Of Integer, ExternalFileReference)
        Friend _desired As New Dictionary(Of Integer, String)

        Public Property IsTransmitted As Boolean

        Public Shared Function ReadTransmissionData(path As ModelPath) As TransmissionData
            Dim file = ModelPathUtils.ConvertModelPathToUserVisiblePath(path)
            If Not IO.File.Exists(file) Then Return Nothing
            Dim doc = DocumentFile.Read(New ApplicationServices.Application(), file)
            Dim td As New TransmissionData()
            For Each t In doc.AllElements().OfType(Of LinkTypeBase)()
                td._refs(t.Id.IntegerValue) = t.GetExternalFileReference()
            Next
            Return td
        End Function

        ''' <summary>Writes the desired link paths into the model file.</summary>
        Public Shared Sub WriteTransmissionData(path As ModelPath, data As TransmissionData)
            Dim file = ModelPathUtils.ConvertModelPathToUserVisiblePath(path)
            Dim doc = DocumentFile.Read(New ApplicationServices.Application(), file)
            For Each kv In data._desired
                Dim t = TryCast(doc.GetElement(New ElementId(kv.Key)), LinkTypeBase)
                If t Is Nothing Then Continue For
                Dim p = kv.Value
                If Not IO.Path.IsPathRooted(p) Then p = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(file)), p)
                t._path = IO.Path.GetFullPath(p)
                t._status = If(IO.File.Exists(t._path), LinkedFileStatus.Loaded, LinkedFileStatus.NotFound)
            Next
            DocumentFile.Write(doc, file)
        End Sub

        Public Function GetAllExternalFileReferenceIds() As ICollection(Of ElementId)
            Return _refs.Keys.Select(Function(k) New ElementId(k)).ToList()
        End Function

        Public Function GetLastSavedReferenceData(id As ElementId) As ExternalFileReference
            Return _refs(id.IntegerValue)
        End Function

        ''' <summary>
        ''' Only the path is kept; pathType and shouldLoad are dropped. WriteTransmissionData
        ''' therefore resolves a relative path against the model's folder and sets Loaded or
        ''' NotFound from whether the file exists, not from shouldLoad.
        ''' </summary>
        Public Sub SetDesiredReferenceData(id As ElementId, path As ModelPath, pathType As PathType, shouldLoad As Boolean)
            _desired(id.IntegerValue) = ModelPathUtils.ConvertModelPathToUserVisiblePath(path)
        End Sub
    End Class

    Partial Public Class Document
        ''' <summary>Links a CAD file: one CADLinkType per path and a new ImportInstance of it, owned by the view when ThisViewOnly.</summary>
        Public Function Link(file As String, options As DWGImportOptions, pDBView As View, ByRef elementId As ElementId) As Boolean
            ' This always returns True, and only ThisViewOnly is read from the options. ColorMode
            ' and VisibleLayersOnly change nothing here, unlike in Revit, where the import options
            ' shape the link.
            Dim full = IO.Path.GetFullPath(file)
            Dim t = _elements.Values.OfType(Of CADLinkType)().FirstOrDefault(Function(c) String.Equals(c._path, full, StringComparison.OrdinalIgnoreCase))
            If t Is Nothing Then t = New CADLinkType(Me, full, PathType.Absolute)
            elementId = New ImportInstance(t, If(options IsNot Nothing AndAlso options.ThisViewOnly, pDBView, Nothing)).Id
            Return True
        End Function
    End Class

    ' ---- export and import options ----

    Public Class IFCExportOptions
        Friend ReadOnly _options As New Dictionary(Of String, String)

        Public Property FileVersion As IFCVersion
        Public Property WallAndColumnSplitting As Boolean
        Public Property FilterViewId As ElementId = ElementId.InvalidElementId
        Public Property SpaceBoundaryLevel As Integer

        Public Sub AddOption(name As String, value As String)
            _options(name) = value
        End Sub
    End Class

    Public Class FBXExportOptions
    End Class

    Public Class DWFExportOptions
        Public Property MergedViews As Boolean
    End Class

    Public Class DWFXExportOptions
        Inherits DWFExportOptions
    End Class

    Public Class ACADExportOptions
        Public Property LineScaling As LineScaling = LineScaling.PaperSpace
    End Class

    Public Class DWGExportOptions
        Inherits ACADExportOptions

        ''' <summary>The options of the export setup with that name, or Nothing when there is none.</summary>
        Public Shared Function GetPredefinedOptions(document As Document, setupName As String) As DWGExportOptions
            Dim s = document.AllElements().OfType(Of ExportDWGSettings)().FirstOrDefault(Function(x) x.Name = setupName)
            If s Is Nothing Then Return Nothing
            Return New DWGExportOptions With {.LineScaling = s._lineScaling}
        End Function
    End Class

    ''' <summary>A named DWG export setup.</summary>
    Public Class ExportDWGSettings
        Inherits Element

        Friend _lineScaling As LineScaling = LineScaling.PaperSpace

        Public Sub New(doc As Document, name As String)
            MyBase.New(doc)
            _name = name
        End Sub
    End Class

    Public Class DWGImportOptions
        Public Property ColorMode As ImportColorMode = ImportColorMode.Preserved
        Public Property ThisViewOnly As Boolean
        Public Property VisibleLayersOnly As Boolean
    End Class

    ' ---- performance adviser ----

    Public Class PerformanceAdviserRuleId
        Public Sub New(guid As Guid)
            Me.Guid = guid
        End Sub

        Public ReadOnly Property Guid As Guid
    End Class

    ''' <summary>Runs the one rule the add-ins use, "unused families and types": element types that no element uses.</summary>
    Public Class PerformanceAdviser
        Friend Shared ReadOnly UnusedRule As New Guid("e8c63650-70b7-435a-9010-ec97660c1bda")

        ''' <summary>
        ''' This builds a new adviser on each call. In Revit it returns the one shared adviser of
        ''' the application.
        ''' </summary>
        Public Shared Function GetPerformanceAdviser() As PerformanceAdviser
            Return New PerformanceAdviser()
        End Function

        Public Function ExecuteRules(document As Document, rules As IList(Of PerformanceAdviserRuleId)) As IList(Of FailureMessage)
            Dim result As New List(Of FailureMessage)
            ' Only the unused-families-and-types rule is recognised. Any other rule id in the list
            ' yields no message, whereas Revit runs each rule that is passed.
            If Not rules.Any(Function(r) r.Guid = UnusedRule) Then Return result
            Dim used As New HashSet(Of ElementId)(document.AllElements().Select(Function(e) e.GetTypeId()))
            For Each g In [Enum].GetValues(GetType(ElementTypeGroup))
                used.Add(document.GetDefaultElementTypeId(CType(g, ElementTypeGroup)))
            Next
            Dim unused = document.AllElements().OfType(Of ElementType)().Where(Function(t) Not TypeOf t Is LinkTypeBase AndAlso Not used.Contains(t.Id)).Select(Function(t) t.Id).ToList()
            If unused.Count > 0 Then
                result.Add(New FailureMessage(New FailureDefinitionId(UnusedRule), FailureSeverity.Warning, "Project contains unused families and types").SetFailingElements(unused))
            End If
            Return result
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.DB.Macros

    Public Class Macro
        Private ReadOnly _run As Action

        Public Sub New(name As String, run As Action)
            Me.Name = name
            _run = run
        End Sub

        Public ReadOnly Property Name As String

        Public Sub Execute()
            _run()
        End Sub
    End Class

    Public Class MacroModule
        Inherits List(Of Macro)

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public Function GetMacro(name As String) As Macro
            Dim m = Me.FirstOrDefault(Function(x) x.Name = name)
            If m Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("No macro named """ & name & """.")
            Return m
        End Function
    End Class

    ''' <summary>The macro modules of an application or a document.</summary>
    Public Class MacroManager
        Inherits List(Of MacroModule)

        Private Shared ReadOnly _managers As New ConditionalWeakTable(Of Object, MacroManager)

        Public Shared Function GetMacroManager(application As Autodesk.Revit.ApplicationServices.Application) As MacroManager
            Return _managers.GetValue(application, Function(k) New MacroManager())
        End Function

        Public Shared Function GetMacroManager(document As Autodesk.Revit.DB.Document) As MacroManager
            Return _managers.GetValue(document, Function(k) New MacroManager())
        End Function
    End Class

End Namespace
