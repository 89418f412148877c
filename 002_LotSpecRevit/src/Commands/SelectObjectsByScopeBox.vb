' Selects in the UI every element that lies wholly inside one or more picked scope boxes, plus the
' reference planes tied to each box. The candidate views are all non-template plan and 3D views
' that carry no entity of the master set view schema. Each scope box is measured against each of
' those views, and the elements found are gathered into one id list with duplicates removed. That
' list replaces the current selection at the end. Cancelling the pick or any other outer error
' returns Cancelled.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports LotSpec_Common.Constants

Namespace Commands
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class SelectObjectsByScopeBox
    Implements IExternalCommand
    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute

        Dim uiapp As UIApplication = commandData.Application
        Dim doc As Document = commandData.Application.ActiveUIDocument.Document
        Dim uidoc As UIDocument = New UIDocument(doc)
        Dim scopeBoxElemList As List(Of Element) = New List(Of Element)
        Dim listSetViewElem As List(Of View)
        Dim listSetView As List(Of View)

        Dim myScopeBoxSchema As Schema = MySchemas.MasterSetViewSchema
        Try
            'Selection Filter for Scope Box
            Dim scopeFilt = New SelScopeBoxFilter
            ' Several scope boxes can be picked at once; pressing Esc throws and lands in the
            ' outer catch.
            Dim pickedScopes = uidoc.Selection.PickObjects(ObjectType.Element, scopeFilt, "Select Scope Box")
            For Each scope In pickedScopes
                Dim elm As Element = doc.GetElement(scope)

                scopeBoxElemList.Add(elm)
            Next

            Dim setViewList As New List(Of ElementId)
            listSetView = New List(Of View)

            'Collection set views
            'Use OR Logical filter
            Dim viewPlansFilter As ElementClassFilter = New ElementClassFilter(GetType(ViewPlan))
            Dim view3dFilter As ElementClassFilter = New ElementClassFilter(GetType(View3D))
            Dim multiCatFilter As LogicalOrFilter = New LogicalOrFilter(viewPlansFilter, view3dFilter)

            Dim multiCatFilteredElem = New FilteredElementCollector(doc)
            multiCatFilteredElem.WherePasses(multiCatFilter)

            ' Views whose schema entity is valid are excluded, so only views without that stored
            ' data are searched.
            listSetViewElem = multiCatFilteredElem.Select(Function(v) DirectCast(v, View)).Where(Function(v) Not v.IsTemplate AndAlso Not v.GetEntity(myScopeBoxSchema).IsValid).ToList

            ' Each candidate view is made active in turn, then the view that was active before the
            ' loop is restored, so the user ends on the view they started from.
            Dim saveView = doc.ActiveView
            For Each setView In listSetViewElem
                uiapp.ActiveUIDocument.ActiveView = setView
            Next
            uiapp.ActiveUIDocument.ActiveView = saveView

            For Each selectedScopeBox In scopeBoxElemList

                'Get scopeBox instance
                Dim boxInstance As Element = doc.GetElement(selectedScopeBox.Id)

                'Get all elements that at least partially or totally inside of scopebox
                For Each setView In listSetViewElem
                    ' A failure in one view abandons only that view's elements; the loop moves on
                    ' to the next view.
                    Try
                        ' The scope box extents are taken per view; a view that yields no box for
                        ' it is skipped.
                        Dim boxBB As BoundingBoxXYZ = selectedScopeBox.BoundingBox(setView)

                        If boxBB Is Nothing Then
                            Continue For
                        End If

                        'Find any non view specific element overlaping scope box
                        Dim cl = New FilteredElementCollector(doc, setView.Id)
                        cl.WhereElementIsNotElementType().ToElements()

                        For Each elem As Element In cl
                            ' Skips nested components, group members, MEP systems, reference
                            ' points, stacked wall members, base points, and cameras.
                            If ProjectTools.GetSuperComponent(elem) Is Nothing AndAlso (elem.Category Is Nothing OrElse Not elem.Category.Id.IntegerValue = BuiltInCategory.OST_Cameras) AndAlso elem.GroupId = ElementId.InvalidElementId AndAlso Not TypeOf elem Is MechanicalSystem AndAlso Not TypeOf elem Is PipingSystem AndAlso Not TypeOf elem Is ElectricalSystem AndAlso Not TypeOf elem Is ReferencePoint AndAlso Not (TypeOf elem Is Wall AndAlso CType(elem, Wall).IsStackedWallMember) AndAlso Not TypeOf elem Is BasePoint Then
                                Dim elemBB As BoundingBoxXYZ = elem.BoundingBox(setView)

                                If Not elemBB Is Nothing Then
                                    ' Containment, not overlap, is tested: the element's box must
                                    ' lie within the scope box on all three axes. For example,
                                    ' with the scope box spanning X 0 to 10, an element spanning X
                                    ' 2 to 12 is left out because 12 exceeds 10.
                                    If elemBB.Min.X >= boxBB.Min.X AndAlso elemBB.Max.X <= boxBB.Max.X AndAlso elemBB.Min.Y >= boxBB.Min.Y AndAlso elemBB.Max.Y <= boxBB.Max.Y AndAlso elemBB.Min.Z >= boxBB.Min.Z AndAlso elemBB.Max.Z <= boxBB.Max.Z Then

                                        Dim completerId As ElementId = elem.Id
                                        ' An element seen in several views or boxes is added once;
                                        ' ids are compared by their integer value.
                                        Dim foundElements = setViewList.Where(Function(tmpElemId) tmpElemId.IntegerValue = completerId.IntegerValue)
                                        If foundElements.Count < 1 Then
                                            setViewList.Add(elem.Id)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                Next

                'Select reference planes in scopebox
                For Each rpelem In OptionTools.GetScopeBoxPlanes(doc, selectedScopeBox.Id)
                    ' These planes come from OptionTools rather than from the bounding box test,
                    ' and they are added without the duplicate check used above.
                    setViewList.Add(rpelem.Id)
                Next
            Next

            ' Replaces whatever was selected before with the gathered ids.
            uidoc.Selection.SetElementIds(setViewList)
        Catch ex As Exception
            Return Result.Cancelled
        End Try

        Return Result.Succeeded

    End Function


End Class
End Namespace
