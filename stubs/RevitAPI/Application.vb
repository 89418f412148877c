' Stand-in for the Revit API (RevitAPI.dll): the application (open documents, events) and the DocumentSet.
Imports System.Collections.Generic
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Events

Namespace Autodesk.Revit.ApplicationServices

    Public Class Application
        Private ReadOnly _documents As New DocumentSet()

        Public Event FailuresProcessing As EventHandler(Of FailuresProcessingEventArgs)
        Public Event DocumentSaved As EventHandler(Of DocumentSavedEventArgs)
        Public Event DocumentSavedAs As EventHandler(Of DocumentSavedAsEventArgs)

        Public ReadOnly Property Documents As DocumentSet
            Get
                Return _documents
            End Get
        End Property

        Public ReadOnly Property ShortCurveTolerance As Double = 1 / 256.0
        ''' <summary>
        ''' Settable in this stub, while Revit's Application.RecordingJournalFilename is read-only.
        ''' </summary>
        Public Property RecordingJournalFilename As String = ""

        ''' <summary>Opens a document saved by the stand-in; a document already open under that path is returned as it is.</summary>
        Public Function OpenDocumentFile(fileName As String) As Document
            Dim full = IO.Path.GetFullPath(fileName)
            For Each d As Document In _documents
                If Not String.IsNullOrEmpty(d.PathName) AndAlso String.Equals(IO.Path.GetFullPath(d.PathName), full, StringComparison.OrdinalIgnoreCase) Then Return d
            Next
            Return DocumentFile.Read(Me, full)
        End Function

        Public Function OpenDocumentFile(modelPath As ModelPath, options As OpenOptions) As Document
            Dim doc = OpenDocumentFile(ModelPathUtils.ConvertModelPathToUserVisiblePath(modelPath))
            If options IsNot Nothing AndAlso options.DetachFromCentralOption <> DetachFromCentralOption.DoNotDetach Then
                doc.IsDetached = True
                If options.DetachFromCentralOption = DetachFromCentralOption.DetachAndDiscardWorksets Then doc.IsWorkshared = False
            End If
            Return doc
        End Function

        Friend Sub RaiseFailuresProcessing(doc As Document, args As FailuresProcessingEventArgs)
            RaiseEvent FailuresProcessing(Me, args)
        End Sub

        Friend Sub RaiseDocumentSaved(doc As Document)
            RaiseEvent DocumentSaved(Me, New DocumentSavedEventArgs(doc))
        End Sub

        Friend Sub RaiseDocumentSavedAs(doc As Document, originalPath As String)
            RaiseEvent DocumentSavedAs(Me, New DocumentSavedAsEventArgs(doc, originalPath))
        End Sub
    End Class

    ''' <summary>The application as seen at start-up; its events are the application's.</summary>
    Public Class ControlledApplication
        Private ReadOnly _app As Application

        Public Sub New(app As Application)
            _app = app
        End Sub

        Public Custom Event FailuresProcessing As EventHandler(Of FailuresProcessingEventArgs)
            AddHandler(value As EventHandler(Of FailuresProcessingEventArgs))
                AddHandler _app.FailuresProcessing, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of FailuresProcessingEventArgs))
                RemoveHandler _app.FailuresProcessing, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As FailuresProcessingEventArgs)
            End RaiseEvent
        End Event

        Public Custom Event DocumentSaved As EventHandler(Of DocumentSavedEventArgs)
            AddHandler(value As EventHandler(Of DocumentSavedEventArgs))
                AddHandler _app.DocumentSaved, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of DocumentSavedEventArgs))
                RemoveHandler _app.DocumentSaved, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As DocumentSavedEventArgs)
            End RaiseEvent
        End Event

        Public Custom Event DocumentSavedAs As EventHandler(Of DocumentSavedAsEventArgs)
            AddHandler(value As EventHandler(Of DocumentSavedAsEventArgs))
                AddHandler _app.DocumentSavedAs, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of DocumentSavedAsEventArgs))
                RemoveHandler _app.DocumentSavedAs, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As DocumentSavedAsEventArgs)
            End RaiseEvent
        End Event
    End Class

End Namespace

Namespace Autodesk.Revit.DB

    Public Class DocumentSet
        Implements IEnumerable

        Private ReadOnly _items As New List(Of Document)

        Public Sub Insert(doc As Document)
            ' Returns nothing in this stub, while Revit's DocumentSet.Insert returns a Boolean
            ' that tells whether the document was added.
            If Not _items.Contains(doc) Then _items.Add(doc)
        End Sub

        Public Sub [Erase](doc As Document)
            _items.Remove(doc)
        End Sub

        Public Function Contains(doc As Document) As Boolean
            Return _items.Contains(doc)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function
    End Class

End Namespace
