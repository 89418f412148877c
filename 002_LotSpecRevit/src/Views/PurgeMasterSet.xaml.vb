' Code-behind for a WPF window that lets the user pick views in a Revit document and files on disk
' to purge. The constructor fills two collections through MasterSetTools: solved option sets
' holding view groups, and folders holding files. The window then binds to itself. Click handlers
' walk these trees to check, uncheck, expand or collapse them, delegating the per-item work to the
' model objects. PurgeCommand becomes available once anything is selected. It deletes the checked
' views in one transaction, then the selected files, then empty folders, and finally reloads both
' collections.
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Views

	Partial Public Class PurgeMasterSet

		''' <summary>
		''' Revit document passed to the constructor. It is needed for the delete transaction and
		''' for every reload through MasterSetTools.
		''' </summary>
		Private doc As Autodesk.Revit.DB.Document

		''' <summary>
		''' These are dependency properties, so assigning a whole new collection (as the purge and
		''' the file filter do) notifies the bindings without any manual change events.
		''' </summary>
		Public Shared ReadOnly SolvedSetViewsProperty As DependencyProperty = DependencyProperty.Register("SolvedSetViews", GetType(ObservableCollection(Of SolvedOptionSet)), GetType(PurgeMasterSet))
		Public Shared ReadOnly SolvedSetFoldersProperty As DependencyProperty = DependencyProperty.Register("SolvedSetFolders", GetType(ObservableCollection(Of FolderModel)), GetType(PurgeMasterSet))
		''' <summary>
		''' IncludeDWG and IncludeRVT are passed to GetSolvedSetFolders to choose which file types
		''' are listed. FileFilter_Click reloads the folders when either one changes.
		''' </summary>
		Public Shared ReadOnly IncludeDWGProperty As DependencyProperty = DependencyProperty.Register("IncludeDWG", GetType(Boolean), GetType(PurgeMasterSet))
		Public Shared ReadOnly IncludeRVTProperty As DependencyProperty = DependencyProperty.Register("IncludeRVT", GetType(Boolean), GetType(PurgeMasterSet))

		Public Property SolvedSetViews As ObservableCollection(Of SolvedOptionSet)
			Get
				Return GetValue(SolvedSetViewsProperty)
			End Get
			Set(ByVal value As ObservableCollection(Of SolvedOptionSet))
				SetValue(SolvedSetViewsProperty, value)
			End Set
		End Property

		Public Property SolvedSetFolders As ObservableCollection(Of FolderModel)
			Get
				Return GetValue(SolvedSetFoldersProperty)
			End Get
			Set(ByVal value As ObservableCollection(Of FolderModel))
				SetValue(SolvedSetFoldersProperty, value)
			End Set
		End Property

		Public Property IncludeDWG As Boolean
			Get
				Return GetValue(IncludeDWGProperty)
			End Get
			Set(ByVal value As Boolean)
				SetValue(IncludeDWGProperty, value)
			End Set
		End Property

		Public Property IncludeRVT As Boolean
			Get
				Return GetValue(IncludeRVTProperty)
			End Get
			Set(ByVal value As Boolean)
				SetValue(IncludeRVTProperty, value)
			End Set
		End Property

		''' <summary>
		''' Acts on both trees at once; the view-only and file-only handlers below touch just one
		''' tree.
		''' </summary>
		Private Sub CheckAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			CheckAllViews(True)
			CheckAllFiles(True)
		End Sub

		Private Sub CheckNone_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			CheckAllViews(False)
			CheckAllFiles(False)
		End Sub

		Private Sub CheckAllViews_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			CheckAllViews(True)
		End Sub

		Private Sub UnCheckAllViews_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			CheckAllViews(False)
		End Sub

		Private Sub CheckAllFiles_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			CheckAllFiles(True)
		End Sub

		Private Sub UnCheckAllFiles_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			CheckAllFiles(False)
		End Sub

		Private Sub CheckAllViews(ByVal chk As Boolean)
			For Each solvedSet In SolvedSetViews
				solvedSet.CheckAll(chk)
			Next
		End Sub

		''' <summary>
		''' The folder's own flag is set here, and its files are set through SelAllFiles, so the
		''' folder checkbox and its file checkboxes stay in step.
		''' </summary>
		Private Sub CheckAllFiles(ByVal chk As Boolean)
			For Each folder In SolvedSetFolders
				folder.IsSelected = chk
				folder.SelAllFiles(chk)
			Next
		End Sub

		Private Sub ExpandAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			ExpandAllViews(True)
			ExpandAllFiles(True)
		End Sub

		Private Sub CollapseAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			ExpandAllViews(False)
			ExpandAllFiles(False)
		End Sub

		Private Sub ExpandAllViews_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			ExpandAllViews(True)
		End Sub

		Private Sub CollapseAllViews_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			ExpandAllViews(False)
		End Sub

		Private Sub ExpandAllFiles_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			ExpandAllFiles(True)
		End Sub

		Private Sub CollapseAllFiles_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			ExpandAllFiles(False)
		End Sub

		Private Sub ExpandAllViews(ByVal exp As Boolean)
			For Each solvedSet In SolvedSetViews
				solvedSet.ExpandAll(exp)
			Next
		End Sub

		''' <summary>
		''' Mirrors CheckAllFiles: the folder's expanded state is set directly, and its files are
		''' handled by ExpandAllFiles.
		''' </summary>
		Private Sub ExpandAllFiles(ByVal exp As Boolean)
			For Each folder In SolvedSetFolders
				folder.IsExpanded = exp
				folder.ExpandAllFiles(exp)
			Next
		End Sub

		''' <summary>
		''' The set's current IsChecked is pushed down to its children through CheckAll, so one
		''' click on a set's checkbox cascades to everything under it.
		''' </summary>
		Private Sub CheckSolvedSet_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			Dim chk As CheckBox = sender
			Dim solvedSet As SolvedOptionSet = chk.DataContext
			solvedSet.CheckAll(solvedSet.IsChecked)
		End Sub

		Private Sub ViewGroup_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			Dim chk As CheckBox = sender
			Dim grp As ViewGroup = chk.DataContext
			' IsChecked on a group is read through .Value, so it is a nullable Boolean here,
			' unlike the plain flag on the option set.
			grp.CheckAllViews(grp.IsChecked.Value, False)
		End Sub

		Private Sub FolderModel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			Dim chk As CheckBox = sender
			Dim folder As FolderModel = chk.DataContext
			folder.SelAllFiles(folder.IsSelected)
		End Sub

		Private Sub Close_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			Me.Close()
		End Sub

		#Region "Purge Command"

		''' <summary>
		''' Each read of this property builds a new RelayCommand around the two methods below.
		''' </summary>
		Public ReadOnly Property PurgeCommand As ICommand
			Get
				Return New Helpers.RelayCommand(AddressOf PurgeCommand_Execute, AddressOf PurgeCommand_CanExecute)
			End Get
		End Property

		''' <summary>
		''' Returns True at the first checked view or selected file it finds, scanning views before
		''' files. For example, one selected file and no checked views gives True. Empty collections
		''' give False, which disables the command.
		''' </summary>
		Private Function PurgeCommand_CanExecute(ByVal obj As Object) As Boolean
			For Each viewSet As SolvedOptionSet In SolvedSetViews
				For Each grp As ViewGroup In viewSet.ViewGroups
					For Each viewItem As ViewModel In grp.Views
						If viewItem.IsChecked Then
							Return True
						End If
					Next
				Next
			Next
			For Each folder As FolderModel In SolvedSetFolders
				For Each file As FileModel In folder.Files
					If file.IsSelected Then
						Return True
					End If
				Next
			Next
			Return False
		End Function

		Private Sub PurgeCommand_Execute()
			' Answering No leaves everything untouched; only Yes goes on to delete.
			If MessageBox.Show("Purge selected Views and Files?" & vbCrLf & vbCrLf & "Warning: Purged files cannot be recovered and may require re-solving Option Sets.", "Purge Unused", MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
				Return
			End If
			Try
				Dim purgeViews As New List(Of Autodesk.Revit.DB.ElementId)
				Dim purgeFiles As New List(Of System.IO.FileInfo)

				For Each solvedSet As SolvedOptionSet In SolvedSetViews
					For Each grp As ViewGroup In solvedSet.ViewGroups
						For Each view As ViewModel In grp.Views
							If view.IsChecked Then
								purgeViews.Add(view.View.Id)
							End If
						Next
					Next
				Next
				' The transaction is skipped when no views are checked. If Delete throws, control
				' jumps to the outer Catch, so no files are deleted in that run.
				If purgeViews.Count > 0 Then
					Using t As New Autodesk.Revit.DB.Transaction(doc, "Purge Unused Master Set Views")
						t.Start()
						doc.Delete(purgeViews)
						t.Commit()
					End Using
				End If

				For Each folder As FolderModel In SolvedSetFolders
					For Each file As FileModel In folder.Files
						If file.IsSelected Then
							' Each file has its own Try, so a file that fails shows a warning and
							' the loop moves on to the next selected file.
							Try
								file.FileInfo.Delete()
								' Both branches delete the sibling .xml with the same base name,
								' e.g. C:\a\Lot1.dwg leads to C:\a\Lot1.xml. Other extensions get
								' no sidecar removal.
								If file.FileInfo.Extension.ToLower = ".dwg" Then
									System.IO.File.Delete(System.IO.Path.ChangeExtension(file.FileInfo.FullName, ".xml"))
								ElseIf file.FileInfo.Extension.ToLower = ".rvt" Then
									System.IO.File.Delete(System.IO.Path.ChangeExtension(file.FileInfo.FullName, ".xml"))
								End If
							Catch ex As Exception
								MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
							End Try
						End If
					Next
				Next
				' Runs after the file deletions so that folders emptied by this purge are among
				' those removed.
				MasterSetTools.DeleteEmptySolvedSetFolders(doc)
			Catch ex As Exception
				MessageBox.Show(ex.Message, "Purge Unused", MessageBoxButton.OK, MessageBoxImage.Error)
			End Try
			' This reload sits outside the Try, so it runs even after an error and the lists show
			' what actually remains.
			Me.SolvedSetViews = New ObservableCollection(Of SolvedOptionSet)(MasterSetTools.GetSolvedSetViews(doc, True))
			Me.SolvedSetFolders = New ObservableCollection(Of FolderModel)(MasterSetTools.GetSolvedSetFolders(doc, True, IncludeDWG, IncludeRVT))
		End Sub

		#End Region

		Private Sub FileFilter_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
			' Only the folder tree is rebuilt here; the view tree is left as it is.
			Me.SolvedSetFolders = New ObservableCollection(Of FolderModel)(MasterSetTools.GetSolvedSetFolders(doc, True, IncludeDWG, IncludeRVT))
		End Sub

		''' <summary>
		''' Order matters here. doc and the two filter flags must be set before the loads that read
		''' them, and DataContext is set last so the bindings resolve against the filled properties.
		''' </summary>
		Public Sub New(ByVal _doc As Autodesk.Revit.DB.Document)
			InitializeComponent()
			doc = _doc
			IncludeDWG = True
			IncludeRVT = False
			SolvedSetViews = New ObservableCollection(Of SolvedOptionSet)(MasterSetTools.GetSolvedSetViews(doc, True))
			SolvedSetFolders = New ObservableCollection(Of FolderModel)(MasterSetTools.GetSolvedSetFolders(doc, True, IncludeDWG, IncludeRVT))
			Me.DataContext = Me
		End Sub

	End Class

End Namespace
