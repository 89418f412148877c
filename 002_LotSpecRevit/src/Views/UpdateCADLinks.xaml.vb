' Repoints the external CAD links of one Revit document in one of two ways: reload each link from
' its current path, or replace a text fragment in every matching path and reload from the result.
' The Find text is picked from the document's own link paths and the replacement from a folder
' browser; both feed the dependency properties that the find/replace command checks before it can
' run. Each command reloads inside one transaction and collects a line per link and per failure.
' It then writes a text report into the folder of the document's file and offers to open it.
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Windows
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Helpers
Imports Autodesk.Revit.DB

Namespace Views


    Partial Class UpdateCADLinks

        Public lspecFile As String
        ''' <summary>
        ''' The document that every collector, transaction and report path uses; only the
        ''' constructor sets it.
        ''' </summary>
        Public doc As Document

        Public Shared ReadOnly FindLinkPathProperty As DependencyProperty =
      DependencyProperty.Register("FindLinkPath", GetType(String),
      GetType(UpdateCADLinks))

        Public Shared ReadOnly ReplaceLinkPathProperty As DependencyProperty =
            DependencyProperty.Register("ReplaceLinkPath", GetType(String),
            GetType(UpdateCADLinks))

        Public Property FindLinkPath As String
            Get
                Return CStr(GetValue(FindLinkPathProperty))
            End Get
            Set(value As String)
                SetValue(FindLinkPathProperty, value)
            End Set
        End Property

        Public Property ReplaceLinkPath As String
            Get
                Return CStr(GetValue(ReplaceLinkPathProperty))
            End Get
            Set(value As String)
                SetValue(ReplaceLinkPathProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Lists the absolute path of each external CAD link as a pick list for the Find text.
        ''' </summary>
        Private Sub SelectFindLinkPath_Click(sender As Object, e As Windows.RoutedEventArgs)
            Dim myFoundLink = New List(Of String)

            ' Nothing is changed here and Commit is never called, so disposing the transaction
            ' rolls it back. Links that are not external file references are skipped.
            Using trans As New Transaction(doc, "Find/Replace Link Paths")
                trans.Start()

                Dim collector As New FilteredElementCollector(doc)
                collector.OfClass(GetType(CADLinkType))
                For Each link As CADLinkType In collector
                    If Not link.IsExternalFileReference() Then Continue For
                    Dim ext = link.GetExternalFileReference()
                    ' The absolute path is converted to the same user-visible form that the
                    ' find/replace command later searches. A picked entry therefore matches at
                    ' least the link it came from.
                    Dim path = ModelPathUtils.ConvertModelPathToUserVisiblePath(ext.GetAbsolutePath)
                    myFoundLink.Add(path)
                Next

            End Using

            Dim win As New SelectTextFromList(myFoundLink)
            ' Cancelling the list leaves the current Find text unchanged.
            If win.ShowDialog() Then
                FindLinkPath = win.SelText
            End If

        End Sub

        Private Sub SelectReplaceLinkPath_Click(sender As Object, e As Windows.RoutedEventArgs)
            Dim win As New System.Windows.Forms.FolderBrowserDialog
            If win.ShowDialog() = Forms.DialogResult.OK Then ReplaceLinkPath = win.SelectedPath
        End Sub

        Public ReadOnly Property RefreshLinkPathsCommand As ICommand
            Get
                Return New RelayCommand(AddressOf RefreshLinkPathsCommand_Execute, AddressOf RefreshLinkPathsCommand_CanExecute)
            End Get
        End Property

        Private Function RefreshLinkPathsCommand_CanExecute(obj As Object) As Boolean
            ' Always enabled, because reloading from current paths needs no input.
            Return True
        End Function

        Private Sub RefreshLinkPathsCommand_Execute(msvm As MasterSetViewMap)
            Dim myFoundLink = New List(Of String)

            Try

                ' Counts only links that reloaded without an exception; failed links are logged
                ' but not counted.
                Dim l = 0

                Using trans As New Transaction(doc, "Refresh Link Paths")
                    trans.Start()

                    Dim collector As New FilteredElementCollector(doc)
                    collector.OfClass(GetType(CADLinkType))
                    For Each link As CADLinkType In collector.ToElements()
                        If Not link.IsExternalFileReference() Then Continue For
                        Dim ext = link.GetExternalFileReference()
                        Dim path = ModelPathUtils.ConvertModelPathToUserVisiblePath(ext.GetAbsolutePath)
                        myFoundLink.Add("Path = " & path)

                        Try
                            ' On an exception, the message and a blank separator line are logged
                            ' and the loop moves on. One bad link therefore neither stops the rest
                            ' nor prevents the commit.
                            link.LoadFrom(path)
                            l += 1
                        Catch ex As Exception
                            myFoundLink.Add("Error: " & ex.Message)
                            myFoundLink.Add("")
                        End Try
                    Next

                    ' A single commit covers every successful reload in the loop.
                    trans.Commit()

                End Using

                Dim fi = New System.IO.FileInfo(doc.PathName)
                ' The report is written into the folder holding the document's file. Its name
                ' carries a timestamp formatted with hyphens only, so the stamp is valid in a file
                ' name.
                Dim myReport = fi.DirectoryName & "\Refresh Link Path Report " & Date.Now.ToString("M-dd-yy HH-mm-ss") & ".txt"
                ' A report with the same name, created within the same second, is not overwritten.
                ' The prompt below still offers to open that existing file.
                If Not System.IO.File.Exists(myReport) Then
                    Using sw As System.IO.StreamWriter = System.IO.File.CreateText(myReport)
                        sw.WriteLine("User = " & Environment.UserName)
                        sw.WriteLine("Date = " & Date.Now.ToString("M-dd-yy HH-mm-ss"))
                        sw.WriteLine()
                        For Each a In myFoundLink
                            sw.WriteLine(a)
                        Next
                    End Using
                End If

                If MessageBox.Show("(" & l & ") CAD Link paths updated. Would you like to view the report?", "LotSpec",
                                       MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    ' Process.Start opens the report with the program Windows associates with .txt
                    ' files.
                    Process.Start(myReport)
                End If

            Catch ex As Exception
                ' Any exception outside the per-link catch ends the command with this message. If
                ' it comes from inside the Using block before Commit, the transaction is rolled
                ' back on disposal.
                MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End Sub

        Public ReadOnly Property FindeReplaceLinkPathsCommand As ICommand
            Get
                Return New RelayCommand(AddressOf FindeReplaceLinkPathsCommand_Execute, AddressOf FindeReplaceLinkPathsCommand_CanExecute)
            End Get
        End Property

        Private Function FindeReplaceLinkPathsCommand_CanExecute(obj As Object) As Boolean
            ' The command stays disabled until both the Find and Replace texts are non-empty.
            If String.IsNullOrEmpty(FindLinkPath) Then Return False
            If String.IsNullOrEmpty(ReplaceLinkPath) Then Return False
            Return True
        End Function

        Private Sub FindeReplaceLinkPathsCommand_Execute(msvm As MasterSetViewMap)
            Dim myFoundLink = New List(Of String)

            Try

                Dim l = 0

                Using trans As New Transaction(doc, "Find/Replace Link Paths")
                    trans.Start()

                    Dim collector As New FilteredElementCollector(doc)
                    collector.OfClass(GetType(CADLinkType))
                    For Each link As CADLinkType In collector.ToElements()
                        If Not link.IsExternalFileReference() Then Continue For
                        Dim ext = link.GetExternalFileReference()
                        Dim path = ModelPathUtils.ConvertModelPathToUserVisiblePath(ext.GetAbsolutePath)
                        ' Contains and Replace compare ordinally, so the match is case-sensitive,
                        ' and Replace changes every occurrence. For example, with Find X:\Old and
                        ' Replace Y:\New, X:\Old\site\plan.dwg becomes Y:\New\site\plan.dwg. Paths
                        ' without a match are neither reloaded nor logged.
                        If path.Contains(FindLinkPath) Then
                            Dim newp = path.Replace(FindLinkPath, ReplaceLinkPath)
                            myFoundLink.Add("Old = " & path & "    New = " & newp)

                            Try
                                ' The Old/New line is logged before the reload attempt, so a
                                ' failure appears in the report as that line followed by its
                                ' error.
                                link.LoadFrom(newp)
                                l += 1
                            Catch ex As Exception
                                myFoundLink.Add("Error: " & ex.Message)
                                myFoundLink.Add("")
                            End Try

                        End If
                    Next

                    trans.Commit()

                End Using

                Dim fi = New System.IO.FileInfo(doc.PathName)
                Dim myReport = fi.DirectoryName & "\Find and Replace Link Path Report " & Date.Now.ToString("M-dd-yy HH-mm-ss") & ".txt"
                If Not System.IO.File.Exists(myReport) Then
                    Using sw As System.IO.StreamWriter = System.IO.File.CreateText(myReport)
                        sw.WriteLine("User = " & Environment.UserName)
                        sw.WriteLine("Date = " & Date.Now.ToString("M-dd-yy HH-mm-ss"))
                        ' The header records the Find and Replace values that produced the path
                        ' changes listed below.
                        sw.WriteLine("Find = " & FindLinkPath)
                        sw.WriteLine("Replace = " & ReplaceLinkPath)
                        sw.WriteLine()
                        For Each a In myFoundLink
                            sw.WriteLine(a)
                        Next
                    End Using
                End If

                If MessageBox.Show("(" & l & ") CAD Link paths updated. Would you like to view the report?", "LotSpec",
                                       MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    Process.Start(myReport)
                End If

            Catch ex As Exception
                MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End Sub

        ''' <summary>
        ''' Both path texts start empty, so the find/replace command is disabled until each one is
        ''' chosen. DataContext is set to the window itself for its bindings.
        ''' </summary>
        Public Sub New(_doc As Document)

            InitializeComponent()

            doc = _doc

            FindLinkPath = ""
            ReplaceLinkPath = ""

            ' allow window to update
            DataContext = Me

        End Sub

    End Class

End Namespace
