' Stand-in for the Revit API (RevitAPIUI.dll): UIDocument, its open views and its selection with queued picks.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.UI

    ''' <summary>A document as the UI shows it. Open views and selection belong to the document, so every UIDocument of it shares them.</summary>
    Public Class UIDocument
        Private Shared ReadOnly _states As New ConditionalWeakTable(Of Document, DocumentUIState)
        Private ReadOnly _doc As Document
        Private ReadOnly _app As UIApplication

        Public Sub New(document As Document)
            Me.New(document, If(UIApplication.Current IsNot Nothing AndAlso UIApplication.Current.Application Is document.Application,
                                UIApplication.Current, New UIApplication(document.Application)))
        End Sub

        Friend Sub New(document As Document, app As UIApplication)
            _doc = document
            _app = app
        End Sub

        Private ReadOnly Property State As DocumentUIState
            Get
                Return _states.GetValue(_doc, Function(d) New DocumentUIState(d))
            End Get
        End Property

        Public ReadOnly Property Document As Document
            Get
                Return _doc
            End Get
        End Property

        Public ReadOnly Property Application As UIApplication
            Get
                Return _app
            End Get
        End Property

        Public ReadOnly Property Selection As Global.Autodesk.Revit.UI.Selection.Selection
            Get
                Return State.Selection
            End Get
        End Property

        ''' <summary>Setting it opens the view, makes this document the active one and raises ViewActivated.</summary>
        Public Property ActiveView As View
            Get
                Return _doc.ActiveView
            End Get
            Set(value As View)
                _doc.ActiveView = value
                _app.Activate(_doc)
            End Set
        End Property

        Public Function GetOpenUIViews() As IList(Of UIView)
            Dim open = State.OpenViews
            If _doc.ActiveView IsNot Nothing AndAlso Not open.Contains(_doc.ActiveView.Id) Then open.Add(_doc.ActiveView.Id)
            open.RemoveAll(Function(id) _doc.GetElement(id) Is Nothing)
            Return open.Select(Function(id) New UIView(open, id)).ToList()
        End Function

        Public Sub RefreshActiveView()
        End Sub

        ''' <summary>Revit zooms to the elements; the stand-in keeps them in ShownElementIds.</summary>
        Public Sub ShowElements(elementIds As ICollection(Of ElementId))
            If elementIds.Count = 0 Then Throw New Autodesk.Revit.Exceptions.ArgumentException("No elements to show.")
            State.ShownElementIds = elementIds.ToList()
        End Sub

        ''' <summary>Stand-in only: the elements last shown by ShowElements.</summary>
        Public ReadOnly Property ShownElementIds As IList(Of ElementId)
            Get
                Return State.ShownElementIds
            End Get
        End Property
    End Class

    Friend Class DocumentUIState
        Public ReadOnly Selection As Global.Autodesk.Revit.UI.Selection.Selection
        Public ReadOnly OpenViews As New List(Of ElementId)
        Public ShownElementIds As IList(Of ElementId) = New List(Of ElementId)

        Public Sub New(doc As Document)
            Selection = New Global.Autodesk.Revit.UI.Selection.Selection(doc)
        End Sub
    End Class

    Public Class UIView
        Private ReadOnly _open As List(Of ElementId)

        Friend Sub New(open As List(Of ElementId), viewId As ElementId)
            _open = open
            Me.ViewId = viewId
        End Sub

        Public ReadOnly Property ViewId As ElementId

        Public Function Close() As Boolean
            Return _open.Remove(ViewId)
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.UI.Selection

    Public Enum ObjectType
        Element = 1
    End Enum

    Public Interface ISelectionFilter
        Function AllowElement(elem As Element) As Boolean
        Function AllowReference(reference As Reference, position As XYZ) As Boolean
    End Interface

    ''' <summary>
    ''' The selected ids, and picks answered from Queued, which a host or test fills beforehand: an Element, ElementId or
    ''' Reference per PickObject (one the filter refuses is passed over), a list of them per PickObjects (the final
    ''' pick set), an XYZ per PickPoint. An empty queue is the user cancelling, as in Revit.
    ''' </summary>
    Public Class Selection
        Private ReadOnly _doc As Document
        Private _ids As New List(Of ElementId)

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Public ReadOnly Property Queued As New Queue(Of Object)

        Public Function GetElementIds() As ICollection(Of ElementId)
            Return New List(Of ElementId)(_ids)
        End Function

        Public Sub SetElementIds(elementIds As ICollection(Of ElementId))
            _ids = New List(Of ElementId)(elementIds)
        End Sub

        Public Function PickObject(objectType As ObjectType, selectionFilter As ISelectionFilter, statusPrompt As String) As Reference
            Do
                Dim picked = ToReference(NextPick())
                If Allowed(picked, selectionFilter) Then Return picked
            Loop
        End Function

        Public Function PickObjects(objectType As ObjectType, selectionFilter As ISelectionFilter, statusPrompt As String,
                                    Optional pPreSelected As IList(Of Reference) = Nothing) As IList(Of Reference)
            Dim picked = CType(NextPick(), IEnumerable).Cast(Of Object)().Select(AddressOf ToReference)
            Return picked.Where(Function(r) Allowed(r, selectionFilter)).ToList()
        End Function

        Public Function PickPoint(statusPrompt As String) As XYZ
            Return CType(NextPick(), XYZ)
        End Function

        Private Function NextPick() As Object
            If Queued.Count = 0 Then Throw New Autodesk.Revit.Exceptions.OperationCanceledException("The user cancelled the operation.")
            Return Queued.Dequeue()
        End Function

        Private Function ToReference(picked As Object) As Reference
            If TypeOf picked Is ElementId Then picked = _doc.GetElement(CType(picked, ElementId))
            Dim elem = TryCast(picked, Element)
            Return If(elem Is Nothing, CType(picked, Reference), New Reference(elem))
        End Function

        Private Function Allowed(picked As Reference, filter As ISelectionFilter) As Boolean
            Return filter Is Nothing OrElse filter.AllowElement(_doc.GetElement(picked))
        End Function
    End Class

End Namespace
