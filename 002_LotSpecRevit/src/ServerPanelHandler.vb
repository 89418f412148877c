''' <summary>
''' Runs inside Revit when its external event is raised, acting on whichever request value the
''' caller set beforehand, so request must be assigned before raising. A start request needs a saved
''' active document, then marks the server panel on and subscribes ServerTools.OnIdle to Idling; a
''' stop request unsubscribes it.
''' </summary>
Public Class ServerPanelHandler
    Implements Autodesk.Revit.UI.IExternalEventHandler
    Public request As ServerPanelRequest

    Public Sub New()

    End Sub

    Public Sub Execute(ByVal app As Autodesk.Revit.UI.UIApplication) Implements Autodesk.Revit.UI.IExternalEventHandler.Execute

        ' Any request other than StartServer or StopServer leaves everything unchanged.
        If request = ServerPanelRequest.StartServer Then

            ' An unsaved project has an empty PathName.
            If app.ActiveUIDocument Is Nothing OrElse String.IsNullOrEmpty(app.ActiveUIDocument.Document.PathName) Then
                System.Windows.MessageBox.Show("Active project must be a saved file in order to start server.", "LotSpec", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                ' Leaves IsOn untouched and adds no Idling handler.
                Exit Sub
            End If

            ExtApp.thisApp.ServerPanel.IsOn = True '<----- server start
            ' OnIdle then runs on each Idling event until StopServer removes the same handler.
            AddHandler app.Idling, AddressOf ServerTools.OnIdle

        ElseIf request = ServerPanelRequest.StopServer Then

            RemoveHandler app.Idling, AddressOf ServerTools.OnIdle

        End If

    End Sub '-execute

    Public Function GetName() As String Implements Autodesk.Revit.UI.IExternalEventHandler.GetName
        Return Nothing
    End Function

End Class '-ServerPanel
