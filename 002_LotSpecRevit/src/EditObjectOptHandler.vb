' Runs requests from the object option editor window: refresh labels, save, close, save-and-close,
' and picking another object. Picking first resolves unsaved edits, then hides the window while
' the user picks. It loads an edited copy and an original copy of the picked object's option,
' shows the window again and rebuilds labels. Saving writes the option inside an assimilated
' TransactionGroup, so it becomes one undo step, then reloads the original. WaitingForRevit is
' cleared at the end whenever the window reference is set.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports System.Windows

Public Class EditObjectOptHandler
    Implements IExternalEventHandler
    ''' <summary>
    ''' Execute reads this when Revit runs the handler and uses it to choose a branch.
    ''' </summary>
    Public request As EditObjectOptRequest

    Public Sub Execute(ByVal app As UIApplication) Implements IExternalEventHandler.Execute
        Dim uidoc As UIDocument = app.ActiveUIDocument
        Dim doc As Document = uidoc.Document
        Dim EditOpt As Models.ObjectOpt

        If request = EditObjectOptRequest.RefreshLabels Then
            EditOpt = ExtApp.thisApp.EditObjectOpt.EditOpt
            RefreshLabels(doc, EditOpt)

        ElseIf request = EditObjectOptRequest.Save Then
            SaveOption(uidoc)

        ElseIf request = EditObjectOptRequest.Close Then
            ExtApp.thisApp.EditObjectOpt.WaitingForRevit = False
            ExtApp.thisApp.EditObjectOpt.Close()

        ElseIf request = EditObjectOptRequest.SaveAndClose Then
            SaveOption(uidoc)
            ExtApp.thisApp.EditObjectOpt.WaitingForRevit = False
            ExtApp.thisApp.EditObjectOpt.Close()

        ElseIf request = EditObjectOptRequest.PickAnotherObjectOpt Then
            Dim V As Views.EditObjectOpt = ExtApp.thisApp.EditObjectOpt
            ' The brackets are needed because Continue is a Visual Basic keyword.
            Dim [Continue] As Boolean = True

            ' There are three cases. Dirty and valid asks whether to save, where Yes saves first
            ' and either answer continues. Dirty and invalid asks whether to discard, where No
            ' cancels the pick. Clean goes straight to picking.
            If V.IsDirty Then
                If V.IsValid Then
                    Dim res As MessageBoxResult = MessageBox.Show("Save changes to Object Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question)
                    If res = System.Windows.MessageBoxResult.Yes Then SaveOption(uidoc)
                Else
                    Dim res As MessageBoxResult = MessageBox.Show("Discard changes to Object Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question)
                    If res = MessageBoxResult.No Then [Continue] = False
                End If
            End If

            If [Continue] Then
                V.Visibility = System.Windows.Visibility.Collapsed ' hide form

                Dim ObjectRef As Reference
                Try
                    Dim selObjOptionFilter As ISelectionFilter = New SelObjectOptionFilter()

                    ObjectRef = uidoc.Selection.PickObject(ObjectType.Element, selObjOptionFilter, "Select Object to Add/Edit Object Option")
                    Dim Elem As Element = doc.GetElement(ObjectRef)

                    ' The picked element becomes the only selection, and the view is redrawn so it
                    ' shows.
                    Dim EList As New List(Of ElementId)
                    EList.Add(Elem.Id)
                    uidoc.Selection.SetElementIds(EList)
                    uidoc.RefreshActiveView()

                    V.ActiveView = doc.ActiveView

                    ' The edited and original copies come from separate GetObjectOption calls, and
                    ' each gets the picked element added to its Elems.
                    V.EditOpt = OptionTools.GetObjectOption(Elem)
                    V.EditOpt.Elems.Add(Elem)

                    V.OriginalOpt = OptionTools.GetObjectOption(V.EditOpt.Elem)
                    V.OriginalOpt.Elems.Add(Elem)

                    ' The count shown in the window comes from the edited copy's Elems.
                    V.SelElemCount = V.EditOpt.Elems.Count

                Catch ex As Exception
                    ' Any failure, a cancelled pick included, is shown in a message box. The
                    ' window then reappears and labels are refreshed for whatever option EditOpt
                    ' still holds, which is the earlier one after a cancelled pick.
                    MsgBox(ex.Message)
                End Try

                V.Visibility = System.Windows.Visibility.Visible ' show form

                RefreshLabels(doc, V.EditOpt)

            End If

        End If

        If Not ExtApp.thisApp.EditObjectOpt Is Nothing Then _
            ExtApp.thisApp.EditObjectOpt.WaitingForRevit = False

    End Sub

    ''' <summary>
    ''' Writes the edited option, then reloads it from its element as the window's new original.
    ''' When the element is not the active view, it also reselects the edited elements and refreshes
    ''' labels.
    ''' </summary>
    Private Sub SaveOption(ByVal uidoc As UIDocument)
        Dim doc As Document = uidoc.Document
        Dim schem As Schema = MySchemas.ObjectOptionSchema()
        Dim oEditOpt As Models.ObjectOpt = ExtApp.thisApp.EditObjectOpt.EditOpt

        Using t1 As New TransactionGroup(doc, "Save Object Option")
            t1.Start()

            OptionTools.SaveObjectOptions(doc, oEditOpt)
            ExtApp.thisApp.EditObjectOpt.OriginalOpt = OptionTools.GetObjectOption(oEditOpt.Elem)

            ' Ids are compared by IntegerValue. An option on the active view itself skips
            ' selection and labels.
            If oEditOpt.Elem.Id.IntegerValue <> doc.ActiveView.Id.IntegerValue Then
                Dim ElemIds As New List(Of ElementId)
                For Each E As Element In oEditOpt.Elems
                    If E.IsValidObject Then ElemIds.Add(E.Id)
                Next
                uidoc.Selection.SetElementIds(ElemIds)
                RefreshLabels(doc, oEditOpt)
            End If

            ' Assimilate merges the group's transactions into one undo entry named after the
            ' group.
            t1.Assimilate()

        End Using ' t1 'transaction group  
    End Sub

    ''' <summary>
    ''' Clears every object option label in the active view, then adds labels for this option only.
    ''' Nothing happens when the option's element is the active view.
    ''' </summary>
    Private Sub RefreshLabels(ByVal doc As Document, ByVal EditOpt As Models.ObjectOpt)

        If EditOpt.Elem.Id.IntegerValue <> doc.ActiveView.Id.IntegerValue Then
            Dim lspecFile As String = LotSpecDefaults.GetLotSpecXML(doc)
            Dim ProjSettings As Common.Models.ProjectSettings = Common.LotSpecXml.GetProjectSettings(lspecFile)

            Dim oEditOpts As New List(Of Models.ObjectOpt)
            oEditOpts.Add(EditOpt)
            Using t As New Transaction(doc, "Refresh Option Labels")
                t.Start()
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.ObjectOptionLabelSchema, doc.ActiveView)
                OptionLabelTools.AddObjectOptionLabels(doc, oEditOpts)
                t.Commit()
            End Using
        End If

    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function

End Class
