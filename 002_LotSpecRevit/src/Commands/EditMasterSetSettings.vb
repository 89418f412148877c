' Shows the master set settings window and, when it is confirmed, saves its view settings and view
' mapping inside one transaction group. The window is filled in order: view settings, then the
' view mapping for the current template, then sorted lists of view templates and scope boxes. Each
' list gets a blank entry at index 0 and a preselection read from project settings. During the
' save, the RollBackFailures flag and a fresh SolveLog are set up. Any Revit failure messages
' collected there are deduplicated and shown afterwards, and the edit options panel is refreshed.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views

Imports System.Collections.ObjectModel
Imports System.Runtime.ConstrainedExecution
Imports System.Windows.Interop

Namespace Commands
' INPUTS:  None
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class EditMasterSetSettings
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result _
        Implements IExternalCommand.Execute

        Dim app As UIApplication = commandData.Application
        Dim rvtApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
        Dim uiDoc As Document = commandData.Application.ActiveUIDocument.Document

        Dim xmlDoc = LotSpecDefaults.GetLotSpecXML(uiDoc)

        ' When project initialization fails, the command ends without showing the window, yet
        ' reports Succeeded.
        If Not InitializeProject(uiDoc, xmlDoc) Then
            Return Result.Succeeded
        End If

        Dim mSet As New MasterSetSettings(uiDoc)

        mSet.RefreshViewSettings()
        mSet.MasterSetViewMaps = New ObservableCollection(Of MasterSetViewMap)(
            GetMasterSetViewMapping(uiDoc, mSet.MasterSetViewMapTemplate))

        ' Retrieve all the views from the doc
        Dim vc As New FilteredElementCollector(uiDoc)
        vc.OfClass(GetType(View))
        Dim views As New List(Of ViewModel)
        ' Only views flagged as templates are kept, and the list is then sorted by ViewTitle.
        For Each vv As View In vc
            If (vv.IsTemplate) Then
                views.Add(New ViewModel(vv))
            End If
        Next
        mSet.ViewTemplates = New ObservableCollection(Of ViewModel)(views.OrderBy(Function(vt) vt.ViewTitle).ToList)

        ' A saved template Id is matched by IntegerValue. If it matches no current template, for
        ' example because the template no longer exists, the selection falls through to the blank
        ' entry.
        Dim eViewTemplate As ElementId = GetElemIdProjectSetting(uiDoc, OptionSetViewTemplateSchema)
        If eViewTemplate IsNot Nothing Then
            Dim htemplates = From vm As ViewModel In mSet.ViewTemplates
                             Where vm.View.Id.IntegerValue = eViewTemplate.IntegerValue
            If htemplates.Count > 0 Then
                mSet.SelViewTemplate = htemplates(0)
            End If
        End If
        ' The blank entry is inserted after matching, so it is never matched itself and sits first
        ' as the fallback selection.
        mSet.ViewTemplates.Insert(0, New ViewModel())
        If mSet.SelViewTemplate Is Nothing Then
            mSet.SelViewTemplate = mSet.ViewTemplates(0)
        End If

        Dim vcs As New FilteredElementCollector(uiDoc)
        vcs.OfCategory(BuiltInCategory.OST_VolumeOfInterest)
        Dim vols As New List(Of ElementModel)
        For Each ee In vcs
            vols.Add(New ElementModel(ee))
        Next
        mSet.ScopeBoxTemplates = New ObservableCollection(Of ElementModel)(vols.OrderBy(Function(sb) sb.ElementName).ToList)

        ' Scope boxes follow the same pattern as templates: sort by ElementName, match the saved
        ' Id, then insert a blank first entry.
        Dim eScopeBoxTemplate As ElementId = GetElemIdProjectSetting(uiDoc, OptionSetScopeBoxSchema)
        If eScopeBoxTemplate IsNot Nothing Then
            Dim htemplates = From em As ElementModel In mSet.ScopeBoxTemplates
                             Where em.Element.Id.IntegerValue = eScopeBoxTemplate.IntegerValue
            If htemplates.Count > 0 Then
                mSet.SelScopeBoxTemplate = htemplates(0)
            End If
        End If
        mSet.ScopeBoxTemplates.Insert(0, New ElementModel())
        If mSet.SelScopeBoxTemplate Is Nothing Then
            mSet.SelScopeBoxTemplate = mSet.ScopeBoxTemplates(0)
        End If

        Dim ui As New WindowInteropHelper(mSet)
        ui.Owner = app.MainWindowHandle
        If mSet.ShowDialog Then

            ExtApp.thisApp.RollBackFailures = True
            ExtApp.thisApp.sl = New LotSpec.Revit.Models.SolveLog(SolveRequest.None)

            ' Assimilate merges the inner transactions into a single undo entry. If an exception
            ' escapes first, disposing the group rolls them back.
            Using tgroup As New TransactionGroup(uiDoc, "Edit Master Set Settings")
                tgroup.Start()

                mSet.SaveViewSettings(False)

                SaveMasterSetViewMapping(uiDoc, mSet.MasterSetViewMaps.ToList)

                tgroup.Assimilate()
            End Using

            ' The flag is lowered here and the log is cleared after reporting, so both apply only
            ' to this save.
            ExtApp.thisApp.RollBackFailures = False

            If ExtApp.thisApp.sl.RevitFailureMessages.Count > 0 Then
                ProjectTools.RemoveDuplicateFailureMessages()

                Dim fwindow As New FailureMessageLog(ExtApp.thisApp.sl.RevitFailureMessages)
                fwindow.ShowDialog()
            End If
            ExtApp.thisApp.sl = Nothing

            ExtApp.thisApp.EditOptionsPanel.RefreshAll()

        End If
        Return Result.Succeeded

    End Function

End Class
End Namespace 'LotSpec.Revit.Commands
