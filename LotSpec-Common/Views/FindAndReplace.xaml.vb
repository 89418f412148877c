Namespace Views

    ''' <summary>
    ''' Asks for a find text and its replacement; the caller does the replacing when ShowDialog
    ''' returns True.
    ''' </summary>
    Public Class FindAndReplace

        Public Property FindWhat As String
            Get
                Return tbFindWhat.Text
            End Get
            Set(value As String)
                tbFindWhat.Text = value
            End Set
        End Property

        Public Property ReplaceWith As String
            Get
                Return tbReplaceWith.Text
            End Get
            Set(value As String)
                tbReplaceWith.Text = value
            End Set
        End Property

        Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
            DialogResult = True
        End Sub
    End Class

End Namespace
