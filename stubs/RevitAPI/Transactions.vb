' Stand-in for the Revit API (RevitAPI.dll): transactions, sub-transactions, groups and failure processing.
' Each Start takes a snapshot of the document; RollBack, or Dispose while still started, puts it back.
Imports System.Collections.Generic
Imports Autodesk.Revit.DB.Events

Namespace Autodesk.Revit.DB

    Public MustInherit Class TransactionBase
        Implements IDisposable

        Protected ReadOnly _doc As Document
        Protected _status As TransactionStatus = TransactionStatus.Uninitialized
        Private _state As DocumentState

        Protected Sub New(doc As Document)
            If doc Is Nothing Then Throw New ArgumentNullException(NameOf(doc))
            _doc = doc
        End Sub

        Protected Function Begin() As TransactionStatus
            If _status = TransactionStatus.Started Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has already started.")
            _state = _doc.TakeSnapshot()
            _status = TransactionStatus.Started
            _doc._openCount += 1
            Return _status
        End Function

        Protected Sub CheckStarted()
            If _status <> TransactionStatus.Started Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has not been started.")
        End Sub

        Protected Overridable Sub Ended()
        End Sub

        Protected Function Finish() As TransactionStatus
            CheckStarted()
            _status = TransactionStatus.Committed
            _doc._openCount -= 1
            Ended()
            Return _status
        End Function

        Public Function RollBack() As TransactionStatus
            CheckStarted()
            _state.Restore()
            _status = TransactionStatus.RolledBack
            _doc._openCount -= 1
            Ended()
            Return _status
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _status = TransactionStatus.Started Then RollBack()
        End Sub
    End Class

    Public Class Transaction
        Inherits TransactionBase

        Private _name As String
        Private _options As New FailureHandlingOptions()

        Public Sub New(doc As Document, Optional name As String = "")
            MyBase.New(doc)
            _name = name
        End Sub

        ''' <summary>
        ''' Revit's Start throws when the transaction has no name. This stub accepts the empty
        ''' default from the constructor, so an unnamed transaction that would fail in Revit starts
        ''' here.
        ''' </summary>
        Public Function Start() As TransactionStatus
            If _doc._openTransaction IsNot Nothing Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("Another transaction is already open in the document.")
            _doc._failures.Clear()
            Begin()
            _doc._openTransaction = Me
            Return _status
        End Function

        ''' <summary>Runs failure processing on the failures posted during the transaction, then commits or rolls back.</summary>
        Public Function Commit() As TransactionStatus
            ' Revit first runs the IFailuresPreprocessor held in the transaction's
            ' FailureHandlingOptions, then raises FailuresProcessing. This stub's
            ' FailureHandlingOptions cannot hold a preprocessor, so only the event handlers see
            ' the failures, and any non-warning still pending after them rolls the transaction
            ' back.
            CheckStarted()
            If _doc._failures.Count > 0 Then
                Dim accessor As New FailuresAccessor(_doc, _doc._failures, _options)
                Dim args As New FailuresProcessingEventArgs(accessor)
                _doc.Application.RaiseFailuresProcessing(_doc, args)
                Dim result = args.GetProcessingResult()
                Dim errors = _doc._failures.Any(Function(f) f.GetSeverity() <> FailureSeverity.Warning)
                If result = FailureProcessingResult.ProceedWithRollBack OrElse errors Then
                    _doc._failures.Clear()
                    Return RollBack()
                End If
                _doc._failures.Clear()
            End If
            Return Finish()
        End Function

        Protected Overrides Sub Ended()
            If _doc._openTransaction Is Me Then _doc._openTransaction = Nothing
        End Sub
    End Class

    Public Class SubTransaction
        Inherits TransactionBase

        Public Sub New(doc As Document)
            MyBase.New(doc)
        End Sub

        Public Function Start() As TransactionStatus
            If _doc._openTransaction Is Nothing Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("A sub-transaction needs an open transaction.")
            Return Begin()
        End Function

        Public Function Commit() As TransactionStatus
            Return Finish()
        End Function
    End Class

    Public Class TransactionGroup
        Inherits TransactionBase

        Private _name As String

        Public Sub New(doc As Document, Optional name As String = "")
            MyBase.New(doc)
            _name = name
        End Sub

        Public Function Start() As TransactionStatus
            If _doc._openTransaction IsNot Nothing Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("A transaction group cannot start inside a transaction.")
            Return Begin()
        End Function

        Public Function Commit() As TransactionStatus
            Return Finish()
        End Function

        ''' <summary>
        ''' Assimilate does just what Commit does here and only ends the group. In Revit it merges
        ''' the group's transactions into a single undo entry.
        ''' </summary>
        Public Function Assimilate() As TransactionStatus
            Return Finish()
        End Function
    End Class

    ' ---- failures ----
    Public Interface IFailuresPreprocessor
        Function PreprocessFailures(failuresAccessor As FailuresAccessor) As FailureProcessingResult
    End Interface

    Public Class FailureHandlingOptions
        Friend ClearAfterRollback As Boolean

        Public Function SetClearAfterRollback(clear As Boolean) As FailureHandlingOptions
            ClearAfterRollback = clear
            Return Me
        End Function

    End Class

    Public Class FailureDefinitionId
        Public Sub New(guid As Guid)
            Me.Guid = guid
        End Sub

        Public ReadOnly Property Guid As Guid
    End Class

    ''' <summary>A failure posted to a document during a transaction (Document.PostFailure).</summary>
    Public Class FailureMessage
        Friend ReadOnly _id As FailureDefinitionId
        Private ReadOnly _severity As FailureSeverity
        Private ReadOnly _text As String
        Friend _failing As New List(Of ElementId)
        Friend _additional As New List(Of ElementId)
        Friend _resolution As String

        Public Sub New(id As FailureDefinitionId, severity As FailureSeverity, description As String)
            _id = id
            _severity = severity
            _text = description
        End Sub

        Public Function GetSeverity() As FailureSeverity
            Return _severity
        End Function

        Public Function GetDescriptionText() As String
            Return _text
        End Function

        Public Function SetFailingElements(ids As ICollection(Of ElementId)) As FailureMessage
            _failing = ids.ToList()
            Return Me
        End Function

        Public Function SetAdditionalElements(ids As ICollection(Of ElementId)) As FailureMessage
            _additional = ids.ToList()
            Return Me
        End Function

        ''' <summary>Names the resolution a FailuresAccessor.ResolveFailure applies.</summary>
        Public Function SetDefaultResolutionCaption(caption As String) As FailureMessage
            _resolution = caption
            Return Me
        End Function

        Public Function GetFailingElements() As ICollection(Of ElementId)
            Return _failing.ToList()
        End Function

        Public Function GetAdditionalElements() As ICollection(Of ElementId)
            Return _additional.ToList()
        End Function

        Public Function HasResolutions() As Boolean
            Return _resolution IsNot Nothing
        End Function

        Public Function GetDefaultResolutionCaption() As String
            Return If(_resolution, "")
        End Function
    End Class

    Public Class FailureMessageAccessor
        Friend ReadOnly Message As FailureMessage

        Friend Sub New(message As FailureMessage)
            Me.Message = message
        End Sub

        Public Function GetSeverity() As FailureSeverity
            Return Message.GetSeverity()
        End Function

        Public Function GetDescriptionText() As String
            Return Message.GetDescriptionText()
        End Function

        Public Function HasResolutions() As Boolean
            Return Message.HasResolutions()
        End Function

        Public Function CloneFailureMessage() As FailureMessage
            Dim copy As New FailureMessage(Message._id, Message.GetSeverity(), Message.GetDescriptionText())
            copy._failing = Message._failing.ToList()
            copy._additional = Message._additional.ToList()
            copy._resolution = Message._resolution
            Return copy
        End Function
    End Class

    ''' <summary>The failures of one transaction: deleting or resolving one takes it off the document's list.</summary>
    Public Class FailuresAccessor
        Private ReadOnly _doc As Document
        Private ReadOnly _failures As List(Of FailureMessage)
        Private _options As FailureHandlingOptions

        Friend Sub New(doc As Document, failures As List(Of FailureMessage), options As FailureHandlingOptions)
            _doc = doc
            _failures = failures
            _options = options
        End Sub

        Public Function GetDocument() As Document
            Return _doc
        End Function

        Public Function GetFailureMessages() As IList(Of FailureMessageAccessor)
            Return _failures.Select(Function(f) New FailureMessageAccessor(f)).ToList()
        End Function

        Public Function GetFailureMessages(severity As FailureSeverity) As IList(Of FailureMessageAccessor)
            Return _failures.Where(Function(f) f.GetSeverity() = severity).Select(Function(f) New FailureMessageAccessor(f)).ToList()
        End Function

        Public Sub DeleteAllWarnings()
            _failures.RemoveAll(Function(f) f.GetSeverity() = FailureSeverity.Warning)
        End Sub

        Public Sub DeleteWarning(failure As FailureMessageAccessor)
            If failure.GetSeverity() <> FailureSeverity.Warning Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The failure is not a warning.")
            _failures.Remove(failure.Message)
        End Sub

        ''' <summary>Applies the failure's resolution; one without a resolution cannot be resolved.</summary>
        Public Sub ResolveFailure(failure As FailureMessageAccessor)
            If Not failure.HasResolutions() Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The failure has no resolution.")
            ' Here resolving only takes the failure off the list. Revit's ResolveFailure applies
            ' the failure's resolution, which can change the document.
            _failures.Remove(failure.Message)
        End Sub

        ''' <summary>A failure can be resolved while it is still pending.</summary>
        Public Function IsFailureResolutionPermitted(failure As FailureMessageAccessor) As Boolean
            Return _failures.Contains(failure.Message)
        End Function

        Public Function GetFailureHandlingOptions() As FailureHandlingOptions
            Return _options
        End Function

        Public Sub SetFailureHandlingOptions(options As FailureHandlingOptions)
            _options = options
        End Sub
    End Class

    Partial Public Class Document
        ''' <summary>Posts a failure to the open transaction; it is processed when the transaction commits.</summary>
        Public Function PostFailure(message As FailureMessage) As FailureMessageKey
            If _openTransaction Is Nothing Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("No transaction is open.")
            _failures.Add(message)
            Return New FailureMessageKey()
        End Function
    End Class

    Public Class FailureMessageKey
    End Class

End Namespace

Namespace Autodesk.Revit.DB.Events

    Public Class RevitAPIEventArgs
        Inherits EventArgs
    End Class

    Public Class FailuresProcessingEventArgs
        Inherits RevitAPIEventArgs

        Private ReadOnly _accessor As FailuresAccessor
        Private _result As FailureProcessingResult = FailureProcessingResult.Continue

        Friend Sub New(accessor As FailuresAccessor)
            _accessor = accessor
        End Sub

        Public Function GetFailuresAccessor() As FailuresAccessor
            Return _accessor
        End Function

        Public Sub SetProcessingResult(result As FailureProcessingResult)
            _result = result
        End Sub

        Public Function GetProcessingResult() As FailureProcessingResult
            Return _result
        End Function
    End Class

    Public Class DocumentSavedEventArgs
        Inherits RevitAPIEventArgs

        Public Sub New(doc As Document)
            Document = doc
        End Sub

        Public ReadOnly Property Document As Document
    End Class

    Public Class DocumentSavedAsEventArgs
        Inherits RevitAPIEventArgs

        Public Sub New(doc As Document, originalPath As String)
            Document = doc
            Me.OriginalPath = originalPath
        End Sub

        Public ReadOnly Property Document As Document
        Public ReadOnly Property OriginalPath As String
    End Class

End Namespace
