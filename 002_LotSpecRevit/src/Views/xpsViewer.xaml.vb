' WPF window that displays the fixed document sequence handed to its constructor. The sequence is
' stored in a dependency property, and the window binds to itself so its XAML can show that
' property.
Imports System.Windows

Namespace Views

Public Class xpsViewer

#Region "Dependency Properties"
    Public Shared ReadOnly fdsProperty As DependencyProperty = DependencyProperty.Register(
    "fds",
    GetType(System.Windows.Documents.FixedDocumentSequence),
    GetType(xpsViewer))

    Public Property fds() As System.Windows.Documents.FixedDocumentSequence
        Get
            Return GetValue(fdsProperty)
        End Get
        Set(ByVal value As System.Windows.Documents.FixedDocumentSequence)
            SetValue(fdsProperty, value)
        End Set
    End Property
#End Region

    Public Sub New(ByVal _fds As System.Windows.Documents.FixedDocumentSequence)
        InitializeComponent()
        fds = _fds
        Me.DataContext = Me
    End Sub

End Class

End Namespace
