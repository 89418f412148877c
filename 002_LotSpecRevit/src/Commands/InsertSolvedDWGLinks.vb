' Two Revit external commands live here. The first checks that LotSpec is available and lets the
' user pick exported views of solved option sets in a modal form. In one transaction it then
' creates a plan view for each checked view that has no plan of the same name, and stamps it with
' extensible-storage data. It also applies the stored view template, scope box, scale and mapped
' parameter values, links the matching DWG into non-sheet views, hides Revit links there and
' reports the counts. The parameter mapping is read from an entity on the project information
' element. The second command only opens the link manager dialog, and only for a document that has
' a saved path.
Imports System.Configuration
Imports System.IO
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports System.ComponentModel
Imports System.Windows
Imports Autodesk.Revit.DB.Events
Imports Autodesk.Revit.Exceptions
Imports System.Windows.Interop
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views

Namespace Commands

    ''' <summary>
    ''' Insert DWG Links of Solved Option Sets and Orient to Matching Plan Views.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class InsertSolvedDWGLinks
        Implements Autodesk.Revit.UI.IExternalCommand

        ''' <summary>
        ''' Returns Succeeded on every path, including when LotSpec is unavailable or the form is
        ''' cancelled, so Revit never records a cancel as a failure; message and elements are never
        ''' written.
        ''' </summary>
        Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

            '
            ' Get the application and document objects.
            '
            Dim optApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
            Dim uiDoc As UIDocument = commandData.Application.ActiveUIDocument
            Dim uiApp As UIApplication = uiDoc.Application
            Dim doc As Document = uiDoc.Document
            ' ua is used as a pair: element 0 is tested as the availability flag and element 1 is
            ' shown as the explanation when that flag is False.
            Dim ua = SettingTools.IsLotSpecAvailable(doc)
            If ua(0) = False Then
                Windows.MessageBox.Show(ua(1), "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                Return Result.Succeeded
            End If

            Dim projectDir As DirectoryInfo = LotSpecDefaults.GetProjectDir(doc)

            ' the view form uses a check-box field to have the user set what to export, and when the model needs to be saved.
            Dim viewForm As New Views.CreateSolvedCADLinkViews(doc)
            ' The ActiveX call for a file dialog doesn't contain code from the dll. Setting ownership of the import dialog to the Revit MainWindow.
            Dim wih3 As New Interop.WindowInteropHelper(viewForm)
            ' Making Revit's main window the owner keeps the modal form in front of Revit while it
            ' is open.
            wih3.Owner = uiApp.MainWindowHandle
            ' ShowDialog returns a nullable Boolean, so only an explicit True goes on; closing or
            ' cancelling (False or Nothing) skips all model work and the summary dialog.
            If viewForm.ShowDialog = True Then
                ' viewsToCreateCount counts every checked view, ImportedViewCount every view
                ' actually created, and LinkedViewCount every non-sheet view that reached the DWG
                ' link step; all three feed the summary.
                Dim viewsToCreateCount As Integer = 0
                Dim ImportedViewCount As Integer = 0
                Dim LinkedViewCount As Integer = 0
                ' All view creation, storage writes and links happen in this single transaction,
                ' so nothing reaches the model until Commit; an exception escaping the loop
                ' disposes the started transaction uncommitted, rolling back every view made so
                ' far.
                Using t As New Transaction(doc, "Insert Solved DWG Links")
                    t.Start()

                    'Schemas
                    Dim masterSetViewSchema = MySchemas.MasterSetViewSchema()
                    Dim masterSetDataSchema = MySchemas.MasterSetDataSchema()
                    Dim viewMappingSchema = MySchemas.MasterSetViewMappingSchema()
                    Dim viewMapSchema = MySchemas.MasterSetViewMapSchema()


                    ' The first project information element found is used; its entity under the
                    ' view mapping schema supplies the ViewMaps rules applied to each new view.
                    Dim vsAnnot_pvfc As New FilteredElementCollector(doc)
                    vsAnnot_pvfc.OfCategory(BuiltInCategory.OST_ProjectInformation)

                    Dim vsAnno As Element = vsAnnot_pvfc.ElementAtOrDefault(0)

                    ' Collected once before the loop; every RevitLinkType it yields is offered for
                    ' hiding in each new view.
                    Dim linkCollector As New FilteredElementCollector(doc)
                    linkCollector.OfClass(GetType(RevitLinkType))

                    Dim LevelCollector As New FilteredElementCollector(doc)
                    LevelCollector.OfClass(GetType(Level))
                    'Private target level
                    Dim targetLevel As Level = Nothing
                    ' Starting at 999 means only levels with an elevation below 999 in internal
                    ' units can be chosen, and ties keep the first level met because the test is
                    ' strict. Example: levels at 0, 10 and -3 select the level at -3.
                    Dim curElev As Double = 999

                    'Loops through levels to find the lowest
                    For Each lvl As Level In LevelCollector
                        If lvl.Elevation < curElev Then
                            curElev = lvl.Elevation
                            targetLevel = lvl
                        End If
                    Next
                    Dim VPCollector As New FilteredElementCollector(doc)
                    VPCollector.OfClass(GetType(ViewPlan))

                    ' Walks option sets, then groups, then views in the order the form supplies
                    ' them; only checked views are counted and processed.
                    For Each optionSet In viewForm.SolvedOptionSetsFiltered
                        For Each exportedViewGroup As ExportedViewGroup In optionSet.ExportedViewGroups
                            For Each exportedView As ExportedView In exportedViewGroup.ExportedViews
                                If exportedView.IsChecked Then
                                    viewsToCreateCount += 1
                                    Dim myView As View = Nothing
                                    ' An existing plan view whose name equals the drawing file
                                    ' name blocks creation, so running the command again does not
                                    ' duplicate views already made for the same drawing.
                                    Dim scheduleList As List(Of View) _
                                            = (From vpTmp As View In VPCollector _
                                            Where vpTmp.Name = exportedView.DrawingFileName).ToList

                                    ' When a match exists nothing more is done for this view, yet
                                    ' it still counts in viewsToCreateCount, which is why the
                                    ' summary can show fewer views created than selected.
                                    If scheduleList.Count < 1 Then

                                        ' Each new view is made from the document's default
                                        ' ceiling plan view type on the lowest level found above,
                                        ' whatever the exported view's own type is.
                                        myView = ViewPlan.[Create](doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeCeilingPlan), targetLevel.Id)

                                        ' make sure there are not two views with the same name
                                        Try
                                            ' If Revit rejects the name the exception is swallowed
                                            ' and the view keeps the name Revit gave it on
                                            ' creation.
                                            myView.Name = exportedView.DrawingFileName
                                        Catch ex As Exception

                                        End Try

                                        ' The template and scope box both come from element ids
                                        ' kept in project settings; each is applied only when the
                                        ' setting returns an id.
                                        Dim viewTempId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionSetViewTemplateSchema())
                                        If viewTempId IsNot Nothing Then
                                            myView.ViewTemplateId = viewTempId
                                        End If
                                        ' The double negative reduces to: the exported view is an
                                        ' area, ceiling, engineering or floor plan. Only those get
                                        ' the stored scope box as their crop; sheets and other
                                        ' types keep the default crop.
                                        If Not (exportedView.ViewType <> ViewType.AreaPlan AndAlso exportedView.ViewType <> ViewType.CeilingPlan AndAlso exportedView.ViewType <> ViewType.EngineeringPlan) OrElse exportedView.ViewType = ViewType.FloorPlan Then
                                            Dim scopeBoxId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionSetScopeBoxSchema())
                                            If scopeBoxId IsNot Nothing Then
                                                myView.Parameter(BuiltInParameter.VIEWER_VOLUME_OF_INTEREST_CROP).[Set](scopeBoxId)
                                            End If
                                        End If


                                        ' Records the exported view's id on the new view so it can
                                        ' be traced back to its source.
                                        Dim viewIndexEntity As New Entity(masterSetViewSchema)
                                        viewIndexEntity.[Set](Of Integer)("SourceViewId", exportedView.ViewId)
                                        myView.SetEntity(viewIndexEntity)

                                        ' A second entity, on a different schema, tags the view
                                        ' with the option set code and source view name; the same
                                        ' pair is written onto the DWG link below so views and
                                        ' links can be matched up.
                                        Dim v2vStringEntity As New Entity(masterSetDataSchema)
                                        v2vStringEntity.[Set](Of String)("OptionSetCode", optionSet.OptionSet.Code)
                                        v2vStringEntity.[Set](Of String)("SourceViewName", exportedView.ViewName)
                                        myView.SetEntity(v2vStringEntity)

                                        Try
                                            ' If Revit rejects the scale the exception is
                                            ' swallowed and the view keeps its current scale.
                                            myView.Scale = exportedView.ViewScale
                                        Catch ex As Exception

                                        End Try

                                        'Set the values of parameters from imported data
                                        Dim mapping As Entity = vsAnno.GetEntity(viewMappingSchema)
                                        ' Each ViewMaps entry says where a value comes from
                                        ' (SourceValueType, SourceValue), which views it applies
                                        ' to (SourceViewType) and which built-in parameter
                                        ' receives it (TargetParameterId); an entry that yields no
                                        ' value is skipped with Continue For.
                                        If mapping.IsValid Then
                                            For Each vgeScheme As Entity In mapping.[Get](Of IList(Of Entity))("ViewMaps")
                                                ' SourceValueType 1 takes an exported view parameter
                                                ' whose Id equals SourceValue, 2 an option set field
                                                ' chosen by SourceValue, 3 SourceValue itself as
                                                ' literal text, and 4 the exported view's type name;
                                                ' any other number skips the entry.
                                                Dim sourceValueType As Integer = vgeScheme.[Get](Of Integer)("SourceValueType")
                                                Dim sourceViewType As Integer = vgeScheme.[Get](Of Integer)("SourceViewType")
                                                Dim sourceValue As String = vgeScheme.[Get](Of String)("SourceValue")
                                                Dim targetParam_id As Integer = vgeScheme.[Get](Of Integer)("TargetParameterId")
                                                Dim Value As String = ""
                                                'Get the value to set from v2v data based on source type
                                                If sourceValueType = 1 Then
                                                    'Skip values assigned to views of the wrong type
                                                    If sourceViewType = 1 AndAlso exportedView.ViewType = ViewType.DrawingSheet Then
                                                        Continue For
                                                    ElseIf sourceViewType = 2 AndAlso exportedView.ViewType <> ViewType.DrawingSheet Then
                                                        Continue For
                                                    End If
                                                    ' For type 1, SourceValue is read with CInt as a
                                                    ' parameter id and only the first matching exported
                                                    ' parameter is used; sourceViewType 1 limits the
                                                    ' entry to non-sheets, 2 to sheets, and any other
                                                    ' number lets it apply to both.
                                                    Dim evpList As IEnumerable(Of ExportedViewParameter) = _
                                                        exportedView.Parameters.Where(Function(evp) evp.Id = CInt(sourceValue))
                                                    If evpList.Count > 0 Then
                                                        Dim myValue = evpList(0)
                                                        ' Converts by storage type: doubles and integers
                                                        ' through ToString in the current culture, strings
                                                        ' as they are; any other storage leaves Value as the
                                                        ' empty string, which a string target will then
                                                        ' receive.
                                                        If myValue.StorageType = StorageType.Double Then
                                                            Value = myValue.AsDouble.ToString
                                                        Else
                                                            If myValue.StorageType = StorageType.Integer Then
                                                                Value = myValue.AsInteger.ToString
                                                            Else
                                                                If myValue.StorageType = StorageType.String Then
                                                                    Value = myValue.AsString
                                                                End If
                                                            End If
                                                        End If
                                                    Else
                                                        'If no v2v value data was selected to transfer then there is nothing to assign. Move on to next item
                                                        Continue For
                                                    End If

                                                ElseIf sourceValueType = 2 Then
                                                    ' For type 2, SourceValue 1 picks the code, 2 the
                                                    ' name and 3 the description, the last only when it
                                                    ' is non-empty; any other number, or an empty
                                                    ' description, skips the entry.
                                                    If CInt(sourceValue) = 1 Then
                                                        Value = optionSet.OptionSet.Code
                                                    Else
                                                        If CInt(sourceValue) = 2 Then
                                                            Value = optionSet.OptionSet.Name
                                                        Else
                                                            If CInt(sourceValue) = 3 AndAlso Not String.IsNullOrEmpty(optionSet.OptionSet.Description) Then
                                                                Value = optionSet.OptionSet.Description
                                                            Else
                                                                Continue For
                                                            End If
                                                        End If
                                                    End If

                                                ElseIf sourceValueType = 3 Then
                                                    'The value is a static value in the database. (As string.)
                                                    Value = sourceValue

                                                ElseIf sourceValueType = 4 Then
                                                    'The value is the view type.
                                                    Value = exportedView.ViewType.ToString
                                                Else
                                                    Continue For
                                                End If

                                                ' TargetParameterId is cast straight to
                                                ' BuiltInParameter; the view's parameter for it is
                                                ' written only when it exists and is not read-only.
                                                Dim targetParam As Parameter = myView.Parameter(CType(targetParam_id, BuiltInParameter))
                                                If targetParam IsNot Nothing AndAlso targetParam.IsReadOnly = False Then
                                                    ' The text is parsed back into the target's storage
                                                    ' type, and text that does not parse leaves the
                                                    ' parameter unchanged. Example: Value "96" writes 96
                                                    ' into an integer parameter, while "Level 1" aimed
                                                    ' at a double parameter is skipped. Targets with
                                                    ' other storage, such as ElementId, are never
                                                    ' written.
                                                    If targetParam.StorageType = StorageType.Double Then
                                                        Dim dblValue As Double
                                                        If Double.TryParse(Value, dblValue) Then
                                                            targetParam.Set(dblValue)
                                                        End If
                                                    Else
                                                        If targetParam.StorageType = StorageType.Integer Then
                                                            Dim intValue As Integer
                                                            If Integer.TryParse(Value, intValue) Then
                                                                targetParam.Set(intValue)
                                                            End If
                                                        Else
                                                            If targetParam.StorageType = StorageType.String Then
                                                                targetParam.Set(Value)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If

                                        '***************** Add CAD Link ****************

                                        ' A view whose drawing is already linked is still
                                        ' counted, gets its own link instance and is cleared
                                        ' of Revit links below.

                                        'Create a new linked file instance
                                        ImportedViewCount += 1

                                        'Build the Options set.
                                        'need to Create a DWG Import Options class for setting ImportOptions.ThisViewOnly = True.
                                        If exportedView.ViewType <> ViewType.DrawingSheet Then

                                            ' Sheet-type exported views get no DWG link here; the
                                            ' summary's note tells the user to link those by hand.
                                            Dim importOptions As New DWGImportOptions()
                                            ' ThisViewOnly makes the DWG appear only in the new
                                            ' view; inverted colour mode and visible-layers-only
                                            ' shape how its content is brought in.
                                            importOptions.ThisViewOnly = True
                                            importOptions.ColorMode = ImportColorMode.Inverted
                                            importOptions.VisibleLayersOnly = True

                                            ' Link the DWG file into the current project
                                            Dim elemId As ElementId = Nothing
                                            ' Link writes the new link's element id into elemId
                                            ' through the ByRef argument; the storage entity is
                                            ' attached only when that id is valid.
                                            doc.Link(exportedView.DrawingFilePath,
                                                              importOptions,
                                                              myView, elemId)
                                            If elemId <> ElementId.InvalidElementId Then
                                                ' if the link succeeds 
                                                Dim viewVersionEntity As New Entity(masterSetDataSchema)
                                                viewVersionEntity.[Set](Of String)("OptionSetCode", optionSet.OptionSet.Code)
                                                viewVersionEntity.[Set](Of String)("SourceViewName", exportedView.ViewName)

                                                ' Tags the link instance with the same code and
                                                ' source view name as its view, so each link can be
                                                ' tied to its option set and exported view.
                                                doc.GetElement(elemId).SetEntity(viewVersionEntity)
                                            End If
                                            LinkedViewCount += 1
                                        End If

                                        'Hide all Links in View
                                        Dim linksToHide As List(Of ElementId) = New List(Of ElementId)()
                                        ' Only Revit model link types are collected, so the DWG
                                        ' just linked stays visible. Types that cannot be hidden
                                        ' in this view are left alone, and HideElements is skipped
                                        ' entirely when none qualify.
                                        For Each rType As RevitLinkType In linkCollector
                                            If rType.CanBeHidden(myView) Then
                                                linksToHide.Add(rType.Id)
                                            End If
                                        Next

                                        If linksToHide.Count > 0 Then
                                            myView.HideElements(linksToHide)
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    Next

                    ' Commit applies every view, entity, parameter value and link at once; the
                    ' summary appears only after it succeeds.
                    t.Commit()

                End Using
                Dim dlg = New Autodesk.Revit.UI.TaskDialog("Create Solved CAD Link Views")
                ' For example, with 5 views checked, 1 blocked by an existing view, and 1 of the
                ' rest a sheet, this reads "4 of 5 selected Views Created" and "3 of 5 CAD Links
                ' Imported".
                dlg.MainInstruction = CStr(ImportedViewCount) & " of " & CStr(viewsToCreateCount) & " selected Views Created" & vbCrLf & CStr(LinkedViewCount) & " of " & CStr(viewsToCreateCount) & " CAD Links Imported"
                dlg.MainContent = "Note: CAD Links for Sheet based Views (i.e., Schedules) must be imported manually."
                dlg.MainIcon = Autodesk.Revit.UI.TaskDialogIcon.TaskDialogIconInformation
                dlg.CommonButtons = Autodesk.Revit.UI.TaskDialogCommonButtons.Ok
                dlg.Show()
            End If

            Return Result.Succeeded
        End Function
    End Class


    ''' <summary>
    ''' An external command that only hosts the link manager dialog; it opens no transaction of its
    ''' own and passes the document to the dialog.
    ''' </summary>
    <Transaction(TransactionMode.Manual)> _
    <Regeneration(RegenerationOption.Manual)> _
    Public Class LinkManager
        Implements Autodesk.Revit.UI.IExternalCommand

        Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

            '
            ' Get the application and document objects.
            '
            Dim optApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
            Dim uiDoc As UIDocument = commandData.Application.ActiveUIDocument
            Dim uiApp As UIApplication = uiDoc.Application
            Dim doc As Document = uiDoc.Document

            ' An unsaved document has an empty PathName, so the dialog is then not opened at all,
            ' and the command still returns Succeeded.
            If Not String.IsNullOrEmpty(doc.PathName) Then
                ' Get current viewing data for user input: Project Dir and View.
                Dim myLinkManagerDialog As New Views.LinkManager(doc)
                ' Same owner setup as the first command, keeping the dialog modal over Revit's
                ' main window.
                Dim wih3 As New Interop.WindowInteropHelper(myLinkManagerDialog)
                wih3.Owner = uiApp.MainWindowHandle
                myLinkManagerDialog.ShowDialog()
            End If
            Return Result.Succeeded
        End Function
    End Class
End Namespace
