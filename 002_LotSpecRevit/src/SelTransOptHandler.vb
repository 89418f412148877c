' Runs transform option pad requests inside Revit's API context as an external event handler. The
' request field, set before the event is raised, chooses what Execute does. It can reselect after
' a selection change, remove the selected option and move its elements to another option, or open
' the edit dialog. All three share the pad's state through ExtApp.thisApp.SelTransformOpt, and
' each run ends by clearing the pad's WaitingForRevit flag. Option labels in the active view are
' redrawn for a single option.
Imports LotSpec.Revit
Imports System.Windows
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views

Namespace Global.LotSpec.Revit
Public Class SelTransOptHandler
    Implements IExternalEventHandler


    Public request As SelTransOptRequest
    ''' <summary>
    ''' Schema of the per-element transform option data. Removing an option deletes this entity from
    ''' each of its elements.
    ''' </summary>
    Private schem = MySchemas.TransformOptionSchema

    Public Sub Execute(app As Autodesk.Revit.UI.UIApplication) Implements IExternalEventHandler.Execute
        Dim uidoc As UIDocument = app.ActiveUIDocument
        Dim doc As Document = uidoc.Document
        Dim curOpt As TransformOpt
        If request = SelTransOptRequest.SelChanged Then
            ' Assimilate merges the inner transactions into one undo entry named after the group.
            Using t As New TransactionGroup(doc, "Select Transform Option")
                t.Start()
                ' The selected option is read after RefreshSelection, which may replace
                ' pad.SelOpt. Labels are drawn for the option read there.
                ' RefreshSelection returns False after closing the pad when no options remain, so
                ' the labels are left as they are.
                If RefreshSelection(uidoc) Then
                    curOpt = ExtApp.thisApp.SelTransformOpt.SelOpt
                    RefreshLabels(doc, curOpt)
                End If
                t.Assimilate()
            End Using
        ElseIf request = SelTransOptRequest.RemoveOpt Then
            Dim delOpt As TransformOpt = ExtApp.thisApp.SelTransformOpt.SelOpt
            Using t As New TransactionGroup(doc, "Remove Transform Option")
                t.Start()
                Using tran As New Transaction(uidoc.Document, "Remove Transform Option")
                    tran.Start()
                    For Each elem In delOpt.Elems
                        ' DeleteEntity is only called on elements that actually carry an entity of
                        ' this schema.
                        If elem.GetEntity(schem).IsValid Then
                            elem.DeleteEntity(schem)
                        End If
                    Next
                    tran.Commit()
                End Using

                Dim opts = ExtApp.thisApp.SelTransformOpt.Opts
                ' Another option whose first condition has an empty rule takes the removed option's
                ' elements. The first such option is used. If there is none, a new option is
                ' created for them.
                Dim NewOpts = opts.Where(Function(TmpOpt) TmpOpt IsNot delOpt AndAlso TmpOpt.Conditions.Count > 0 AndAlso String.IsNullOrEmpty(TmpOpt.Conditions(0).Rule)).ToList
                Dim NewOpt As TransformOpt
                If NewOpts.Count > 0 Then
                    NewOpt = NewOpts.Item(0)
                    For Each elem In delOpt.Elems
                        NewOpt.Elems.Add(elem)
                    Next
                Else
                    NewOpt = New TransformOpt
                    NewOpt.Elem = delOpt.Elem
                    ' The new option gets its own collection copied from the removed option's
                    ' elements, and takes the removed option's Elem as its element.
                    NewOpt.Elems = New ObjectModel.ObservableCollection(Of Element)(delOpt.Elems.ToList)
                    ExtApp.thisApp.SelTransformOpt.Opts.Add(NewOpt)
                End If

                Dim DelCat As TransformOpt = delOpt
                ' The replacement becomes the pad's selected option before the removed one leaves
                ' the list.
                ExtApp.thisApp.SelTransformOpt.SelOpt = NewOpt
                ExtApp.thisApp.SelTransformOpt.Opts.Remove(delOpt)

                Dim selections As New List(Of ElementId)
                For Each elem In NewOpt.Elems
                    ' Elements that are no longer valid objects are left out of the selection.
                    If elem.IsValidObject Then
                        selections.Add(elem.Id)
                    End If
                Next
                uidoc.Selection.SetElementIds(selections)

                RefreshLabels(doc, NewOpt)
                t.Assimilate()
            End Using
        ElseIf request = SelTransOptRequest.ShowEditDialog Then
            Dim selOpt As TransformOpt = ExtApp.thisApp.SelTransformOpt.SelOpt
            ExtApp.thisApp.ShowEditTransOptDialog(app, selOpt)
            ' WaitingForRevit is cleared before Close, and again below only if the pad is still
            ' present.
            ExtApp.thisApp.SelTransformOpt.WaitingForRevit = False
            ExtApp.thisApp.SelTransformOpt.Close()
        End If
        ' The flag is cleared after every request, including a value that matches no branch.
        If ExtApp.thisApp.SelTransformOpt IsNot Nothing Then
            ExtApp.thisApp.SelTransformOpt.WaitingForRevit = False
        End If
    End Sub

    ''' <summary>
    ''' Deletes all option labels of the transform option label schema from the active view, then
    ''' adds labels only for the given option. This runs in its own transaction, so callers must not
    ''' have another transaction open; an open transaction group is fine.
    ''' </summary>
    Private Sub RefreshLabels(ByVal doc As Document, ByVal SelOpt As TransformOpt)
        Dim Opts As New List(Of TransformOpt)
        Opts.Add(SelOpt)
        Using tran As New Transaction(doc, "Refresh Option Labels")
            tran.Start()
            OptionLabelTools.DeleteOptionLabels(doc, MySchemas.TransformOptionLabelSchema, doc.ActiveView)
            OptionLabelTools.AddTransformOptionLabels(doc, Opts)
            tran.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Prunes the pad's options and selects the chosen option's elements in Revit. An element is
    ''' dropped when it is no longer valid or has no Location, and an option is dropped once it has
    ''' no elements left. If nothing remains, it closes the pad and returns False. Otherwise it
    ''' updates the total element count, falls back to the first option if the selected one was
    ''' emptied, and returns True.
    ''' </summary>
    Private Function RefreshSelection(ByVal uidoc As UIDocument) As Boolean
        Dim pad As Views.SelTransformOpt = ExtApp.thisApp.SelTransformOpt
        Dim Opts = pad.Opts
        Dim SelOpt = pad.SelOpt
        'Drop elements that are no longer valid and options left without elements.
        Dim BadOpts As New List(Of ObjectOptBase)
        For Each Opt In Opts
            Dim BadElems As New List(Of Element)
            For Each selelem In Opt.Elems
                If selelem.IsValidObject = False OrElse selelem.Location Is Nothing Then
                    BadElems.Add(selelem)
                End If
            Next
            For Each BadElem In BadElems
                Opt.Elems.Remove(BadElem)
            Next
            If Opt.Elems.Count < 1 Then
                BadOpts.Add(Opt)
            End If
        Next
        For Each BadOpt In BadOpts
            Opts.Remove(BadOpt)
        Next
        If Opts.Count > 0 Then
            Dim ct As Integer = 0
            For Each Opt In Opts
                ct += Opt.Elems.Count
            Next
            pad.SelElemCount = ct
        Else
            pad.Close()
            Return False
        End If
        ' For example, a selected option whose two elements were both deleted was removed from
        ' Opts above, so Opts.Item(0) becomes the selection.
        If SelOpt.Elems.Count < 1 Then
            SelOpt = Opts.Item(0)
            pad.SelOpt = SelOpt
        End If
        Dim selections As New List(Of ElementId)
        For Each elem In SelOpt.Elems
            selections.Add(elem.Id)
        Next
        uidoc.Selection.SetElementIds(selections)
        uidoc.RefreshActiveView()
        Return True
    End Function

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function

End Class
End Namespace
