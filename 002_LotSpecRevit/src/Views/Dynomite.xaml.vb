Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Helpers

Namespace Views
Partial Public Class Dynomite
    Inherits Window
    ''' <summary>
    ''' Lets the user pick a folder, builds a tree of its subfolders and Dynamo .dyn files for the
    ''' view to bind to, and hands script execution to Revit through an external event. Choosing a
    ''' folder replaces SelFolder with a new FolderModel whose DirInfo points at that path, and
    ''' RefreshAll then walks the folder recursively. The execute command is enabled only while the
    ''' tree's selected item is a FileModel. Running it sets WaitingForRevit, gives the handler this
    ''' window and the Execute request, and raises the external event so the handler runs when Revit
    ''' next allows it. m_Handler and m_ExEvent are never assigned in this class, so they must be
    ''' set before the command runs.
    ''' </summary>
    Public m_Handler As DynomiteHandler
    Public m_ExEvent As Autodesk.Revit.UI.ExternalEvent

    ''' <summary>
    ''' Set to True just before the external event is raised; nothing in this class sets it back.
    ''' </summary>
    Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty = DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(Dynomite))
    Public Property WaitingForRevit As Boolean
        Get
            Return GetValue(WaitingForRevitProperty)
        End Get
        Set(value As Boolean)
            SetValue(WaitingForRevitProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SelFolderProperty As DependencyProperty = DependencyProperty.Register("SelFolder", GetType(FolderModel), GetType(Dynomite))
    Public Property SelFolder As FolderModel
        Get
            Return GetValue(SelFolderProperty)
        End Get
        Set(value As FolderModel)
            SetValue(SelFolderProperty, value)
        End Set
    End Property

    Private Sub SelFolder_Click(sender As Object, e As RoutedEventArgs)
        Dim f As New Forms.FolderBrowserDialog
        If f.ShowDialog = Forms.DialogResult.OK Then
            Dim di As New DirectoryInfo(f.SelectedPath)
            ' The display name is the last path segment, for example "Scripts" for
            ' C:\Work\Scripts. DirInfo is set on the next line, and it must be set before
            ' RefreshAll because the walk reads it.
            SelFolder = New FolderModel(di.Name)
            SelFolder.DirInfo = New DirectoryInfo(f.SelectedPath)
            RefreshAll()
        End If
    End Sub
    Public Sub RefreshAll()
        GetRecursiveFiles(SelFolder)
    End Sub
    ''' <summary>
    ''' The walk is depth-first, and each subfolder is fully filled before the current folder's
    ''' files are listed. For example, A holding subfolder B (with x.dyn) plus y.dyn and z.txt gives
    ''' A.Folders=[B], B.Files=[x.dyn] and A.Files=[y.dyn]. Folders with no .dyn files still appear
    ''' as nodes.
    ''' </summary>
    Private Sub GetRecursiveFiles(ByRef fld As FolderModel)
        For Each di In fld.DirInfo.GetDirectories()
            Dim f As New FolderModel(di.Name)
            f.DirInfo = di
            fld.Folders.Add(f)
            GetRecursiveFiles(f)
        Next

        For Each fi In fld.DirInfo.GetFiles("*.dyn")
            Dim fm As New FileModel
            fm.FileInfo = fi
            fm.Name = fi.Name
            fld.Files.Add(fm)
        Next

    End Sub

    Public ReadOnly Property ExecuteScriptCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ExecuteScriptCommand_Execute, AddressOf ExecuteScriptCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' The command reads the tree's selection directly, so a folder node or an empty selection
    ''' keeps it disabled.
    ''' </summary>
    Private Function ExecuteScriptCommand_CanExecute(ByVal obj As Object) As Boolean
        Dim fm = tvScripts.SelectedItem
        If TypeOf (fm) Is FileModel Then Return True
        Return False
    End Function
    Private Sub ExecuteScriptCommand_Execute(ByVal obj As Object)
        WaitingForRevit = True
        m_Handler.vDynomite = Me
        m_Handler.request = DynomiteRequest.Execute
        m_ExEvent.Raise()
    End Sub
    Sub New()
        InitializeComponent()
        ' An empty FolderModel gives the bindings an object to use before any folder is picked.
        SelFolder = New FolderModel
        DataContext = Me
    End Sub
End Class
End Namespace
