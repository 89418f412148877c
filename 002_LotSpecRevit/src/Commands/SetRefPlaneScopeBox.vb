' Repeatedly asks the user for a reference plane and then a scope box, and writes the box's id
' into the plane's Scope Box parameter. Each pair is committed in its own transaction, so earlier
' assignments stay when the loop ends. The loop stops only on an exception, which includes
' pressing Esc at either prompt.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection

Namespace Commands
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class SetRefPlaneScopeBox
    Implements IExternalCommand
    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim uidoc As UIDocument = commandData.Application.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        While True
            Try
                'Get User input for reference planes
                Dim refPlaneFilt = New SelReferencePlaneFilter
                Dim pickedPlane = uidoc.Selection.PickObject(ObjectType.Element, refPlaneFilt, "Select Reference Plane")
                Dim refPlaneElem As ReferencePlane = doc.GetElement(pickedPlane)

                Try
                    'Selection Filter for Scope Box
                    Dim scopeFilt = New SelScopeBoxFilter
                    Dim pickedScope = uidoc.Selection.PickObject(ObjectType.Element, scopeFilt, "Select Scope Box")
                    Dim scopeBoxElem As Element = doc.GetElement(pickedScope)

                    Using trnAssign As Transaction = New Transaction(doc, "Assign Scope Box to Reference Plane")
                        trnAssign.Start()

                        ' The parameter is found by its name and the first match is written; if
                        ' the plane has no such parameter, the exception ends the loop.
                        Dim scopeBoxParam = refPlaneElem.GetParameters("Scope Box")
                        scopeBoxParam(0).Set(scopeBoxElem.Id)

                        trnAssign.Commit()
                    End Using
                Catch ex As Exception
                    Exit While
                End Try
            Catch ex As Exception
                Exit While
            End Try
        End While

        ' Reaching here always reports Succeeded, whether the user cancelled or an error occurred.
        Return Result.Succeeded
    End Function
End Class
End Namespace
