' Shows, for each option set, the solved Revit files found on disk, so the user can choose which
' ones to insert as links. The constructor reads the option sets from the project's LotSpec XML
' and keeps only those with a folder under the solved option sets directory. It then lists each
' .rvt named by a SolvedProject XML in that folder, and disables any file already linked in the
' document. The filled SolvedOptionSets collection is the window's own data context. The check,
' expand and insert handlers all act on that shared collection.
Imports Autodesk.Revit
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Xml.Linq
Namespace Views
Public Class InsertSolvedRevitLinks

#Region "Dependency Properties"
    ''' <summary>
    ''' Registered with no metadata, so it has no default value and no change callback; the
    ''' constructor always assigns it before bindings are set up.
    ''' </summary>
    Public Shared ReadOnly SolvedOptionSetsProperty As DependencyProperty = DependencyProperty.Register("SolvedOptionSets", GetType(ObservableCollection(Of SolvedOptionSet)), GetType(InsertSolvedRevitLinks), Nothing)

    Public Property SolvedOptionSets As ObservableCollection(Of SolvedOptionSet)
        Get
            Return GetValue(SolvedOptionSetsProperty)
        End Get
        Set(value As ObservableCollection(Of SolvedOptionSet))
            SetValue(SolvedOptionSetsProperty, value)
        End Set
    End Property
#End Region

    Sub New(_doc As Document)

        ' This call is required by the designer.
        InitializeComponent()

        doc = _doc
        Dim fec As New FilteredElementCollector(doc)
        ' The link types are collected once, up front, so that every candidate file is compared
        ' against the same list.
        Dim links As List(Of Element) = fec.OfClass(GetType(RevitLinkType)).ToList
        lspecfile = LotSpecDefaults.GetLotSpecXML(doc)

        diProject = LotSpecDefaults.GetProjectDir(doc)
        ' Solved files are expected at <project dir>\<OptionSetsCategory>\<option set code>.
        diSolvedSets = New IO.DirectoryInfo(diProject.FullName & "\" & Common.LotSpecDefaults.OptionSetsCategory)

        Dim optsets As ObservableCollection(Of OptSet) = Common.LotSpecXml.GetOptSets(lspecfile)
        Dim remove As New List(Of OptSet)
        For Each optSet In optsets
            Dim diOS = New IO.DirectoryInfo(diSolvedSets.FullName & "\" & optSet.Code)
            If diOS.Exists = False Then remove.Add(optSet)
        Next
        ' Removal happens in a second pass because removing items from a collection while a For
        ' Each loop is enumerating it throws.
        For Each optSet In remove
            optsets.Remove(optSet)
        Next

        SolvedOptionSets = New ObservableCollection(Of SolvedOptionSet)
        For Each optSet In optsets
            Dim sos As New SolvedOptionSet
            sos.OptionSet = optSet
            Dim diOS = New IO.DirectoryInfo(diSolvedSets.FullName & "\" & optSet.Code)
            Dim srfs As New List(Of SolvedRevitFile)
            For Each file In diOS.GetFiles("*.xml")
                Try
                    Dim loadedDoc As XDocument = XDocument.Load(file.FullName)
                    Dim firstNode As XElement = loadedDoc.Root
                    ' Only XML files whose root is SolvedProject count; any other XML in the
                    ' folder is ignored.
                    If firstNode.Name = "SolvedProject" Then
                        ' RevitFileName holds the file name without its extension, so a value of
                        ' A1 points to A1.rvt in the same option set folder. If the .rvt does not
                        ' exist, the entry is skipped silently.
                        Dim fi As New FileInfo(diOS.FullName & "\" & loadedDoc.Root.Attribute("RevitFileName").Value & ".rvt")
                        If fi.Exists = True Then
                            Dim srf As New Models.SolvedRevitFile(fi)
                            Dim link As RevitLinkType = Nothing
                            For Each l In links
                                ' Only external file references have an absolute path to compare
                                ' against.
                                If l.IsExternalFileReference = False Then Continue For
                                ' A file whose full path equals an existing link's absolute path,
                                ' ignoring case, is still listed, but disabled. The first match is enough.
                                If String.Equals(ModelPathUtils.ConvertModelPathToUserVisiblePath(l.GetExternalFileReference.GetAbsolutePath), fi.FullName, System.StringComparison.OrdinalIgnoreCase) Then
                                    srf.IsEnabled = False
                                    Exit For
                                End If
                            Next
                            srfs.Add(srf)
                        End If
                    End If
                Catch ex As Exception
                    ' A bad file, such as malformed XML or a missing RevitFileName attribute
                    ' (whose Value access then throws), shows a message and moves on to the next
                    ' file.
                    MsgBox(ex.Message)
                End Try
            Next
            ' Files are sorted by name only within each option set; option sets keep the order
            ' they had in the XML.
            sos.SolvedRevitFiles = New ObservableCollection(Of SolvedRevitFile)(srfs.OrderBy(Function(srf) srf.FileInfo.Name))
            SolvedOptionSets.Add(sos)
        Next

        ' This is set last, so bindings first see the fully built collection.
        DataContext = Me
    End Sub

    Private Sub SolvedOptionSet_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = sender
        Dim sos As SolvedOptionSet = cb.DataContext
        ' The set's own IsChecked state is pushed down to all of its files.
        sos.CheckAll(sos.IsChecked)
    End Sub

    Private Sub CheckAll_Click(sender As Object, e As RoutedEventArgs)
        For Each sos In SolvedOptionSets
            sos.CheckAll(True)
        Next
    End Sub
    Private Sub UncheckAll_Click(sender As Object, e As RoutedEventArgs)
        For Each sos In SolvedOptionSets
            sos.CheckAll(False)
        Next
    End Sub
    Private Sub ExpandAll_Click(sender As Object, e As RoutedEventArgs)
        For Each sos In SolvedOptionSets
            sos.ExpandAll(True)
        Next
    End Sub
    Private Sub CollapseAll_Click(sender As Object, e As RoutedEventArgs)
        For Each sos In SolvedOptionSets
            sos.ExpandAll(False)
        Next
    End Sub

    ''' <summary>
    ''' A new RelayCommand is built on every read of this property.
    ''' </summary>
    ReadOnly Property InsertLinkCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf InsertLinkCommand_Execute,
                                    AddressOf InsertLinkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Returns True as soon as any file in any set is checked. It returns False when there are no
    ''' sets or no files.
    ''' </summary>
    Private Function InsertLinkCommand_CanExecute(ByVal obj As Object) As Boolean
        For Each sos In SolvedOptionSets
            For Each srf In sos.SolvedRevitFiles
                If srf.IsChecked = True Then Return True
            Next
        Next
        Return False
    End Function
    Private Sub InsertLinkCommand_Execute(ByVal cond As GlobalParameterOptCond)
        ' DialogResult is set to True so that ShowDialog reports the user's confirmation; nothing
        ' is inserted here.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private lspecfile As String = ""
    Private diProject As DirectoryInfo
    Private diSolvedSets As DirectoryInfo
    Private doc As Document

End Class
End Namespace
