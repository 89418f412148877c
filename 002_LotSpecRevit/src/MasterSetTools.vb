' Finds solved option-set outputs on disk and in the model, and links solved Revit files into the
' model. GetSolvedSetFolders looks in one folder per option-set code under the project's
' option-sets folder. It reads each XML descriptor there to find the DWG or RVT file beside it.
' GetSolvedSetViews groups views tagged with the master-set schema by option-set code, then by
' sheet view group. InsertSolvedRevitLinks links the checked solved RVT files that are not yet
' linked, tags each new link with its option-set code and hides it in views.
' DeleteEmptySolvedSetFolders removes option-set folders left empty.
Imports System.IO
Imports System.Collections.ObjectModel
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Public Module MasterSetTools

    Public Function GetSolvedSetFolders(
                                         doc As Document,
                                         Optional UnusedOnly As Boolean = False,
                                         Optional IncludeDWG As Boolean = True,
                                         Optional IncludeRVT As Boolean = True) As List(Of FolderModel)
        ' The option-set folders sit under the project folder joined with OptionSetsCategory; each
        ' child folder is named by an option-set code.
        Dim vLotSpecXML As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ProjectDir As DirectoryInfo = LotSpecDefaults.GetProjectDir(doc)
        Dim OptionSetsDir As New DirectoryInfo(ProjectDir.FullName & "\" & LotSpec.Common.LotSpecDefaults.OptionSetsCategory)

        Dim vSchema As Schema = MySchemas.MasterSetDataSchema()

        ' The CAD and Revit link types are collected once, before any folder is scanned, so that
        ' the UnusedOnly check can compare each solved file against the links already in the
        ' model.
        Dim oCadLinks As New List(Of CADLinkType)
        Dim Col1 As New FilteredElementCollector(doc)
        Col1.OfClass(GetType(CADLinkType))
        For Each ele As CADLinkType In Col1
            oCadLinks.Add(DirectCast(doc.GetElement(ele.Id), CADLinkType))
        Next

        Dim oRvtLinks As New List(Of RevitLinkType)
        Dim Col2 As New FilteredElementCollector(doc)
        Col2.OfClass(GetType(RevitLinkType))
        For Each ele As RevitLinkType In Col2
            oRvtLinks.Add(DirectCast(doc.GetElement(ele.Id), RevitLinkType))
        Next

        Dim FolderList As New List(Of FolderModel)
        ' Option sets come from the LotSpec XML. A code with no matching folder on disk is
        ' skipped.
        For Each OptSet As OptSet In LotSpecXml.GetOptSets(vLotSpecXML)
            Dim OptionSetDir As New DirectoryInfo(OptionSetsDir.FullName & "\" & OptSet.Code)

            If OptionSetDir.Exists Then
                Dim oFolder As New FolderModel(OptSet.Code)
                oFolder.DirInfo = OptionSetDir

                ' An XML file that fails to load, or that lacks the expected attribute, throws;
                ' the empty Catch below then skips that file and moves on to the next one.
                Dim FileList As FileInfo() = OptionSetDir.GetFiles("*.xml")
                For Each fi In FileList
                    Try
                        Dim vDoc = XDocument.Load(fi.FullName)
                        Dim vEle As XElement = vDoc.Root

                        ' The root element name decides the file kind: ExportedView points to a
                        ' DWG and SolvedProject points to an RVT. Any other root is ignored, as is
                        ' a kind turned off by IncludeDWG or IncludeRVT.
                        If vEle.Name = "ExportedView" AndAlso IncludeDWG Then
                            ' The DWG is looked for in the same folder, named by the descriptor's
                            ' attribute, e.g. DrawingFileName "A101" gives
                            ' <OptionSetDir>\A101.dwg.
                            Dim fiSolvedDWG As FileInfo = New FileInfo(OptionSetDir.FullName & "\" & vDoc.Root.Attribute("DrawingFileName").Value & ".dwg")
                            If fiSolvedDWG.Exists Then
                                If UnusedOnly Then
                                    ' A file counts as used when some CAD link's absolute path
                                    ' matches its full path, compared case-insensitively through
                                    ' ToLower.
                                    Dim fiResults = From cltTmp As CADLinkType In oCadLinks Where ModelPathUtils.ConvertModelPathToUserVisiblePath(cltTmp.GetExternalFileReference.GetAbsolutePath).ToLower = fiSolvedDWG.FullName.ToLower
                                    If fiResults.Count > 0 Then
                                        Continue For
                                    End If
                                End If

                                Dim vFileModel As New FileModel
                                vFileModel.FileInfo = fiSolvedDWG
                                oFolder.Files.Add(vFileModel)
                            End If

                        ElseIf vEle.Name = "SolvedProject" AndAlso IncludeRVT Then
                            Dim fiSolvedRVT As FileInfo = New FileInfo(OptionSetDir.FullName & "\" & vDoc.Root.Attribute("RevitFileName").Value & ".rvt")
                            If fiSolvedRVT.Exists Then
                                If UnusedOnly Then
                                    Dim rltResults = From rltTmp As RevitLinkType In oRvtLinks Where ModelPathUtils.ConvertModelPathToUserVisiblePath(rltTmp.GetExternalFileReference.GetAbsolutePath).ToLower = fiSolvedRVT.FullName.ToLower
                                    If rltResults.Count > 0 Then Continue For
                                End If

                                Dim vFileModel As New FileModel
                                vFileModel.FileInfo = fiSolvedRVT

                                oFolder.Files.Add(vFileModel)
                            End If
                        End If
                    Catch vex As Exception
                    End Try
                Next
                ' A folder is returned only when it yielded at least one file, so option sets with
                ' no matching outputs do not appear.
                If oFolder.Files.Count > 0 Then FolderList.Add(oFolder)
            End If
        Next

        Return FolderList
    End Function

    Public Function GetSolvedSetViews(doc As Document, Optional UnusedOnly As Boolean = False) As List(Of SolvedOptionSet)
        Dim LotSpecXML As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim vSchema As Schema = MySchemas.MasterSetDataSchema()

        Dim SolvedOptionSets As New List(Of SolvedOptionSet)
        Dim vCollector As New FilteredElementCollector(doc)
        vCollector.OfClass(GetType(View))

        ' Only non-template views that carry a valid master-set entity are kept. This same entity
        ' later supplies the option-set code.
        Dim ViewList As List(Of View) = vCollector.ToList().Select(Function(vTmp) CType(vTmp, View)).Where(Function(vTmp) Not vTmp.IsTemplate AndAlso vTmp.GetEntity(vSchema).IsValid).ToList

        For Each vView As View In ViewList
            Try
                If vView.IsTemplate Then Continue For
                Dim vEntity As Entity = vView.GetEntity(vSchema)
                If vEntity.IsValid Then
                    ' This parameter has a value only when the view is placed on a sheet, which is
                    ' what the UnusedOnly test relies on.
                    Dim vParameter = vView.Parameter(BuiltInParameter.VIEWPORT_SHEET_NUMBER)
                    If UnusedOnly Then
                        ' With UnusedOnly, views placed on a sheet (they have a sheet number) are
                        ' left out, and so are legends.
                        If vParameter.HasValue Then Continue For

                        If UnusedOnly AndAlso vView.ViewType = ViewType.Legend Then Continue For
                    End If

                    Dim OptSet As New OptSet(vEntity.Get(Of String)("OptionSetCode"))

                    Dim SolvedOptionSet As SolvedOptionSet = Nothing

                    Dim UseExisting = False
                    ' Option sets are matched case-insensitively on code, so "a1" and "A1" land in
                    ' the same SolvedOptionSet.
                    Dim Results = From sostTmp As SolvedOptionSet In SolvedOptionSets Where sostTmp.OptionSet.Code.ToLower = OptSet.Code.ToLower
                    If Results.Count < 1 Then
                        SolvedOptionSet = New SolvedOptionSet
                        SolvedOptionSet.OptionSet = OptSet
                    Else
                        SolvedOptionSet = Results(0)
                        UseExisting = True
                    End If

                    ' Groups are matched case-insensitively on the view's sheet view group name,
                    ' with a null name treated as an empty string, so views with no group share
                    ' one unnamed group.
                    Dim GroupResults = From vgTmp As ViewGroup In SolvedOptionSet.ViewGroups Where If(vgTmp.Name, "").ToLower = If(vView.Parameter(BuiltInParameter.VIEWER_AS_SHEET_VIEW_GROUP_NAME).AsString, "").ToLower
                    Dim ViewGroup As ViewGroup = Nothing
                    If GroupResults.Count < 1 Then
                        ViewGroup = New ViewGroup(vView) With {.Name = vView.Parameter(BuiltInParameter.VIEWER_AS_SHEET_VIEW_GROUP_NAME).AsString}
                        SolvedOptionSet.ViewGroups.Add(ViewGroup)
                        ' A new SolvedOptionSet starts with no groups, so this branch always runs
                        ' for it and it is always added here, exactly once.
                        If Not UseExisting Then SolvedOptionSets.Add(SolvedOptionSet)
                    Else
                        ViewGroup = GroupResults(0)
                    End If

                    ViewGroup.Views.Add(New ViewModel(vView))
                End If
            Catch vex As Exception
            End Try
        Next

        ' Option sets are sorted by code, then groups by name, then views by view name. The group
        ' and view collections are replaced by new ObservableCollections rather than reordered in
        ' place.
        SolvedOptionSets = SolvedOptionSets.OrderBy(Function(sostTmp) sostTmp.OptionSet.Code).ToList

        For Each vSolvedOptionSet In SolvedOptionSets
            vSolvedOptionSet.ViewGroups = New ObservableCollection(Of ViewGroup)(vSolvedOptionSet.ViewGroups.OrderBy(Function(vgTmp) vgTmp.Name))
            For Each vViewGroup In vSolvedOptionSet.ViewGroups
                vViewGroup.Views = New ObservableCollection(Of ViewModel)(vViewGroup.Views.OrderBy(Function(vmTmp) vmTmp.View.Name))
            Next
        Next

        Return SolvedOptionSets
    End Function

    Public Sub DeleteEmptySolvedSetFolders(doc As Document)
        Dim ProjectDir As DirectoryInfo = LotSpecDefaults.GetProjectDir(doc)
        Dim OptionSetsDir As New DirectoryInfo(ProjectDir.FullName & "\" & LotSpec.Common.LotSpecDefaults.OptionSetsCategory)

        ' Only direct children of the option-sets folder are checked. A child is deleted only if
        ' it holds no files and no subfolders; a failed delete shows a warning and the loop
        ' continues.
        For Each VersionDir As DirectoryInfo In OptionSetsDir.GetDirectories
            If VersionDir.GetDirectories.Count < 1 AndAlso
                VersionDir.GetFiles.Count < 1 Then
                Try
                    VersionDir.Delete()
                Catch vex As Exception
                    System.Windows.MessageBox.Show(vex.Message, "LotSpec", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
                End Try
            End If
        Next
    End Sub

    Public Sub InsertSolvedRevitLinks(doc As Document, SolvedOptionSets As List(Of SolvedOptionSet))
        ' Every link, tag and hide happens in this one transaction, which is committed after all
        ' option sets have been processed.
        Using vTrans As New Transaction(doc, "Insert Solved Revit Links")
            vTrans.Start()

            Dim vViewSchema As Schema = MySchemas.MasterSetViewSchema
            Dim vMasterSetSchema = MySchemas.MasterSetDataSchema
            Dim vMasterSetViewMappingSchema = MySchemas.MasterSetViewMappingSchema
            Dim vMasterSetViewMapSchema = MySchemas.MasterSetViewMapSchema

            Dim Col = New FilteredElementCollector(doc)
            Dim ViewList = Col.OfClass(GetType(View)).WhereElementIsNotElementType().ToList
            Dim vColA As New FilteredElementCollector(doc)
            vColA.OfCategory(BuiltInCategory.OST_ProjectInformation)
            Dim vProjectInfoEle As Element = vColA(0)

            For Each vSolvedSet In SolvedOptionSets
                For Each fa In vSolvedSet.SolvedRevitFiles
                    If Not fa.IsChecked Then Continue For

                    Dim vResults As New FilteredElementCollector(doc)
                    vResults.OfClass(GetType(RevitLinkType))
                    Dim Result As RevitLinkType = Nothing
                    For Each vTmp In vResults
                        If Not vTmp.IsExternalFileReference Then Continue For
                        ' A file already linked, matched by ordinal case-insensitive path, is
                        ' skipped, so running this again does not add duplicate links.
                        If String.Equals(ModelPathUtils.ConvertModelPathToUserVisiblePath(vTmp.GetExternalFileReference.GetAbsolutePath), fa.FileInfo.FullName, System.StringComparison.OrdinalIgnoreCase) Then
                            Result = vTmp
                            Exit For
                        End If
                    Next

                    If Result IsNot Nothing Then Continue For

                    ' Passing True asks Revit to store the link path as relative.
                    Dim RevitLinkOptions As New RevitLinkOptions(True)
                    Dim WorksetID As ElementId = Nothing

                    Dim vLinkResult As LinkLoadResult = RevitLinkType.Create(doc, ModelPathUtils.ConvertUserVisiblePathToModelPath(fa.FileInfo.FullName), RevitLinkOptions)
                    ' A link that fails to load gives an invalid id and is skipped, with no
                    ' tagging or hiding.
                    If vLinkResult.ElementId = ElementId.InvalidElementId Then Continue For

                    Dim vRevitLinkType As RevitLinkType = doc.GetElement(vLinkResult.ElementId)

                    ' The same entity, holding the option-set code and an empty SourceViewName,
                    ' tags both the link type and its instance.
                    Dim sostEntity As New Entity(vMasterSetSchema)
                    sostEntity.Set(Of String)("OptionSetCode", vSolvedSet.OptionSet.Code)
                    sostEntity.Set(Of String)("SourceViewName", "")
                    vRevitLinkType.SetEntity(sostEntity)

                    Dim vRevitLinkInstance As RevitLinkInstance = RevitLinkInstance.Create(doc, vLinkResult.ElementId)
                    If vRevitLinkInstance.Id <> ElementId.InvalidElementId Then vRevitLinkInstance.SetEntity(sostEntity)

                    'Hide linked file from views
                    Dim vElementIDs As New List(Of ElementId)
                    vElementIDs.Add(vRevitLinkType.Id)

                    ' The link stays visible only in views tagged with the same option-set code
                    ' that contain no import instance. It is hidden in all other views where it
                    ' can be hidden.
                    For Each vView As View In ViewList
                        If vView.IsTemplate Then Continue For

                        Try
                            Dim vSchData As Entity = vView.GetEntity(vMasterSetSchema)
                            If vSchData.IsValid Then
                                If vSchData.Get(Of String)("OptionSetCode").ToLower = vSolvedSet.OptionSet.Code.ToLower Then
                                    Dim vColLinkInstance As New FilteredElementCollector(doc, vView.Id)
                                    vColLinkInstance.OfClass(GetType(ImportInstance))
                                    If vColLinkInstance.Count < 1 Then Continue For
                                End If
                            End If

                            If vRevitLinkType.CanBeHidden(vView) Then vView.HideElements(vElementIDs)
                        Catch vex As Exception
                        End Try
                    Next
                Next
            Next
            vTrans.Commit()
        End Using
    End Sub

End Module
