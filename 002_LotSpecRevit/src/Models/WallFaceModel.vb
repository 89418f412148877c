' Holds a reference together with the Face it resolves to and a second reference; face becomes
' Nothing when the referenced geometry is not a Face.
Imports Autodesk.Revit

Namespace Models
Public Class WallFaceModel
	Public ref As DB.Reference
	Public face As DB.Face
	Public refCore As DB.Reference

	Public Sub New(ByVal doc As DB.Document, ByVal _ref As DB.Reference, ByVal _refCore As DB.Reference)
		ref = _ref
		face = TryCast(doc.GetElement(ref).GetGeometryObjectFromReference(ref), DB.Face)
		refCore = _refCore
	End Sub

End Class
End Namespace
