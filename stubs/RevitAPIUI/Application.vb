' Stand-in for the Revit API (RevitAPIUI.dll): the UI application, start-up, commands and external events.
Imports System.Collections.Generic
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI.Events

Namespace Autodesk.Revit.UI

    Public Enum Result
        Failed = -1
        Succeeded = 0
        Cancelled = 1
    End Enum

    Public Interface IExternalApplication
        Function OnStartup(application As UIControlledApplication) As Result
        Function OnShutdown(application As UIControlledApplication) As Result
    End Interface

    Public Interface IExternalCommand
        Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result
    End Interface

    Public Interface IExternalCommandAvailability
        Function IsCommandAvailable(applicationData As UIApplication, selectedCategories As CategorySet) As Boolean
    End Interface

    Public Interface IExternalEventHandler
        Sub Execute(app As UIApplication)
        Function GetName() As String
    End Interface

    ''' <summary>What Revit hands a command; a host or test sets Application.</summary>
    Public Class ExternalCommandData
        Public Property Application As UIApplication
    End Class

    Public Enum ExternalEventRequest
        Accepted
        Pending
        Denied
        TimedOut
    End Enum

    ''' <summary>Raise runs the handler's Execute at once, in the session that was current when the event was created.</summary>
    Public Class ExternalEvent
        Implements IDisposable

        Private ReadOnly _handler As IExternalEventHandler
        Private ReadOnly _app As UIApplication
        Private _disposed As Boolean

        Private Sub New(handler As IExternalEventHandler)
            _handler = handler
            _app = UIApplication.Current
        End Sub

        Public Shared Function Create(handler As IExternalEventHandler) As ExternalEvent
            Return New ExternalEvent(handler)
        End Function

        ''' <summary>
        ''' Revit only queues the request and calls Execute later, when it is idle and in API
        ''' context. Here Execute runs inside Raise on the caller's thread, so an exception from the
        ''' handler reaches the caller of Raise.
        ''' </summary>
        Public Function Raise() As ExternalEventRequest
            Dim app = If(_app, UIApplication.Current)
            If _disposed OrElse app Is Nothing Then Return ExternalEventRequest.Denied
            _handler.Execute(app)
            Return ExternalEventRequest.Accepted
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub
    End Class

    ''' <summary>A Revit session's UI: the active document, the ribbon, the palettes and the UI events.</summary>
    Public Class UIApplication
        Friend Const AddInsTab As String = "Add-Ins"

        ''' <summary>The session ExternalEvent runs handlers in; the host or a test sets it.</summary>
        Public Shared Property Current As UIApplication

        Private ReadOnly _app As ApplicationServices.Application
        Private _activeDoc As Document
        Private ReadOnly _tabs As New List(Of String) From {AddInsTab}
        Private ReadOnly _panels As New List(Of RibbonPanel)
        Private ReadOnly _panes As New Dictionary(Of Guid, DockablePane)

        Public Event Idling As EventHandler(Of IdlingEventArgs)
        Public Event ViewActivated As EventHandler(Of ViewActivatedEventArgs)
        Public Event DialogBoxShowing As EventHandler(Of DialogBoxShowingEventArgs)
        Public Event DockableFrameVisibilityChanged As EventHandler(Of DockableFrameVisibilityChangedEventArgs)

        Public Sub New(app As ApplicationServices.Application)
            _app = app
        End Sub

        Public ReadOnly Property Application As ApplicationServices.Application
            Get
                Return _app
            End Get
        End Property

        ''' <summary>
        ''' This is always IntPtr.Zero in this stub, unlike Revit, which gives the handle of its
        ''' main window. Code that parents a window on it gets no owner here.
        ''' </summary>
        Public ReadOnly Property MainWindowHandle As IntPtr = IntPtr.Zero

        ''' <summary>The document last activated while it stays open, else the last one opened; Nothing without one.</summary>
        Public ReadOnly Property ActiveUIDocument As UIDocument
            Get
                Dim doc = _activeDoc
                If doc Is Nothing OrElse Not doc.IsValidObject Then
                    doc = _app.Documents.Cast(Of Document)().LastOrDefault(Function(d) Not d.IsLinked)
                End If
                Return If(doc Is Nothing, Nothing, New UIDocument(doc, Me))
            End Get
        End Property

        Public Function OpenAndActivateDocument(fileName As String) As UIDocument
            Return Activate(_app.OpenDocumentFile(fileName))
        End Function

        Public Function OpenAndActivateDocument(modelPath As ModelPath, openOptions As OpenOptions, detachAndPrompt As Boolean) As UIDocument
            Return Activate(_app.OpenDocumentFile(modelPath, openOptions))
        End Function

        Friend Function Activate(doc As Document) As UIDocument
            _activeDoc = doc
            If doc.ActiveView IsNot Nothing Then
                RaiseEvent ViewActivated(Me, New ViewActivatedEventArgs(doc.ActiveView))
            End If
            Return New UIDocument(doc, Me)
        End Function

        ''' <summary>
        ''' Revit raises Idling by itself while it waits for input. In this stub it fires only when
        ''' a host or test calls this method.
        ''' </summary>
        Public Sub RaiseIdling()
            RaiseEvent Idling(Me, New IdlingEventArgs())
        End Sub

        ''' <summary>
        ''' Revit raises DialogBoxShowing before its own dialogs appear. Here only this call raises
        ''' it, and the caller reads the handlers' answer back from OverriddenResult of the same
        ''' argument.
        ''' </summary>
        Public Sub RaiseDialogBoxShowing(e As DialogBoxShowingEventArgs)
            RaiseEvent DialogBoxShowing(Me, e)
        End Sub

        Friend Sub RaiseVisibilityChanged(paneId As DockablePaneId)
            RaiseEvent DockableFrameVisibilityChanged(Me, New DockableFrameVisibilityChangedEventArgs(paneId))
        End Sub

        ' ---- ribbon ----
        ''' <summary>Stand-in only: the tabs created so far, so a host can list the ribbon.</summary>
        Public ReadOnly Property RibbonTabNames As IList(Of String)
            Get
                Return _tabs.AsReadOnly()
            End Get
        End Property

        Public Sub CreateRibbonTab(tabName As String)
            If _tabs.Contains(tabName) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The tab " & tabName & " already exists.")
            _tabs.Add(tabName)
        End Sub

        Public Function CreateRibbonPanel(panelName As String) As RibbonPanel
            Return CreateRibbonPanel(AddInsTab, panelName)
        End Function

        Public Function CreateRibbonPanel(tabName As String, panelName As String) As RibbonPanel
            If Not _tabs.Contains(tabName) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("There is no tab " & tabName & ".")
            If GetRibbonPanels(tabName).Any(Function(p) p.Name = panelName) Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The panel " & panelName & " already exists.")
            End If
            Dim panel As New RibbonPanel(tabName, panelName)
            _panels.Add(panel)
            Return panel
        End Function

        Public Function GetRibbonPanels() As List(Of RibbonPanel)
            Return GetRibbonPanels(AddInsTab)
        End Function

        Public Function GetRibbonPanels(tabName As String) As List(Of RibbonPanel)
            Return _panels.Where(Function(p) p.TabName = tabName).ToList()
        End Function

        ' ---- dockable panes ----
        Public Sub RegisterDockablePane(id As DockablePaneId, title As String, provider As IDockablePaneProvider)
            If _panes.ContainsKey(id.Guid) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("A pane is already registered with this id.")
            ' The provider fills this data, but it is then dropped. Revit builds the pane from its
            ' FrameworkElement and InitialState, while this stub keeps only the id and title.
            Dim data As New DockablePaneProviderData()
            provider.SetupDockablePane(data)
            _panes.Add(id.Guid, New DockablePane(Me, id, title))
        End Sub

        Public Function GetDockablePane(id As DockablePaneId) As DockablePane
            If Not _panes.ContainsKey(id.Guid) Then Throw New Autodesk.Revit.Exceptions.InvalidOperationException("No pane is registered with this id.")
            Return _panes(id.Guid)
        End Function
    End Class

    ''' <summary>The session as an add-in sees it while it starts; ribbon, panes and events are the session's.</summary>
    Public Class UIControlledApplication
        Private ReadOnly _ui As UIApplication
        Private ReadOnly _controlled As ApplicationServices.ControlledApplication

        Public Sub New(uiApplication As UIApplication)
            _ui = uiApplication
            _controlled = New ApplicationServices.ControlledApplication(uiApplication.Application)
        End Sub

        Public ReadOnly Property ControlledApplication As ApplicationServices.ControlledApplication
            Get
                Return _controlled
            End Get
        End Property

        Public ReadOnly Property MainWindowHandle As IntPtr
            Get
                Return _ui.MainWindowHandle
            End Get
        End Property

        Public Sub CreateRibbonTab(tabName As String)
            _ui.CreateRibbonTab(tabName)
        End Sub

        Public Function CreateRibbonPanel(panelName As String) As RibbonPanel
            Return _ui.CreateRibbonPanel(panelName)
        End Function

        Public Function CreateRibbonPanel(tabName As String, panelName As String) As RibbonPanel
            Return _ui.CreateRibbonPanel(tabName, panelName)
        End Function

        Public Sub RegisterDockablePane(id As DockablePaneId, title As String, provider As IDockablePaneProvider)
            _ui.RegisterDockablePane(id, title, provider)
        End Sub

        Public Custom Event ViewActivated As EventHandler(Of ViewActivatedEventArgs)
            AddHandler(value As EventHandler(Of ViewActivatedEventArgs))
                AddHandler _ui.ViewActivated, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of ViewActivatedEventArgs))
                RemoveHandler _ui.ViewActivated, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As ViewActivatedEventArgs)
            End RaiseEvent
        End Event

        Public Custom Event DialogBoxShowing As EventHandler(Of DialogBoxShowingEventArgs)
            AddHandler(value As EventHandler(Of DialogBoxShowingEventArgs))
                AddHandler _ui.DialogBoxShowing, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of DialogBoxShowingEventArgs))
                RemoveHandler _ui.DialogBoxShowing, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As DialogBoxShowingEventArgs)
            End RaiseEvent
        End Event

        Public Custom Event DockableFrameVisibilityChanged As EventHandler(Of DockableFrameVisibilityChangedEventArgs)
            AddHandler(value As EventHandler(Of DockableFrameVisibilityChangedEventArgs))
                AddHandler _ui.DockableFrameVisibilityChanged, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of DockableFrameVisibilityChangedEventArgs))
                RemoveHandler _ui.DockableFrameVisibilityChanged, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As DockableFrameVisibilityChangedEventArgs)
            End RaiseEvent
        End Event
    End Class

End Namespace
