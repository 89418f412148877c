' Data holder pairing an XYZ point with six public flags (opening, wall, front, back, left,
' right), each copied unchanged from the constructor's arguments.
Imports Autodesk.Revit.DB
Namespace Models
Public Class AutoDimModel
    Public IsOpening, IsWall, IsFront, IsBack, IsLeft, IsRight As Boolean
    Public xyz As XYZ
    Public Sub New(ByVal _IsOpening As Boolean, ByVal _IsWall As Boolean, ByVal _IsFront As Boolean, ByVal _IsBack As Boolean, ByVal _IsLeft As Boolean, ByVal _IsRight As Boolean, ByVal _xyz As XYZ)
        Me.IsOpening = _IsOpening
        Me.IsWall = _IsWall
        Me.IsFront = _IsFront
        Me.IsBack = _IsBack
        Me.IsLeft = _IsLeft
        Me.IsRight = _IsRight
        Me.xyz = _xyz
    End Sub
End Class
End Namespace
