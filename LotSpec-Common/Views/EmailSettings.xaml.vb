Namespace Views

    ''' <summary>
    ''' Edits the server e-mail settings; the caller saves them when ShowDialog returns True.
    ''' </summary>
    Public Class EmailSettings

        ''' <summary>
        ''' The dialog keeps no copies of these values. Each property reads its control when it is
        ''' called.
        ''' </summary>
        Public Sub New(serverName As String, port As String, emailAddress As String, emailPassword As String, useSsl As Boolean)
            InitializeComponent()
            tbServerName.Text = serverName
            tbPort.Text = port
            tbEmailAddress.Text = emailAddress
            ' The password is set from code because PasswordBox.Password does not support binding.
            pbEmailPassword.Password = emailPassword
            cbUseSSL.IsChecked = useSsl
        End Sub

        Public ReadOnly Property ServerName As String
            Get
                Return tbServerName.Text
            End Get
        End Property

        Public ReadOnly Property Port As String
            Get
                Return tbPort.Text
            End Get
        End Property

        Public ReadOnly Property EmailAddress As String
            Get
                Return tbEmailAddress.Text
            End Get
        End Property

        Public ReadOnly Property EmailPassword As String
            Get
                Return pbEmailPassword.Password
            End Get
        End Property

        Public ReadOnly Property UseSSL As Boolean
            Get
                ' IsChecked is Boolean?, so comparing it with True turns an indeterminate checkbox
                ' into False.
                Return cbUseSSL.IsChecked = True
            End Get
        End Property

        ''' <summary>
        ''' Nothing is validated here, so Port may hold any text when the caller reads it.
        ''' </summary>
        Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
            DialogResult = True
        End Sub
    End Class

End Namespace
