' Shows a window that closes itself three seconds after loading, with a DialogResult of True just
' as if its button were pressed, unless it was already closed by then.
Imports LotSpec.Revit
Imports System.Windows

Namespace Global.LotSpec.Revit.Views
    Public Class AutoCloseWindow
        Private Async Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            Await System.Threading.Tasks.Task.Delay(3000)
            If Me.IsVisible Then Button_Click(Nothing, Nothing)
        End Sub

        Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
            DialogResult = True
            Me.Close()
        End Sub
    End Class
End Namespace
