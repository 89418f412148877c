' A window that previews the views of a Revit document one at a time. The constructor gathers the
' document's views, skips those tagged with the master set view schema, groups them by their
' VIEW_GROUP parameter, sorts them, and picks the initial selection. That is the view passed in,
' or else the first view of the first group. Selecting a view in the tree sets SelView, and its
' change callback swaps the single PreviewControl held in grd for one showing the new view.
' Window_Closed disposes whatever preview is left.
Imports System.Collections.ObjectModel
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Revit.Models

Namespace Views
Public Class PreviewSolvedProject
    ''' <summary>
    ''' Set in the constructor before SelView is first assigned, because OnSelViewChanged builds
    ''' each PreviewControl from it.
    ''' </summary>
    Private doc As Document
    Private DefaultSaveAs As String
    Public lspecfile As String
    Public OptSels As List(Of Common.Models.OptSel)
    Public Shared ViewGroupsProperty As DependencyProperty =
        DependencyProperty.Register("ViewGroups",
                                    GetType(ObservableCollection(Of LotSpec.Revit.Models.ViewGroup)),
                                    GetType(PreviewSolvedProject))
    Public Property ViewGroups As ObservableCollection(Of LotSpec.Revit.Models.ViewGroup)
        Get
            Return GetValue(ViewGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of LotSpec.Revit.Models.ViewGroup))
            SetValue(ViewGroupsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered with OnSelViewChanged, so each assignment of a different ViewModel rebuilds the
    ''' preview.
    ''' </summary>
    Public Shared SelViewProperty As DependencyProperty =
        DependencyProperty.Register("SelView",
                                    GetType(LotSpec.Revit.Models.ViewModel),
                                    GetType(PreviewSolvedProject),
                                    New FrameworkPropertyMetadata(AddressOf OnSelViewChanged))

    Public Property SelView As LotSpec.Revit.Models.ViewModel
        Get
            Return GetValue(SelViewProperty)
        End Get
        Set(value As LotSpec.Revit.Models.ViewModel)
            SetValue(SelViewProperty, value)
        End Set
    End Property
    Public Shared ShowViewsProperty As DependencyProperty =
        DependencyProperty.Register("ShowViews", GetType(Boolean), GetType(PreviewSolvedProject))

    Public Property ShowViews As Boolean
        Get
            Return GetValue(ShowViewsProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowViewsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Removes and disposes the current preview at grd index 0, then adds a new PreviewControl for
    ''' SelView's view. Any exception is swallowed, which leaves the preview area empty instead of
    ''' failing.
    ''' </summary>
    Private Shared Sub OnSelViewChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim mySelf As PreviewSolvedProject = CType(d, PreviewSolvedProject)
        Try
            Dim pcTmp As Autodesk.Revit.UI.PreviewControl
            Try
                ' grd is expected to hold only the PreviewControl, so the old preview is always
                ' found at index 0.
                If mySelf.grd.Children.Count > 0 Then
                    Dim pcTmpX As Autodesk.Revit.UI.PreviewControl = CType(mySelf.grd.Children(0), Autodesk.Revit.UI.PreviewControl)
                    mySelf.grd.Children.Remove(pcTmpX)
                    If pcTmpX IsNot Nothing Then pcTmpX.Dispose()

                End If

            Catch ex As Exception

            End Try
            pcTmp = New Autodesk.Revit.UI.PreviewControl(mySelf.doc, mySelf.SelView.View.Id)
            mySelf.grd.Children.Add(pcTmp)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Disposes the remaining PreviewControl and clears DataContext, so the window's bindings no
    ''' longer refer to it.
    ''' </summary>
    Private Sub Window_Closed(sender As Object, e As EventArgs)
        If grd.Children.Count > 0 Then
            Dim pcTmpX As Autodesk.Revit.UI.PreviewControl = CType(grd.Children(0), Autodesk.Revit.UI.PreviewControl)
            grd.Children.Remove(pcTmpX)
            If pcTmpX IsNot Nothing Then pcTmpX.Dispose()
        End If
        DataContext = Nothing
    End Sub
    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
    ''' <summary>
    ''' Looks for the first ViewModel marked IsSelected across all groups and stops there. SelView
    ''' changes only when it is already set and differs from that item.
    ''' </summary>
    Private Sub TreeView_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        For Each vgmTmp As LotSpec.Revit.Models.ViewGroup In Me.ViewGroups
            For Each vmTmp As LotSpec.Revit.Models.ViewModel In vgmTmp.Views
                If vmTmp.IsSelected Then
                    If Not (SelView Is Nothing) AndAlso Not vmTmp.Equals(SelView) Then
                        SelView = vmTmp
                    End If
                    Exit Sub
                End If
            Next
        Next
    End Sub
    Public Sub New(_lspecfile As String,
                   _doc As Document,
                   _view As Autodesk.Revit.DB.View,
                   _OptSels As List(Of Common.Models.OptSel))

        ' This call is required by the designer.
        InitializeComponent()
        lspecfile = _lspecfile
        doc = _doc
        OptSels = _OptSels
        ShowViews = True
        ViewGroups = New ObservableCollection(Of LotSpec.Revit.Models.ViewGroup)

        Dim ViewFec As New FilteredElementCollector(doc)
        ' Only view instances are collected; element types are excluded.
        ViewFec.OfClass(GetType(View)).WhereElementIsNotElementType()
        Dim Views As IEnumerable(Of View) = ViewFec.Select(Function(vTmp) CType(vTmp, View)).
                                                    Where(
                                                        Function(vTmp)
                                                            ' Templates, browser views and schedules cannot be
                                                            ' previewed here, so they are dropped.
                                                            Return Not vTmp.IsTemplate AndAlso
                                                                   vTmp.ViewType <> ViewType.ProjectBrowser AndAlso
                                                                   vTmp.ViewType <> ViewType.SystemBrowser AndAlso
                                                                   Not vTmp.ViewType = ViewType.Schedule
                                                        End Function)
        Dim selVm As LotSpec.Revit.Models.ViewModel = Nothing
        Dim VgmLst As New List(Of LotSpec.Revit.Models.ViewGroup)
        Dim mySchema As Schema = MySchemas.MasterSetViewSchema()
        For Each vTmp As View In Views
            ' Views that carry a valid entity of the master set view schema are left out of the
            ' preview list.
            If vTmp.GetEntity(mySchema).IsValid() Then Continue For
            Dim vm As New LotSpec.Revit.Models.ViewModel(vTmp)
            ' A view joins the existing group whose Name equals the view's VIEW_GROUP string. If
            ' no group matches, the view starts a new group built from itself.
            Dim vgmFound = VgmLst.Where(Function(vgmTmp) vgmTmp.Name = vTmp.Parameter(BuiltInParameter.VIEW_GROUP).AsString())
            If vgmFound.Count > 0 Then
                vgmFound(0).Views.Add(vm)
            Else
                Dim vgm As New LotSpec.Revit.Models.ViewGroup(vTmp)
                vgm.Views.Add(vm)
                VgmLst.Add(vgm)
            End If
            ' Ids are compared by IntegerValue, so the view passed in is matched even though its
            ' View object may be a different instance.
            If vTmp.Id.IntegerValue = _view.Id.IntegerValue Then
                selVm = vm
            End If
        Next
        For Each vgTmp As LotSpec.Revit.Models.ViewGroup In VgmLst
            ' Sheets sort by sheet number and then by name; other groups sort by name only. The
            ' string order places sheet "A10" before "A2", because '1' sorts before '2'.
            If vgTmp.ViewType = ViewType.DrawingSheet Then
                vgTmp.Views = New ObservableCollection(Of ViewModel)(
                    vgTmp.Views.OrderBy(Function(vm) TryCast(vm.View, ViewSheet).SheetNumber).
                    ThenBy(Function(vm) vm.View.Name).ToList)
            Else
                vgTmp.Views = New ObservableCollection(Of ViewModel)(
                    vgTmp.Views.OrderBy(Function(vm) vm.View.Name).ToList)
            End If
        Next
        ' Replaces the empty collection created earlier with the groups sorted by name.
        ViewGroups = New ObservableCollection(Of LotSpec.Revit.Models.ViewGroup)(
            VgmLst.OrderBy(Function(vg) vg.Name).ToList)
        ' If the passed view was filtered out or not found, the first view of the first group is
        ' used. When there are no groups, the index error is swallowed and nothing is selected.
        If selVm Is Nothing Then
            Try
                selVm = Me.ViewGroups(0).Views(0)
            Catch ex As Exception

            End Try

        End If
        If Not (selVm Is Nothing) Then
            ' Assigning SelView fires OnSelViewChanged, which builds the first preview. This is
            ' why doc must already be set at this point.
            SelView = selVm
            ' Marks the item selected so the tree shows the same view as the preview.
            SelView.IsSelected = True
        End If
        Me.DataContext = Me
        Me.Focus()
    End Sub
End Class
End Namespace
