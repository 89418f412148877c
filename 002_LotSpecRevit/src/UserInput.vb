' Wraps Revit's interactive picking so callers get plain results: SelectElems turns a filtered
' multi-pick, optionally seeded with the current selection, into a list of elements, and PickPoint
' returns one picked point. Both return Nothing when the pick call throws, such as when the user
' cancels, so callers must check for Nothing first.
Imports LotSpec.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection

Namespace Global.LotSpec.Revit
    Public Module UserInput
        Public Function SelectElems(uidoc As UIDocument, selFilter As ISelectionFilter, prompt As String,
                                    IncludePreSel As Boolean) As System.Collections.Generic.List(Of Element)
            Dim doc As Document = uidoc.Document
            Dim selElems As New System.Collections.Generic.List(Of Element)

            Dim selRefsPre As New System.Collections.Generic.List(Of Reference)
            ' Only currently selected elements that have a bounding box in the active view are
            ' carried over as preselected references.
            If IncludePreSel Then
                For Each eid In uidoc.Selection.GetElementIds()
                    Dim elem As Element = doc.GetElement(eid)
                    If elem.BoundingBox(doc.ActiveView) Is Nothing Then Continue For
                    selRefsPre.Add(New Reference(elem))
                Next
            End If

            Dim selRefs As New System.Collections.Generic.List(Of Reference)
            Try
                ' selFilter limits what can be picked and selRefsPre starts out highlighted; the
                ' loop below resolves the returned references back to elements.
                selRefs = CType(uidoc.Selection.PickObjects(ObjectType.Element, selFilter, prompt, selRefsPre), System.Collections.Generic.List(Of Reference))
            Catch ex As Exception
                Return Nothing
            End Try

            For Each selRef In selRefs
                Dim pickedElement As Element
                pickedElement = doc.GetElement(selRef)
                selElems.Add(pickedElement)
            Next

            Return selElems
        End Function

        Public Function PickPoint(uidoc As UIDocument, prompt As String) As XYZ
            Dim doc As Document = uidoc.Document

            Try
                Return uidoc.Selection.PickPoint(prompt)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Module
End Namespace
