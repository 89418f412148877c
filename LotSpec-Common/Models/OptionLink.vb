Namespace Models

    ''' <summary>
    ''' A link from lotspec.xml to an option file whose groups are read as linked groups.
    ''' </summary>
    Public Class OptionLink
        Public Sub New(filePath As String, rule As String)
            Me.FilePath = filePath
            Me.Rule = rule
        End Sub

        Public Property FilePath As String
        Public Property Rule As String
    End Class

End Namespace
