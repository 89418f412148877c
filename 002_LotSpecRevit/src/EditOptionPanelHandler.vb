' Runs the edit-options panel's requests inside Revit's API context: the panel sets request, and
' for renames OldOptSet and NewOptSet, then raises the external event, and Execute dispatches on
' request. A refresh reloads the panel's collections from the project's LotSpec XML. A rename
' works in three stages: first the option set folder and its files on disk, then one transaction
' that updates view and link data, names, DWG links and mapped parameters, and after the commit a
' reload of the Revit links from their renamed paths. Whatever happens, the panel's
' WaitingForRevit flag is cleared at the end.
Imports Autodesk.Revit.DB

Public Class EditOptionPanelHandler
	Implements Autodesk.Revit.UI.IExternalEventHandler

	''' <summary>
	''' Set by the caller before the event is raised; a value other than the three handled requests
	''' does nothing except clear the waiting flag.
	''' </summary>
	Public request As EditOptionsPanelRequest
	''' <summary>
	''' The panel whose collections RefreshMainPage replaces and whose WaitingForRevit flag Execute
	''' resets.
	''' </summary>
	Public dpEditOptions As LotSpec.Revit.Views.EditOptionsPanel
	''' <summary>
	''' Read only by the FindReplace request, together with ReplaceRule.
	''' </summary>
	Public FindRule As String = ""
	Public ReplaceRule As String = ""
	''' <summary>
	''' OldOptSet and NewOptSet are read only by RenameOptionSet and must both be set first. Because
	''' Execute has Finally but no Catch, a Nothing here throws out of Execute after the flag is
	''' reset.
	''' </summary>
	Public OldOptSet As LotSpec.Common.Models.OptSet = Nothing
	Public NewOptSet As LotSpec.Common.Models.OptSet = Nothing

	''' <summary>
	''' Everything happens on Revit's thread during the external event, so the panel must not change
	''' these fields until WaitingForRevit goes False.
	''' </summary>
	Public Sub Execute(app As Autodesk.Revit.UI.UIApplication) Implements Autodesk.Revit.UI.IExternalEventHandler.Execute

		Try
		Dim uiDoc As Autodesk.Revit.UI.UIDocument = app.ActiveUIDocument
		Dim doc As Autodesk.Revit.DB.Document = uiDoc.Document

		If request = EditOptionsPanelRequest.RefreshMainPage Then
			Call RefreshMainPage(doc)
		ElseIf request = EditOptionsPanelRequest.FindReplace Then
			' The panel is refreshed before the find/replace runs, not after.
			Call RefreshMainPage(doc)
			Call LotSpec.Revit.ProjectTools.FindReplaceOptionRules(app, Me.FindRule, Me.ReplaceRule)
		ElseIf request = EditOptionsPanelRequest.RenameOptionSet Then
			Dim LotSpecXmlFile As String = LotSpecDefaults.GetLotSpecXML(doc)
			Dim thisFileInfo As New System.IO.FileInfo(LotSpecXmlFile)

			' ******************************************
			' ****** UPDATE OPTION SET DIRECTORIES *****
			' ******************************************

			If OldOptSet.Code <> NewOptSet.Code Then
				Dim projInfo As New System.IO.FileInfo(doc.PathName)
				' Option set folders live in a folder beside the saved project file, one subfolder
				' per option set code.
				Dim optSetDirectoryInfo As New System.IO.DirectoryInfo(projInfo.DirectoryName & "\" & LotSpec.Common.LotSpecDefaults.OptionSetsCategory)
				Dim ostCode As String

				If optSetDirectoryInfo.Exists Then
					For Each ldir As System.IO.DirectoryInfo In optSetDirectoryInfo.GetDirectories

						ostCode = ldir.Name

						' Folder names are matched case-insensitively, so a folder "A1" matches
						' old code "a1".
						If ostCode.ToLower = OldOptSet.Code.ToLower Then
							For Each lfile As System.IO.FileInfo In ldir.GetFiles
' Retry target: answering Yes repeats the whole step for this file, including the XML rewrite.
' String.Replace is case-sensitive, so with old "A1" and new "B2", "Plan_A1.xml" becomes
' "Plan_B2.xml", while "plan_a1.xml" keeps its name.
dryRunFile:
								Try
									If System.IO.File.Exists(lfile.FullName) Then
										If lfile.Extension.ToLower = ".xml" Then
											Try
												' XML errors are swallowed here, so a file that
												' cannot be parsed, or lacks the expected attribute,
												' is still renamed below.
												Dim XmlDoc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(lfile.FullName)
												Dim XmlRoot As System.Xml.Linq.XElement = XmlDoc.Root
												' The stored file name is updated and saved before
												' the file is moved, so the reference inside matches
												' the new file name.
												If XmlRoot.Name = "ExportedView" Then
													XmlRoot.Attribute("DrawingFileName").Value = XmlRoot.Attribute("DrawingFileName").Value.Replace(OldOptSet.Code, NewOptSet.Code)
													XmlDoc.Save(lfile.FullName)
												ElseIf XmlRoot.Name = "SolvedProject" Then
													XmlRoot.Attribute("RevitFileName").Value = XmlRoot.Attribute("RevitFileName").Value.Replace(OldOptSet.Code, NewOptSet.Code)
													XmlDoc.Save(lfile.FullName)
												End If
											Catch ex As Exception

											End Try

										End If
										' Every file is renamed, not only XML, and stays in the
										' old folder, which is moved afterwards.
										System.IO.File.Move(lfile.FullName, lfile.DirectoryName & "\" & lfile.Name.Replace(OldOptSet.Code, NewOptSet.Code))
									End If
								Catch ex As Exception
									' Yes retries the file; No leaves it under its old name and
									' goes on to the next file.
									If System.Windows.MessageBox.Show(ex.Message & " (" & lfile.FullName & ")" & vbCrLf & vbCrLf & "Try again?", "Unable to rename file.", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) = System.Windows.MessageBoxResult.Yes Then
										GoTo dryRunFile
									End If
								End Try
							Next

dryRunDir:
							Try
								If System.IO.Directory.Exists(ldir.FullName) Then
									' The folder is moved only after its files, so the file
									' paths used above stay valid. The new folder takes
									' NewOptSet.Code exactly as typed.
									' A case-only change moves through a temporary name first.
									Dim newDirPath As String = optSetDirectoryInfo.FullName & "\" & NewOptSet.Code
									' The comparison ignores case, so an exact match also takes
									' the two-step path; the GUID suffix makes the temporary name
									' unique.
									If String.Equals(ldir.FullName, newDirPath, StringComparison.OrdinalIgnoreCase) Then
										Dim tempDirPath As String = newDirPath & "_" & Guid.NewGuid().ToString("N")
										System.IO.Directory.Move(ldir.FullName, tempDirPath)
										System.IO.Directory.Move(tempDirPath, newDirPath)
									Else
										System.IO.Directory.Move(ldir.FullName, newDirPath)
									End If
								End If
							Catch ex As Exception
								' Yes retries the folder move; No leaves the folder under its old
								' name.
								If System.Windows.MessageBox.Show(ex.Message & " (" & ldir.FullName & ")" & vbCrLf & vbCrLf & "Try again?", "Unable to rename directory.", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) = System.Windows.MessageBoxResult.Yes Then
									GoTo dryRunDir
								End If
							End Try

						End If

					Next
				End If
			End If

			' ******************************************
			' *************** UPDATE VIEWS *************
			' ******************************************
			Dim MasterSetDataSchema As ExtensibleStorage.Schema = MySchemas.MasterSetDataSchema()
			' These schemas are how views, imports, links and Project Information carry option set
			' data.
			Dim OptionSetsSchema As ExtensibleStorage.Schema = MySchemas.ExportViewOptionSetsSchema()
			Dim MstvMapsSchema As ExtensibleStorage.Schema = MySchemas.MasterSetViewMappingSchema()
			Dim MstvMapSchema As ExtensibleStorage.Schema = MySchemas.MasterSetViewMapSchema()
			Dim colMstv As New FilteredElementCollector(doc)

			colMstv.OfCategory(BuiltInCategory.OST_ProjectInformation)
			' The Project Information element, where SettingTools.SaveMasterSetViewMapping stores
			' the ViewMaps entity that drives the parameter updates further down.
			Dim elemMstv As Autodesk.Revit.DB.Element = colMstv.ElementAtOrDefault(0)
			' All model changes below share one transaction; if an exception escapes before
			' Commit, disposing it discards them.
			Using Trx As New Autodesk.Revit.DB.Transaction(doc, "Rename Option Set Views")
				Trx.Start()

				' With no Project Information element, an empty entity is used; it is not valid,
				' so the ViewMaps parameter sync below is skipped.
				Dim MstvDataEnt As ExtensibleStorage.Entity = If(elemMstv IsNot Nothing, elemMstv.GetEntity(MstvMapsSchema), New ExtensibleStorage.Entity())

				' Rename option set code in any exported drawings
				If OldOptSet.Code <> NewOptSet.Code Then
					Dim collview As New FilteredElementCollector(doc)
					collview.OfClass(GetType(View)).WhereElementIsNotElementType()
					Dim thisView As Autodesk.Revit.DB.View

					For Each v As Autodesk.Revit.DB.Element In collview

						thisView = TryCast(v, View)
						' Template views are skipped here and in the second pass.
						If thisView.IsTemplate Then
							Continue For
						End If

						Dim tempEntity As Autodesk.Revit.DB.ExtensibleStorage.Entity = thisView.GetEntity(OptionSetsSchema)
						' A view's OptionSets list may name several option sets; only entries
						' matching the old code, ignoring case, are swapped and order is kept. For
						' example ["A1","b2"] with old "a1" and new "C3" becomes ["C3","b2"].
						If tempEntity.IsValid Then
							Dim OptionSets As List(Of String) = tempEntity.Get(Of IList(Of String))("OptionSets")
							' Used only to test whether any entry matches.
							Dim finalCandidates = OptionSets.Where(Function(ostCode) ostCode.ToLower = OldOptSet.Code.ToLower)
							If finalCandidates.Count > 0 Then
								' rename the option set in the OptionSets data storage element.
								Dim newOptionSetList As New List(Of String)
								For Each ostCode As String In OptionSets
									If ostCode.ToLower = OldOptSet.Code.ToLower Then
										newOptionSetList.Add(NewOptSet.Code)
									Else
										newOptionSetList.Add(ostCode)
									End If
								Next
								tempEntity.Set(Of IList(Of String))("OptionSets", newOptionSetList)
								thisView.SetEntity(tempEntity)
							End If
						End If
					Next

				End If

				' Update Master Set View Mapping Data in Views
				Dim colview2 As New FilteredElementCollector(doc)
				colview2.OfClass(GetType(View)).WhereElementIsNotElementType()
				' This pass runs even when only the name or description changed, because the
				' ViewMaps parameters below also follow those fields.
				For Each v As Autodesk.Revit.DB.Element In colview2
					Dim mstvView As Autodesk.Revit.DB.View = TryCast(v, View)
					If mstvView.IsTemplate Then Continue For

					Dim mstvDataEntTmp = mstvView.GetEntity(MasterSetDataSchema)
					If mstvDataEntTmp.IsValid Then
						' The stored code is compared ignoring case; the view name below is
						' replaced case-sensitively.
						If mstvDataEntTmp.Get(Of String)("OptionSetCode").ToLower = OldOptSet.Code.ToLower Then
							If OldOptSet.Code <> NewOptSet.Code Then
								mstvDataEntTmp.Set(Of String)("OptionSetCode", NewOptSet.Code)
								mstvView.SetEntity(mstvDataEntTmp)

								' Change name of view if it includes the option set code.
								mstvView.Name = mstvView.Name.Replace(OldOptSet.Code, NewOptSet.Code)

								' Rename option set code in master set view imported DWGs
								Dim collDwg As New FilteredElementCollector(doc, mstvView.Id)
								' The collector is limited to elements visible in this view; the
								' OwnerViewId test further limits it to view-specific imports.
								collDwg.OfClass(GetType(ImportInstance))
								For Each elemImportInst As Autodesk.Revit.DB.ImportInstance In collDwg
									Dim theCADType As Autodesk.Revit.DB.CADLinkType = TryCast(doc.GetElement(elemImportInst.GetTypeId()), Autodesk.Revit.DB.CADLinkType)
									' Only linked DWGs are re-pointed, by deleting the instance
									' and linking the renamed path into the same view.
									If theCADType.IsExternalFileReference Then
										If elemImportInst.OwnerViewId.IntegerValue = mstvView.Id.IntegerValue Then
											Dim importedFilePath As String = Autodesk.Revit.DB.ModelPathUtils.ConvertModelPathToUserVisiblePath(theCADType.GetExternalFileReference().GetAbsolutePath())
											Dim sLinkFilePathNew As String = importedFilePath.Replace(OldOptSet.Code, NewOptSet.Code)
											Dim SourceViewName As String = ""
											' SourceViewName is read before the delete, because
											' the entity goes away with the element.
											Dim importDataEnt = elemImportInst.GetEntity(MasterSetDataSchema)
											If importDataEnt.IsValid Then
												SourceViewName = importDataEnt.Get(Of String)("SourceViewName")
											End If

											doc.Delete(elemImportInst.Id)

											' http://knowledge.autodesk.com/search-result/caas/CloudHelp/cloudhelp/2022/ENU/Revit-API/files/GUID-A4199EDB-2E2C-4C76-8F7B-1DC588B0378F-htm.html
											Dim bdtImportOptions = New DWGImportOptions()
											bdtImportOptions.ThisViewOnly = True
											bdtImportOptions.ColorMode = ImportColorMode.Inverted
											bdtImportOptions.VisibleLayersOnly = True
											Dim eidImportElementId As ElementId = Nothing
											' The new link gets a fresh entity holding the new
											' code and the old SourceViewName, but only when a
											' valid id comes back.
											doc.Link(sLinkFilePathNew, bdtImportOptions, mstvView, eidImportElementId)
											If eidImportElementId <> ElementId.InvalidElementId Then
												Dim impEnt As New ExtensibleStorage.Entity(MasterSetDataSchema)
												impEnt.Set("OptionSetCode", NewOptSet.Code)
												impEnt.Set("SourceViewName", SourceViewName)
												doc.GetElement(eidImportElementId).SetEntity(impEnt)
											End If
											' Only the first matching linked DWG in each view is
											' replaced.
											Exit For
										End If
									End If
								Next
							End If

							If MstvDataEnt.IsValid Then
								' Only mappings with SourceValueType 2 are handled; their
								' SourceValue "1", "2" or "3" picks code, name or description. A
								' mapping is applied only when that field changed beyond case. For
								' example SourceValue "2" with "Base" renamed to "Deluxe" writes
								' "Deluxe", while "base" to "Base" is skipped.
								Dim elemMstvMaps As IList(Of ExtensibleStorage.Entity) = MstvDataEnt.Get(Of IList(Of ExtensibleStorage.Entity))("ViewMaps")

								For Each mm As ExtensibleStorage.Entity In elemMstvMaps
									Dim srcValueType As Integer = mm.Get(Of Integer)("SourceValueType")
									If srcValueType = 2 Then
										Dim srcValue As String = mm.Get(Of String)("SourceValue")
										Dim trgParamId As Integer = mm.Get(Of Integer)("TargetParameterId")

										Dim trgNewValue As String = ""
										If CInt(srcValue) = 1 AndAlso OldOptSet.Code.ToLower <> NewOptSet.Code.ToLower Then
											' use OptionSetCode
											trgNewValue = NewOptSet.Code
										ElseIf CInt(srcValue) = 2 AndAlso OldOptSet.Name.ToLower <> NewOptSet.Name.ToLower Then
											' use OptionsetName
											trgNewValue = NewOptSet.Name
										ElseIf CInt(srcValue) = 3 AndAlso Not String.IsNullOrEmpty(NewOptSet.Description) AndAlso OldOptSet.Description.ToLower <> NewOptSet.Description.ToLower Then
											' use OptionSet Description
											trgNewValue = NewOptSet.Description
										Else
											Continue For
										End If

										' The target parameter is looked up on this view by the
										' stored TargetParameterId. Missing or read-only
										' parameters, and storage types other than Double, Integer
										' or String, are left unchanged.
										Dim targetParameter As Autodesk.Revit.DB.Parameter = mstvView.Parameter(trgParamId)
										If targetParameter IsNot Nothing Then
											If Not targetParameter.IsReadOnly Then
												' Numeric parameters need numeric text. A value
												' like "A1" leaves them as they are.
												If targetParameter.StorageType = StorageType.Double Then
													Dim dblValue As Double
													If Double.TryParse(trgNewValue, dblValue) Then targetParameter.Set(dblValue)
												ElseIf targetParameter.StorageType = StorageType.Integer Then
													Dim intValue As Integer
													If Integer.TryParse(trgNewValue, intValue) Then targetParameter.Set(intValue)
												ElseIf targetParameter.StorageType = StorageType.String Then
													targetParameter.Set(trgNewValue)
												End If
											End If
										End If
									End If

								Next
							End If
						End If
					End If
				Next

				' Link types carrying the old code get the new code and a type name with the code
				' replaced. The reload waits until after the commit.
				If OldOptSet.Code <> NewOptSet.Code Then
					Dim colLinks As New FilteredElementCollector(doc)
					colLinks.OfClass(GetType(RevitLinkType))
					Dim CadLinksProper = colLinks.Select(Function(rltTmp) TryCast(rltTmp, RevitLinkType))
					Dim revitLinksList As List(Of RevitLinkType) = CadLinksProper.Where(Function(rltTmp) rltTmp.GetEntity(MasterSetDataSchema).IsValid).ToList()

					For Each rlt As RevitLinkType In revitLinksList

						Dim MstvDataLink As ExtensibleStorage.Entity = rlt.GetEntity(MasterSetDataSchema)
						If MstvDataLink.IsValid Then
							If MstvDataLink.Get(Of String)("OptionSetCode").ToLower = OldOptSet.Code.ToLower Then
								MstvDataLink.Set(Of String)("OptionSetCode", NewOptSet.Code)
								rlt.SetEntity(MstvDataLink)
								rlt.Name = rlt.Name.Replace(OldOptSet.Code, NewOptSet.Code)
							End If
						End If
					Next
				End If

				' Commits the entity, name, DWG and parameter changes together before any link
				' reload.
				Trx.Commit()
			End Using

			' Change option set code in linked files
			If OldOptSet.Code <> NewOptSet.Code Then
				Dim colLinks As New FilteredElementCollector(doc)
				colLinks.OfClass(GetType(RevitLinkType))
				Dim CadLinksProper = colLinks.Select(Function(rltTmp) TryCast(rltTmp, RevitLinkType))
				Dim revitLinksList As List(Of RevitLinkType) = CadLinksProper.Where(Function(rltTmp) rltTmp.GetEntity(MasterSetDataSchema).IsValid).ToList()

				For Each rlt As RevitLinkType In revitLinksList

					Dim MstvDataLink As ExtensibleStorage.Entity = rlt.GetEntity(MasterSetDataSchema)
					If MstvDataLink.IsValid Then
						' Compared with the new code because the transaction above has already
						' rewritten these entities.
						If MstvDataLink.Get(Of String)("OptionSetCode").ToLower = NewOptSet.Code.ToLower Then
							Dim linkPath As String = Autodesk.Revit.DB.ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference.GetAbsolutePath())
							' The same case-sensitive Replace as on disk, so "...\A1\House_A1.rvt"
							' becomes "...\B2\House_B2.rvt", matching the folder and file renames
							' done earlier.
							Dim revitFilePathNew As String = linkPath.Replace(OldOptSet.Code, NewOptSet.Code)
							Try
								If System.IO.File.Exists(revitFilePathNew) Then
									' A link is reloaded only when the renamed file exists.
									' Load errors are reported, and the link then stays on its
									' old path.
									rlt.LoadFrom(Autodesk.Revit.DB.ModelPathUtils.ConvertUserVisiblePathToModelPath(revitFilePathNew), Nothing)
								End If
							Catch ex As Exception
								' The warning only reports the failure; the loop then moves on to
								' the next link.
								System.Windows.MessageBox.Show(ex.Message & " (" & revitFilePathNew & ")", "Unable to reload link.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
							End Try
						End If
					End If
				Next
			End If

		End If

		Finally
			' Runs on success and on failure alike, so the panel is never left waiting; any
			' exception still propagates out of Execute.
			dpEditOptions.WaitingForRevit = False
		End Try
	End Sub

	Public Function GetName() As String Implements Autodesk.Revit.UI.IExternalEventHandler.GetName
		Return Nothing
	End Function

	''' <summary>
	''' Rebuilds the panel's data from the project's LotSpec XML; when that file is missing,
	''' lspecFile becomes "" and the panel is left with the empty collections created here.
	''' </summary>
	Public Sub RefreshMainPage(ByVal doc As Autodesk.Revit.DB.Document)

		Dim LotSpecXmlFile As String = LotSpecDefaults.GetLotSpecXML(doc)
		If Not System.IO.File.Exists(LotSpecXmlFile) Then LotSpecXmlFile = ""

		dpEditOptions.lspecFile = LotSpecXmlFile

		Dim projSettings As LotSpec.Common.Models.ProjectSettings = LotSpec.Common.LotSpecXml.GetProjectSettings(dpEditOptions.lspecFile)

		' New collections replace the old ones, so nothing from a previous project or load
		' remains.
		dpEditOptions.OptGroups = New System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptGroup)
		dpEditOptions.OptSetGroups = New System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptGroup)
		dpEditOptions.OptSetsGrouped = New LotSpec.Common.Models.OptSetGroup
		dpEditOptions.OptSets = New System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptSet)

		If System.IO.File.Exists(dpEditOptions.lspecFile) Then
			dpEditOptions.OptGroups = LotSpec.Common.LotSpecXml.GetOptGroups(dpEditOptions.lspecFile, Nothing, Nothing, True)
			' Called only after OptGroups is filled, with Nothing for both arguments.
			dpEditOptions.tvOptions_Checked(Nothing, Nothing)
			dpEditOptions.OptSets = LotSpec.Common.LotSpecXml.GetOptSets(dpEditOptions.lspecFile)
			dpEditOptions.OptSetsGrouped.lspecFile = dpEditOptions.lspecFile
			' Receives OptSetGroups, which at this point is still the empty collection created
			' above.
			dpEditOptions.OptSetsGrouped.BuildOptSetTree(dpEditOptions.OptSets.ToList(), dpEditOptions.OptSetGroups.ToList(), False)
		End If

	End Sub

End Class
