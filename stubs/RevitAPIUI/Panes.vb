' Stand-in for the Revit API (RevitAPIUI.dll): dockable panes, task dialogs and the view preview control.
Imports System.Collections.Generic
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.UI

    Public Interface IDockablePaneProvider
        Sub SetupDockablePane(data As DockablePaneProviderData)
    End Interface

    Public Class DockablePaneId
        Public Sub New(guid As Guid)
            Me.Guid = guid
        End Sub

        Public ReadOnly Property Guid As Guid
    End Class

    Public Enum DockPosition
        Left
        Right
        Tabbed
    End Enum

    Public Class DockablePaneState
        Public Property DockPosition As DockPosition
    End Class

    Public Class DockablePaneProviderData
        Public Property FrameworkElement As System.Windows.FrameworkElement
        Public Property InitialState As DockablePaneState
    End Class

    ''' <summary>A registered pane; showing or hiding it raises DockableFrameVisibilityChanged when its visibility changes.</summary>
    Public Class DockablePane
        Private ReadOnly _app As UIApplication
        Private _shown As Boolean = True

        Friend Sub New(app As UIApplication, id As DockablePaneId, title As String)
            _app = app
            Me.Id = id
            Me.Title = title
        End Sub

        Public ReadOnly Property Id As DockablePaneId
        Friend ReadOnly Property Title As String

        Public Function IsShown() As Boolean
            Return _shown
        End Function

        Public Sub Show()
            SetShown(True)
        End Sub

        Public Sub Hide()
            SetShown(False)
        End Sub

        Private Sub SetShown(value As Boolean)
            If _shown = value Then Return
            _shown = value
            _app.RaiseVisibilityChanged(Id)
        End Sub
    End Class

    Public Enum TaskDialogIcon
        TaskDialogIconWarning
        TaskDialogIconInformation
    End Enum

    Public Enum TaskDialogCommonButtons
        Ok = 1
    End Enum

    Public Enum TaskDialogResult
        Ok = 1
        Close = 8
        CommandLink2 = 1002
    End Enum

    ''' <summary>With no user to answer, Show records the dialog in Shown and returns the answer of its first button.</summary>
    Public Class TaskDialog
        Public Shared ReadOnly Property Shown As New List(Of TaskDialog)

        Public Sub New(title As String)
            Me.Title = title
        End Sub

        Public Property Title As String
        Public Property MainInstruction As String
        Public Property MainContent As String
        Public Property MainIcon As TaskDialogIcon
        Public Property CommonButtons As TaskDialogCommonButtons

        Public Shared Function Show(title As String, mainInstruction As String) As TaskDialogResult
            Return New TaskDialog(title) With {.MainInstruction = mainInstruction}.Show()
        End Function

        ''' <summary>
        ''' Revit shows a modal dialog and returns the button the user pressed. Here the result is
        ''' fixed by CommonButtons: Ok when the Ok flag is set, otherwise Close, which also covers a
        ''' dialog with no buttons.
        ''' </summary>
        Public Function Show() As TaskDialogResult
            Shown.Add(Me)
            Return If(CommonButtons.HasFlag(TaskDialogCommonButtons.Ok), TaskDialogResult.Ok, TaskDialogResult.Close)
        End Function
    End Class

    ''' <summary>Revit draws the view inside it; the stand-in keeps only what it shows.</summary>
    Public Class PreviewControl
        Inherits System.Windows.Controls.Control
        Implements IDisposable

        Public Sub New(document As Document, viewId As ElementId)
            Me.Document = document
            Me.ViewId = viewId
        End Sub

        Public ReadOnly Property Document As Document
        Public ReadOnly Property ViewId As ElementId

        ''' <summary>
        ''' This is empty in this stub, whereas Revit releases the preview the control holds.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
