' Records a wall's location curve and flags it horizontal when its endpoints share Y, or vertical
' when they share X.
Imports Autodesk.Revit

Namespace Models
Public Class WallModel
	Public wall As DB.Wall
	Public curve As DB.Curve
	Public IsHorz As Boolean
	Public IsVert As Boolean

	Public Sub New(ByVal w As DB.Wall)
		wall = w

		Dim lc As DB.LocationCurve = CType(w.Location, DB.LocationCurve)
		curve = lc.Curve
		Dim ptTest1 = curve.GetEndPoint(0)
		Dim ptTest2 = curve.GetEndPoint(1)

		' A zero-length curve matches on both axes but is flagged horizontal only, since the
		' method returns early.
		Dim testOrigin = New DB.XYZ(0, ptTest1.Y, 0)
		Dim testEnd = New DB.XYZ(0, ptTest2.Y, 0)

		If testOrigin.IsAlmostEqualTo(testEnd) Then
			IsHorz = True
			Return
		End If

		testOrigin = New DB.XYZ(ptTest1.X, 0, 0)
		testEnd = New DB.XYZ(ptTest2.X, 0, 0)

		If testOrigin.IsAlmostEqualTo(testEnd) Then
			IsVert = True
		End If
	End Sub

End Class
End Namespace
