' Reads and writes per-element exterior opening dimensioning settings stored in Revit extensible
' storage. Each element holds one entity of the opening schema, whose Conditions field is a list
' of condition-schema entities. Each condition entity names a view and carries side flags,
' dimension-placement flags and a rule string. The loaders turn these entities into
' ExtOpeningAutoDim objects with ExtOpeningAutoDimCond children. The save routine rebuilds the
' entities from those objects inside a single transaction.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Revit.Models

Partial Public Module AutoDimTools

    Public Function GetExtOpeningAutoDims(ByVal doc As Document, Optional ByVal v As View = Nothing) As List(Of ExtOpeningAutoDim)

        Dim sch As Schema = MySchemas.ExtOpeningAutoDimSchema()
        Dim opts As New List(Of ExtOpeningAutoDim)
        Dim fec As FilteredElementCollector
        ' Without a view, every non-type element in the document is scanned; with a view, only the
        ' elements the collector finds in that view are scanned.
        If v Is Nothing Then
            fec = New FilteredElementCollector(doc)
        Else
            fec = New FilteredElementCollector(doc, v.Id)
        End If
        fec.WhereElementIsNotElementType()

        ' Elements without a valid opening entity are skipped, and elements whose loaded condition
        ' list is empty are left out of the result.
        For Each e As Element In fec.Where(Function(x) x.GetEntity(sch).IsValid())
            Dim opt As ExtOpeningAutoDim = GetExtOpeningAutoDim(doc, e)
            If opt.Conditions.Count > 0 Then
                opts.Add(opt)
            End If
        Next

        Return opts

    End Function

    Public Function GetExtOpeningAutoDim(ByVal doc As Document, ByVal elem As Element) As ExtOpeningAutoDim
        Dim sch As Schema = MySchemas.ExtOpeningAutoDimSchema()
        Dim opt As New ExtOpeningAutoDim
        opt.Elem = elem

        If elem.GetEntity(sch).IsValid() Then
            Dim e As Entity = elem.GetEntity(sch)
            opt.Conditions = New Collections.ObjectModel.ObservableCollection(Of ExtOpeningAutoDimCond)

            For Each condEntity As Entity In e.Get(Of IList(Of Entity))("Conditions")
                Dim cond As New ExtOpeningAutoDimCond(opt, "")
                cond.ViewId = condEntity.Get(Of ElementId)("View")

                ' A view id that no longer resolves makes GetElement return Nothing, so reading
                ' Name throws; the catch then discards every condition read so far.
                Try
                    cond.ViewName = doc.GetElement(cond.ViewId).Name
                Catch ex As Exception
                    opt = Nothing
                    Exit For
                End Try

                cond.IsFront = condEntity.Get(Of Boolean)("IsFront")
                cond.IsBack = condEntity.Get(Of Boolean)("IsBack")
                cond.IsLeft = condEntity.Get(Of Boolean)("IsLeft")
                cond.IsRight = condEntity.Get(Of Boolean)("IsRight")
                cond.DimLeft = condEntity.Get(Of Boolean)("DimLeft")
                cond.DimRight = condEntity.Get(Of Boolean)("DimRight")
                cond.DimCenter = condEntity.Get(Of Boolean)("DimCenter")
                cond.Rule = condEntity.Get(Of String)("Rule")
                opt.Conditions.Add(cond)
            Next

        End If
        ' After a failed view lookup, a fresh object holding only the element is returned instead
        ' of a partly filled one.
        If opt Is Nothing Then
            opt = New ExtOpeningAutoDim
            opt.Elem = elem
        End If
        Return opt
    End Function
    Public Sub SaveExtOpeningAutoDims(ByVal doc As Document, ByVal opt As ExtOpeningAutoDim)
        Using t As New Transaction(doc, "Save Exterior Opening Auto Dim")
            t.Start()

            Dim sch As Schema = MySchemas.ExtOpeningAutoDimSchema()
            Dim condSch As Schema = MySchemas.ExtOpeningAutoDimConditionSchema()

            ' Every element in opt.Elems receives the same condition list.
            For Each e As Element In opt.Elems
                ' The old entity is removed first, so when Conditions is empty the element ends up
                ' with no stored settings.
                If e.GetEntity(sch).IsValid() Then
                    e.DeleteEntity(sch)
                End If

                If opt.Conditions.Count > 0 Then
                    Dim condEntities As IList(Of Entity) = New List(Of Entity)
                    For Each cond As ExtOpeningAutoDimCond In opt.Conditions
                        Dim condEntity As New Entity(condSch)
                        ' The stored view id is taken from the selected view, and the rule is
                        ' trimmed before it is stored.
                        condEntity.Set(Of ElementId)("View", cond.SelView.Id)
                        condEntity.Set(Of Boolean)("IsFront", cond.IsFront)
                        condEntity.Set(Of Boolean)("IsBack", cond.IsBack)
                        condEntity.Set(Of Boolean)("IsLeft", cond.IsLeft)
                        condEntity.Set(Of Boolean)("IsRight", cond.IsRight)
                        condEntity.Set(Of Boolean)("DimLeft", cond.DimLeft)
                        condEntity.Set(Of Boolean)("DimRight", cond.DimRight)
                        condEntity.Set(Of Boolean)("DimCenter", cond.DimCenter)
                        condEntity.Set(Of String)("Rule", cond.Rule.Trim())
                        condEntities.Add(New Entity(condEntity))
                    Next

                    Dim optEntity As New Entity(sch)
                    optEntity.Set(Of IList(Of Entity))("Conditions", condEntities)

                    e.SetEntity(optEntity)

                End If

            Next

            ' Commit runs once after all elements are written, so the changes land together as one
            ' undo step.
            t.Commit()
        End Using


    End Sub
End Module
