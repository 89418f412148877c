' An external event handler that runs the batch option browser window's requests in Revit's API
' context. Execute branches on the public request field and uses SelElems, BatchOptionGuid and the
' window's selected option as inputs. It changes the model inside transactions and then rebuilds
' the window's option list through RefreshAll. Include and exclude requests keep the batch
' option's GUID in a "GUIDS" list held in an extensible storage entity on each picked element,
' under the schema passed in. Whatever the request, Execute ends by clearing the window's prompt
' and its WaitingForRevit flag, and this also happens after an exception has been reported.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports System.Windows

Public Class BatchOptionBrowserHandler
    Implements IExternalEventHandler

    ''' <summary>
    ''' Execute reads this value when Revit runs the handler, not when the event is raised. A change
    ''' made in between therefore decides which branch runs.
    ''' </summary>
    Public request As BatchOptionBrowserRequest
    ''' <summary>
    ''' Every call to Execute writes to this window at the end, so it must be set before any request
    ''' is handled.
    ''' </summary>
    Public vBatchOptionBrowser As Views.BatchOptionBrowser
    ''' <summary>
    ''' The elements that SelectElements and ShowElements act on. AddExcludeInclude and
    ''' RemoveExcludeInclude replace it with the user's new picks.
    ''' </summary>
    Public SelElems As List(Of Element)
    ''' <summary>
    ''' The batch option GUID that the include and exclude requests add to, or remove from, each
    ''' element's entity.
    ''' </summary>
    Public BatchOptionGuid As System.Guid

    Public Sub Execute(ByVal app As UIApplication) Implements IExternalEventHandler.Execute
        Try
            Dim uidoc As UIDocument = app.ActiveUIDocument
            Dim doc As Document = uidoc.Document

            If request = BatchOptionBrowserRequest.Refresh Then
                RefreshAll(doc)

            ElseIf request = BatchOptionBrowserRequest.SelectElements Then
                ' Elements deleted since the list was built fail IsValidObject and are skipped, so
                ' only live ids reach Revit.
                Dim ElemIds As New List(Of ElementId)
                For Each E As Element In SelElems
                    If E.IsValidObject Then ElemIds.Add(E.Id)
                Next
                ' This replaces the current selection with the valid ids rather than adding to it.
                uidoc.Selection.SetElementIds(ElemIds)

            ElseIf request = BatchOptionBrowserRequest.ShowElements Then
                Dim ElemIds As New List(Of ElementId)
                For Each E As Element In SelElems
                    If E.IsValidObject Then ElemIds.Add(E.Id)
                Next
                uidoc.ShowElements(ElemIds)

            ElseIf request = BatchOptionBrowserRequest.ExcludeObjects Then
                ' The same routine serves both lists; the schema argument alone decides which
                ' entity is written.
                AddExcludeInclude(uidoc, MySchemas.ExcludeBatchOptionsSchema, "exclusion")

            ElseIf request = BatchOptionBrowserRequest.IncludeObjects Then
                AddExcludeInclude(uidoc, MySchemas.IncludeBatchOptionsSchema, "inclusion")

            ElseIf request = BatchOptionBrowserRequest.RemoveExcludeObjects Then
                RemoveExcludeInclude(uidoc, MySchemas.ExcludeBatchOptionsSchema, "exclusion")

            ElseIf request = BatchOptionBrowserRequest.RemoveIncludeObjects Then
                RemoveExcludeInclude(uidoc, MySchemas.IncludeBatchOptionsSchema, "inclusion")

            ElseIf request = BatchOptionBrowserRequest.AddPropertyOption Then
                ' This inner Try swallows only a cancelled pick. In that case
                ' nothing is added, no refresh runs, and no message appears.
                Try
                    'Create a object sample
                    Dim ObjectRef As Reference
                    ' The prompt shows in the window while the pick runs. A cancelled pick leaves
                    ' it in place until the cleanup at the end of Execute clears it.
                    vBatchOptionBrowser.ErrorMessage = "Select Sample Object :"
                    ObjectRef = uidoc.Selection.PickObject(ObjectType.Element, New SelObjectOptionFilter(), "Select Sample Object")
                    vBatchOptionBrowser.ErrorMessage = ""
                    Dim Elem As Element = doc.GetElement(ObjectRef)

                    ' Create new batch property option
                    Dim EditOpt As New Models.BatchPropertyOpt
                    ' A fresh GUID identifies the new option, so it cannot clash with an existing
                    ' one.
                    EditOpt.Id = Guid.NewGuid
                    EditOpt.PropertyOpt = New Models.PropertyOpt(Elem)
                    EditOpt.PropertyOpt.PrepareForEdit(doc)

                    Dim vEditBatchPropertyOpt As New Views.EditBatchPropertyOpt()
                    vEditBatchPropertyOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
                    vEditBatchPropertyOpt.EditOpt = EditOpt

                    ' ShowDialog returns a nullable Boolean. Only True saves; False or Nothing
                    ' skip the transaction.
                    Dim Res As Boolean? = vEditBatchPropertyOpt.ShowDialog()

                    If Res = True Then
                        Using t As New Transaction(doc, "Add Property Option")
                            t.Start()
                            OptionTools.AddBatchPropertyOption(doc, vEditBatchPropertyOpt.EditOpt)
                            t.Commit()
                        End Using
                    End If
                    ' The list is rebuilt whether or not the dialog was accepted.
                    RefreshAll(doc)
                Catch ex As Autodesk.Revit.Exceptions.OperationCanceledException
                End Try

            ElseIf request = BatchOptionBrowserRequest.EditPropertyOption Then
                ' The stored option is loaded again from the document by the id of the row
                ' selected in the window.
                Dim EditOpt As Models.BatchPropertyOpt = OptionTools.GetBatchPropertyOption(doc, vBatchOptionBrowser.SelBatchPropertyOption.Id)
                Dim vEditBatchPropertyOpt As New Views.EditBatchPropertyOpt()
                vEditBatchPropertyOpt.doc = doc
                vEditBatchPropertyOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
                vEditBatchPropertyOpt.EditOpt = EditOpt
                Dim collector As New FilteredElementCollector(doc)
                ' The first non-type instance of the option's category becomes the sample element
                ' the dialog edits against.
                Dim elems As List(Of Element) = collector.OfCategoryId(EditOpt.CategoryId).WhereElementIsNotElementType.ToElements
                If elems.Count > 0 Then
                    Dim elem As Element = elems(0)
                    vEditBatchPropertyOpt.EditOpt.PropertyOpt.Elem = elem
                    vEditBatchPropertyOpt.EditOpt.PrepareForEdit(doc)

                    Dim Res As Boolean? = vEditBatchPropertyOpt.ShowDialog()
                    If Res = True Then
                        Using t As New Transaction(doc, "Edit Property Option")
                            t.Start()
                            ' An edit is stored as a delete followed by an add inside one
                            ' transaction, so both take effect or neither does. The delete passes
                            ' False here, while the delete request below passes True.
                            OptionTools.DeleteBatchPropertyOption(doc, vEditBatchPropertyOpt.EditOpt, False)
                            OptionTools.AddBatchPropertyOption(doc, vEditBatchPropertyOpt.EditOpt)
                            t.Commit()
                        End Using
                    End If
                Else
                    ' CategoryName stays Nothing when GetCategory finds no category for the id.
                    Dim CategoryName As String
                    Dim cat As Category = Category.GetCategory(doc, EditOpt.CategoryId)
                    If Not cat Is Nothing Then CategoryName = cat.Name
                    If CategoryName Is Nothing Then
                        ' The fallback casts the raw id to BuiltInCategory and prints its enum
                        ' name. An integer that is not a defined member prints as the number
                        ' itself.
                        Dim BuiltInCat As Autodesk.Revit.DB.BuiltInCategory = EditOpt.CategoryId.IntegerValue
                        MsgBox("No objects of category '" & BuiltInCat.ToString & "' found in project.")
                    Else
                        MsgBox("No objects of category '" & CategoryName & "' found in project.")
                    End If
                End If
                ' The list is rebuilt whether or not objects of the category were found.
                RefreshAll(doc)

            ElseIf request = BatchOptionBrowserRequest.DeletePropertyOption Then
                Using t As New Transaction(doc, "Delete Property Option")
                    t.Start()
                    OptionTools.DeleteBatchPropertyOption(doc, vBatchOptionBrowser.SelBatchPropertyOption, True)
                    t.Commit()
                End Using
                RefreshAll(doc)

            End If

        Catch ex As Exception
            ' Any failure is reported and then falls through to the cleanup below, so the window
            ' is never left waiting.
            MsgBox(ex.Message)
        End Try

        vBatchOptionBrowser.ErrorMessage = ""
        vBatchOptionBrowser.WaitingForRevit = False
    End Sub

    ''' <summary>
    ''' Replaces the window's option list with the options read from the document, then prepares
    ''' each one for display. An option is flagged HasErrors when any condition's rule fails
    ''' validation against the LotSpec XML.
    ''' </summary>
    Private Sub RefreshAll(ByVal doc As Document)
        ' The XML is parsed once and shared by every rule check in the loop.
        Dim xDoc As Xml.Linq.XDocument = Common.LotSpecXml.GetXdoc(vBatchOptionBrowser.lspecFile)

        ' A new collection is assigned instead of updating the old one, so the window binds to a
        ' fresh list.
        vBatchOptionBrowser.BatchPropertyOptions = New System.Collections.ObjectModel.ObservableCollection(Of Models.BatchPropertyOpt)(OptionTools.GetBatchPropertyOptions(doc))
        For Each bpo As Models.BatchPropertyOpt In vBatchOptionBrowser.BatchPropertyOptions
            bpo.PropertyOpt.PrepareForEdit(doc)
            bpo.GetAffectedElements(doc, True)
            For Each filt As Models.BatchPropertyOptFilter In bpo.Filters
                filt.PrepareForEdit(doc)
            Next
            ' check for "invalid parameter option" or "invalid rule"
            Try
                ' The first invalid rule marks the option and stops checking its other conditions.
                For Each c As Models.PropertyOptCond In bpo.PropertyOpt.Conditions
                    Dim OptRule As New Common.Models.OptRule(xDoc, c.Rule)
                    Dim InvalidPart As Common.Models.RulePart = OptRule.ValidRule(xDoc)
                    If Not InvalidPart Is Nothing Then
                        bpo.HasErrors = True
                        Exit For
                    End If
                Next
            Catch ex As Exception
                ' A failure while parsing or validating a rule also marks the option, so one bad
                ' rule cannot stop the rest of the list from loading.
                bpo.HasErrors = True
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Has the user pick elements, then adds BatchOptionGuid to each element's GUID list under the
    ''' given schema, all in one transaction.
    ''' </summary>
    Private Sub AddExcludeInclude(ByVal uidoc As UIDocument, ByVal schem As Schema, ByVal varPrompt As String)
        Dim doc As Document = uidoc.Document
        vBatchOptionBrowser.ErrorMessage = "Select Object(s) :"

        SelElems = New List(Of Element)
        SelElems = UserInput.SelectElems(uidoc, Nothing, "Select Object(s) to add Batch Option " & varPrompt, True)

        ' When nothing is picked, the method returns before any transaction, message or refresh.
        ' The prompt is cleared later by Execute.
        If SelElems Is Nothing Then Return
        If SelElems.Count <= 0 Then Return

        Using t As New Transaction(doc, "Add Batch Option " & varPrompt)
            t.Start()

            For Each e As Element In SelElems
                Dim oEntity As Entity = e.GetEntity(schem)
                Dim GuList As IList(Of System.Guid)
                ' An element that already has an entity keeps its list. Otherwise a new entity
                ' with an empty list is started.
                If oEntity.IsValid Then
                    GuList = oEntity.Get(Of IList(Of System.Guid))("GUIDS")
                Else
                    oEntity = New Entity(schem)
                    GuList = New List(Of System.Guid)()
                End If

                ' The GUID is added only when it is missing, so each element holds it at most once
                ' and elements that already have it are not written.
                Dim FoundGuid As Boolean = False
                For Each oGuid As System.Guid In GuList
                    If oGuid = BatchOptionGuid Then
                        FoundGuid = True
                        Exit For
                    End If
                Next
                If Not FoundGuid Then
                    GuList.Add(BatchOptionGuid)
                    ' Changes to the entity only reach the element when SetEntity writes it back.
                    oEntity.Set(Of IList(Of System.Guid))("GUIDS", GuList)
                    e.SetEntity(oEntity)
                End If
            Next

            t.Commit()
        End Using

        ' The count is all picked elements, including those that already held the GUID. For
        ' example, picking 5 elements where 2 already had it still reports 5.
        MessageBox.Show("Batch Option " & varPrompt & " added to (" & SelElems.Count & ") objects.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)

        RefreshAll(doc)
    End Sub

    ''' <summary>
    ''' Uses the same pick flow as AddExcludeInclude. Removing the GUID from each element is left to
    ''' OptionTools.RemoveException, all in one transaction.
    ''' </summary>
    Private Sub RemoveExcludeInclude(ByVal uidoc As UIDocument, ByVal schem As Schema, ByVal varPrompt As String)
        Dim doc As Document = uidoc.Document
        vBatchOptionBrowser.ErrorMessage = "Select Object(s) :"

        SelElems = New List(Of Element)
        SelElems = UserInput.SelectElems(uidoc, Nothing, "Select Object(s) to remove Batch Option " & varPrompt, True)

        If SelElems Is Nothing Then Return
        If SelElems.Count <= 0 Then Return

        Using t As New Transaction(doc, "Remove Batch Option Exception" & varPrompt)
            t.Start()
            For Each e As Element In SelElems
                OptionTools.RemoveException(e, BatchOptionGuid, schem)
            Next
            t.Commit()
        End Using

        MessageBox.Show("Batch Option " & varPrompt & " removed from (" & SelElems.Count & ") objects.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)

        RefreshAll(doc)
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function
End Class
