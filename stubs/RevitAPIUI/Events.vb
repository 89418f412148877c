' Stand-in for the Revit API (RevitAPIUI.dll): the arguments of the UI events.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Events

Namespace Autodesk.Revit.UI.Events

    Public Class IdlingEventArgs
        Inherits RevitAPIEventArgs
    End Class

    Public Class ViewActivatedEventArgs
        Inherits RevitAPIEventArgs

        Public Sub New(currentActiveView As View)
            Me.CurrentActiveView = currentActiveView
        End Sub

        Public ReadOnly Property CurrentActiveView As View
    End Class

    Public Class DockableFrameVisibilityChangedEventArgs
        Inherits RevitAPIEventArgs

        Public Sub New(paneId As DockablePaneId)
            Me.PaneId = paneId
        End Sub

        Public ReadOnly Property PaneId As DockablePaneId
    End Class

    ''' <summary>A dialog about to show; a handler answers it with OverrideResult, which the raiser reads back.</summary>
    Public Class DialogBoxShowingEventArgs
        Inherits RevitAPIEventArgs

        ''' <summary>Stand-in only: the answer a handler gave, or Nothing when the dialog is left to the user.</summary>
        Public ReadOnly Property OverriddenResult As Integer?

        Public Function OverrideResult(resultCode As Integer) As Boolean
            _OverriddenResult = resultCode
            Return True
        End Function
    End Class

    Public Class TaskDialogShowingEventArgs
        Inherits DialogBoxShowingEventArgs

        Public Sub New(dialogId As String)
            Me.DialogId = dialogId
        End Sub

        Public ReadOnly Property DialogId As String
    End Class

End Namespace
