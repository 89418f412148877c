Imports System.Collections.ObjectModel
Imports System.IO

Namespace Models

    ''' <summary>
    ''' A file node for pickers and trees.
    ''' </summary>
    Public Class FileModel
        Inherits NotifyBase

        ''' <summary>
        ''' Backing field, so the setter can go through SetField and notify bindings only when the
        ''' value actually changes.
        ''' </summary>
        Private _isSelected As Boolean

        Public Property FileInfo As FileInfo
        Public Property FilePath As String = ""
        Public Property Name As String = ""

        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                SetField(_isSelected, value)
            End Set
        End Property

    End Class

    ''' <summary>
    ''' A folder node holding files and sub-folders.
    ''' </summary>
    Public Class FolderModel
        Inherits NotifyBase

        Private _isSelected As Boolean
        Private _isExpanded As Boolean

        Public Sub New()
        End Sub

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Property Name As String = ""
        Public Property DirInfo As DirectoryInfo
        ''' <summary>
        ''' Both collections are created per instance and are observable, so nodes added or removed
        ''' later show up in bound trees without a reset.
        ''' </summary>
        Public Property Files As New ObservableCollection(Of FileModel)
        Public Property Folders As New ObservableCollection(Of FolderModel)

        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                SetField(_isSelected, value)
            End Set
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get
            Set(value As Boolean)
                SetField(_isExpanded, value)
            End Set
        End Property

        ''' <summary>
        ''' Sets this folder, every file in it and, recursively, every sub-folder to the same value,
        ''' so one call covers the whole subtree; each setter raises PropertyChanged only for nodes
        ''' whose flag changes.
        ''' </summary>
        Public Sub SelAllFiles(value As Boolean)
            IsSelected = value
            For Each f In Files
                f.IsSelected = value
            Next
            For Each fm In Folders
                fm.SelAllFiles(value)
            Next
        End Sub

        ''' <summary>
        ''' Recurses over sub-folders only: files carry no expanded state, so one call opens or
        ''' closes every folder beneath this one.
        ''' </summary>
        Public Sub ExpandAllFiles(value As Boolean)
            IsExpanded = value
            For Each fm In Folders
                fm.ExpandAllFiles(value)
            Next
        End Sub

    End Class

End Namespace
