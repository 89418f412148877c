' Stand-in for the Revit API (RevitAPI.dll): points, boxes, curves, planes, transforms, locations and element transforms.
Imports System.Collections.Generic

Namespace Autodesk.Revit.DB

    Public Class XYZ
        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Shared ReadOnly Property Zero As New XYZ(0, 0, 0)
        Public Shared ReadOnly Property BasisX As New XYZ(1, 0, 0)
        Public Shared ReadOnly Property BasisY As New XYZ(0, 1, 0)
        Public Shared ReadOnly Property BasisZ As New XYZ(0, 0, 1)

        Public Function Add(p As XYZ) As XYZ
            Return New XYZ(X + p.X, Y + p.Y, Z + p.Z)
        End Function

        Public Function Subtract(p As XYZ) As XYZ
            Return New XYZ(X - p.X, Y - p.Y, Z - p.Z)
        End Function

        Public Function Multiply(f As Double) As XYZ
            Return New XYZ(X * f, Y * f, Z * f)
        End Function

        Public Function Divide(f As Double) As XYZ
            Return New XYZ(X / f, Y / f, Z / f)
        End Function

        Public Function Negate() As XYZ
            Return Multiply(-1)
        End Function

        Public Function DotProduct(p As XYZ) As Double
            Return X * p.X + Y * p.Y + Z * p.Z
        End Function

        Public Function CrossProduct(p As XYZ) As XYZ
            Return New XYZ(Y * p.Z - Z * p.Y, Z * p.X - X * p.Z, X * p.Y - Y * p.X)
        End Function

        Public Function GetLength() As Double
            Return Math.Sqrt(DotProduct(Me))
        End Function

        Public Function Normalize() As XYZ
            Dim l = GetLength()
            If l = 0 Then Return New XYZ(0, 0, 0)
            Return Divide(l)
        End Function

        Public Function DistanceTo(p As XYZ) As Double
            Return Subtract(p).GetLength()
        End Function

        Public Function IsAlmostEqualTo(p As XYZ) As Boolean
            Return IsAlmostEqualTo(p, 0.000000001)
        End Function

        Public Function IsAlmostEqualTo(p As XYZ, tolerance As Double) As Boolean
            Return DistanceTo(p) <= tolerance
        End Function

        Public Shared Operator +(a As XYZ, b As XYZ) As XYZ
            Return a.Add(b)
        End Operator

        Public Shared Operator -(a As XYZ, b As XYZ) As XYZ
            Return a.Subtract(b)
        End Operator

        Public Shared Operator -(a As XYZ) As XYZ
            Return a.Negate()
        End Operator

        Public Shared Operator *(a As XYZ, f As Double) As XYZ
            Return a.Multiply(f)
        End Operator

        Public Shared Operator *(f As Double, a As XYZ) As XYZ
            Return a.Multiply(f)
        End Operator

        Public Shared Operator /(a As XYZ, f As Double) As XYZ
            Return a.Divide(f)
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0}, {1}, {2})", X, Y, Z)
        End Function
    End Class

    Public Class UV
        Public Sub New()
        End Sub

        Public Sub New(u As Double, v As Double)
            Me.U = u
            Me.V = v
        End Sub

        Public ReadOnly Property U As Double
        Public ReadOnly Property V As Double
    End Class

    Public Class BoundingBoxXYZ
        Public Property Min As XYZ = XYZ.Zero
        Public Property Max As XYZ = XYZ.Zero

        ''' <summary>The axis-aligned box around this box's corners after t.</summary>
        Friend Function Transformed(t As Transform) As BoundingBoxXYZ
            Dim pts As New List(Of XYZ)
            For Each x In {Min.X, Max.X}
                For Each y In {Min.Y, Max.Y}
                    For Each z In {Min.Z, Max.Z}
                        pts.Add(t.OfPoint(New XYZ(x, y, z)))
                    Next
                Next
            Next
            Return New BoundingBoxXYZ With {
                .Min = New XYZ(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                .Max = New XYZ(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z))}
        End Function
    End Class

    Public Class BoundingBoxUV
        Public Sub New()
        End Sub

        Public Sub New(minU As Double, minV As Double, maxU As Double, maxV As Double)
            Min = New UV(minU, minV)
            Max = New UV(maxU, maxV)
        End Sub

        Public Property Min As UV = New UV()
        Public Property Max As UV = New UV()
    End Class

    Public Class Outline
        Public Sub New(min As XYZ, max As XYZ)
            Me.MinimumPoint = min
            Me.MaximumPoint = max
        End Sub

        Public Property MinimumPoint As XYZ
        Public Property MaximumPoint As XYZ

        Public Function Contains(p As XYZ, tolerance As Double) As Boolean
            Return p.X >= MinimumPoint.X - tolerance AndAlso p.Y >= MinimumPoint.Y - tolerance AndAlso p.Z >= MinimumPoint.Z - tolerance AndAlso
                p.X <= MaximumPoint.X + tolerance AndAlso p.Y <= MaximumPoint.Y + tolerance AndAlso p.Z <= MaximumPoint.Z + tolerance
        End Function

    End Class

    Public Class Transform
        Public Property Origin As XYZ = XYZ.Zero
        Public Property BasisX As XYZ = XYZ.BasisX
        Public Property BasisY As XYZ = XYZ.BasisY
        Public Property BasisZ As XYZ = XYZ.BasisZ

        Public Shared ReadOnly Property Identity As Transform
            Get
                Return New Transform()
            End Get
        End Property

        Public Shared Function CreateTranslation(v As XYZ) As Transform
            Return New Transform With {.Origin = v}
        End Function

        ''' <summary>Rotation by angle (radians, right-handed) about axis through point.</summary>
        Public Shared Function CreateRotationAtPoint(axis As XYZ, angle As Double, point As XYZ) As Transform
            Dim a = axis.Normalize()
            Dim c = Math.Cos(angle), s = Math.Sin(angle)
            Dim rot = Function(v As XYZ) v.Multiply(c).Add(a.CrossProduct(v).Multiply(s)).Add(a.Multiply(a.DotProduct(v) * (1 - c)))
            Dim t As New Transform With {.BasisX = rot(XYZ.BasisX), .BasisY = rot(XYZ.BasisY), .BasisZ = rot(XYZ.BasisZ)}
            t.Origin = point.Subtract(t.OfVector(point))
            Return t
        End Function

        Public Shared Function CreateReflection(plane As Plane) As Transform
            Dim n = plane.Normal.Normalize()
            Dim refl = Function(v As XYZ) v.Subtract(n.Multiply(2 * n.DotProduct(v)))
            Dim t As New Transform With {.BasisX = refl(XYZ.BasisX), .BasisY = refl(XYZ.BasisY), .BasisZ = refl(XYZ.BasisZ)}
            t.Origin = plane.Origin.Subtract(t.OfVector(plane.Origin))
            Return t
        End Function

        Public Function OfVector(v As XYZ) As XYZ
            Return BasisX.Multiply(v.X).Add(BasisY.Multiply(v.Y)).Add(BasisZ.Multiply(v.Z))
        End Function

        Public Function OfPoint(p As XYZ) As XYZ
            Return OfVector(p).Add(Origin)
        End Function

    End Class

    Public Class Plane
        Inherits GeometryObject

        Public Property Origin As XYZ
        Public Property Normal As XYZ
        Public Property XVec As XYZ
        Public Property YVec As XYZ

        Public Shared Function CreateByNormalAndOrigin(normal As XYZ, origin As XYZ) As Plane
            Dim n = normal.Normalize()
            Dim x = If(Math.Abs(n.Z) < 0.99, XYZ.BasisZ.CrossProduct(n).Normalize(), XYZ.BasisX)
            Return New Plane With {.Origin = origin, .Normal = n, .XVec = x, .YVec = n.CrossProduct(x)}
        End Function

        Public Shared Function CreateByOriginAndBasis(origin As XYZ, basisX As XYZ, basisY As XYZ) As Plane
            Return New Plane With {.Origin = origin, .XVec = basisX.Normalize(), .YVec = basisY.Normalize(), .Normal = basisX.CrossProduct(basisY).Normalize()}
        End Function
    End Class

    ' ---- geometry objects ----
    Public MustInherit Class GeometryObject
    End Class

    Public Class GeometryElement
        Inherits GeometryObject
        Implements IEnumerable(Of GeometryObject)

        Friend ReadOnly Items As New List(Of GeometryObject)

        Public Function GetEnumerator() As IEnumerator(Of GeometryObject) Implements IEnumerable(Of GeometryObject).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class GeometryInstance
        Inherits GeometryObject

        Friend ReadOnly Geometry As New GeometryElement()

        Public Function GetInstanceGeometry() As GeometryElement
            ' Returns the stored geometry object itself with no transform applied, whereas Revit
            ' builds the result by applying the instance's transform to the symbol geometry.
            Return Geometry
        End Function

    End Class

    Public Class Face
        Inherits GeometryObject

        Public ReadOnly Property EdgeLoops As New EdgeArrayArray()
        Public Property Reference As Reference
    End Class

    Public Class Edge
        Inherits GeometryObject

        Private ReadOnly _curve As Curve

        Public Sub New(curve As Curve)
            _curve = curve
        End Sub

        Public Function AsCurve() As Curve
            Return _curve
        End Function
    End Class

    Public Class EdgeArray
        Inherits List(Of Edge)

        Public ReadOnly Property Size As Integer
            Get
                Return Count
            End Get
        End Property
    End Class

    Public Class EdgeArrayArray
        Inherits List(Of EdgeArray)

        Public ReadOnly Property Size As Integer
            Get
                Return Count
            End Get
        End Property
    End Class

    Public Class Options
        Public Property ComputeReferences As Boolean
        Public Property IncludeNonVisibleObjects As Boolean
        Public Property View As View
    End Class

    ' ---- curves ----
    Public MustInherit Class Curve
        Inherits GeometryObject

        Friend _p0 As XYZ
        Friend _p1 As XYZ
        Friend _bound As Boolean = True

        Public Property Reference As Reference

        Public Function GetEndPoint(index As Integer) As XYZ
            ' Any index other than 0 gives the second end point, whereas Revit throws for indexes
            ' other than 0 and 1 and for unbound curves.
            Return If(index = 0, _p0, _p1)
        End Function

        ''' <summary>
        ''' For an Arc this is the straight chord between the end points, since Arc does not
        ''' override it; Revit returns the length measured along the arc.
        ''' </summary>
        Public Overridable ReadOnly Property Length As Double
            Get
                Return _p0.DistanceTo(_p1)
            End Get
        End Property

        Public MustOverride Function CreateTransformed(t As Transform) As Curve

        ''' <summary>Intersects the two curves as straight lines through their end points (in plan when they do not meet in 3D).
        ''' As in Revit, results is left Nothing when the curves do not meet.</summary>
        Public Function Intersect(other As Curve, ByRef results As IntersectionResultArray) As SetComparisonResult
            ' Only X and Y are used, so lines at different heights still meet and the point takes
            ' this curve's Z. Arcs are treated as their chords, parallel or overlapping curves
            ' always give Disjoint, and Parameter stays 0. Revit instead intersects the actual
            ' curves in 3D, reports overlaps as Equal, Subset or Superset, and fills in the
            ' parameter.
            results = Nothing
            Dim p = _p0, r = _p1.Subtract(_p0), q = other._p0, s = other._p1.Subtract(other._p0)
            Dim denom = r.X * s.Y - r.Y * s.X
            If Math.Abs(denom) < 0.000000001 Then Return SetComparisonResult.Disjoint
            Dim t = ((q.X - p.X) * s.Y - (q.Y - p.Y) * s.X) / denom
            Dim u = ((q.X - p.X) * r.Y - (q.Y - p.Y) * r.X) / denom
            Dim eps = 0.000000001
            If (_bound AndAlso (t < -eps OrElse t > 1 + eps)) OrElse (other._bound AndAlso (u < -eps OrElse u > 1 + eps)) Then Return SetComparisonResult.Disjoint
            results = New IntersectionResultArray From {New IntersectionResult With {.XYZPoint = p.Add(r.Multiply(t))}}
            Return SetComparisonResult.Overlap
        End Function

        Public Function Intersect(other As Curve) As SetComparisonResult
            Dim ignored As IntersectionResultArray = Nothing
            Return Intersect(other, ignored)
        End Function
    End Class

    Public Class Line
        Inherits Curve

        Public Shared Function CreateBound(p0 As XYZ, p1 As XYZ) As Line
            If p0.IsAlmostEqualTo(p1, 1 / 256.0) Then Throw New Autodesk.Revit.Exceptions.ArgumentsInconsistentException("The curve is too short.")
            Return New Line With {._p0 = p0, ._p1 = p1}
        End Function

        Public Shared Function CreateUnbound(origin As XYZ, direction As XYZ) As Line
            Return New Line With {._p0 = origin, ._p1 = origin.Add(direction.Normalize()), ._bound = False}
        End Function

        Public ReadOnly Property Origin As XYZ
            Get
                Return _p0
            End Get
        End Property

        Public ReadOnly Property Direction As XYZ
            Get
                Return _p1.Subtract(_p0).Normalize()
            End Get
        End Property

        Public Overrides Function CreateTransformed(t As Transform) As Curve
            Return New Line With {._p0 = t.OfPoint(_p0), ._p1 = t.OfPoint(_p1), ._bound = _bound}
        End Function
    End Class

    ''' <summary>A circular arc through three points.</summary>
    Public Class Arc
        Inherits Curve

        Friend _mid As XYZ

        Public Shared Function Create(end0 As XYZ, end1 As XYZ, pointOnArc As XYZ) As Arc
            ' No check is made that the three points are distinct and not collinear; Revit throws
            ' in that case.
            Return New Arc With {._p0 = end0, ._p1 = end1, ._mid = pointOnArc}
        End Function

        Public Overrides Function CreateTransformed(t As Transform) As Curve
            Return New Arc With {._p0 = t.OfPoint(_p0), ._p1 = t.OfPoint(_p1), ._mid = t.OfPoint(_mid)}
        End Function
    End Class

    Public Class IntersectionResult
        Public Property XYZPoint As XYZ
        Public Property Parameter As Double
    End Class

    Public Class IntersectionResultArray
        Inherits List(Of IntersectionResult)

        Public ReadOnly Property Size As Integer
            Get
                Return Count
            End Get
        End Property

    End Class

    ' ---- locations ----
    Public MustInherit Class Location
        Friend _owner As Element

        Friend MustOverride Sub Apply(t As Transform)

        Public Function Move(translation As XYZ) As Boolean
            ElementTransformUtils.TransformElement(_owner, Transform.CreateTranslation(translation))
            Return True
        End Function

        Public Function Rotate(axis As Line, angle As Double) As Boolean
            ElementTransformUtils.TransformElement(_owner, Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin))
            Return True
        End Function
    End Class

    Public Class LocationPoint
        Inherits Location

        Public Sub New(point As XYZ)
            Me.Point = point
        End Sub

        Public Property Point As XYZ
        Public Property Rotation As Double

        Friend Overrides Sub Apply(t As Transform)
            Point = t.OfPoint(Point)
            Dim dir = t.OfVector(New XYZ(Math.Cos(Rotation), Math.Sin(Rotation), 0))
            Rotation = Math.Atan2(dir.Y, dir.X)
        End Sub
    End Class

    Public Class LocationCurve
        Inherits Location

        Public Sub New(curve As Curve)
            Me.Curve = curve
        End Sub

        Public Property Curve As Curve

        Friend Overrides Sub Apply(t As Transform)
            Curve = Curve.CreateTransformed(t)
        End Sub
    End Class

    Public Class CopyPasteOptions
    End Class

    ''' <summary>Moves, copies, rotates and mirrors elements: each element's location and box follow the transform.</summary>
    Public NotInheritable Class ElementTransformUtils
        Friend Shared Sub TransformElement(elem As Element, t As Transform)
            If elem._location IsNot Nothing Then elem._location.Apply(t)
            If elem._box IsNot Nothing Then elem._box = elem._box.Transformed(t)
            elem.OnTransformed(t)
        End Sub

        Public Shared Sub MoveElement(doc As Document, id As ElementId, translation As XYZ)
            MoveElements(doc, New List(Of ElementId) From {id}, translation)
        End Sub

        Public Shared Sub MoveElements(doc As Document, ids As ICollection(Of ElementId), translation As XYZ)
            For Each id In ids
                TransformElement(doc.GetElement(id), Transform.CreateTranslation(translation))
            Next
        End Sub

        Public Shared Sub RotateElement(doc As Document, id As ElementId, axis As Line, angle As Double)
            RotateElements(doc, New List(Of ElementId) From {id}, axis, angle)
        End Sub

        Public Shared Sub RotateElements(doc As Document, ids As ICollection(Of ElementId), axis As Line, angle As Double)
            Dim t = Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin)
            For Each id In ids
                TransformElement(doc.GetElement(id), t)
            Next
        End Sub

        Public Shared Function CopyElements(doc As Document, ids As ICollection(Of ElementId), translation As XYZ) As ICollection(Of ElementId)
            Return CopyElements(doc, ids, doc, Transform.CreateTranslation(translation), Nothing)
        End Function

        Public Shared Function CopyElements(source As Document, ids As ICollection(Of ElementId), destination As Document, t As Transform, options As CopyPasteOptions) As ICollection(Of ElementId)
            Dim result As New List(Of ElementId)
            For Each id In ids
                Dim copy = source.CopyElement(source.GetElement(id), destination)
                If t IsNot Nothing Then TransformElement(copy, t)
                result.Add(copy.Id)
            Next
            Return result
        End Function

        ''' <summary>Copies view-specific elements from one view into another.</summary>
        Public Shared Function CopyElements(sourceView As View, ids As ICollection(Of ElementId), destinationView As View, t As Transform, options As CopyPasteOptions) As ICollection(Of ElementId)
            Dim result = CopyElements(sourceView.Document, ids, destinationView.Document, t, options)
            For Each id In result
                Dim e = destinationView.Document.GetElement(id)
                If e._ownerViewId = sourceView.Id Then e._ownerViewId = destinationView.Id
            Next
            Return result
        End Function

        ''' <summary>Placed elements (with a location or a box) can be mirrored; views, types and others cannot.</summary>
        Public Shared Function CanMirrorElement(doc As Document, id As ElementId) As Boolean
            Dim e = doc.GetElement(id)
            If e Is Nothing OrElse TypeOf e Is ElementType OrElse TypeOf e Is View Then Return False
            Return e._location IsNot Nothing OrElse e._box IsNot Nothing
        End Function

        Public Shared Function MirrorElements(doc As Document, ids As ICollection(Of ElementId), plane As Plane, mirrorCopies As Boolean) As IList(Of ElementId)
            Dim t = Transform.CreateReflection(plane)
            Dim result As New List(Of ElementId)
            For Each id In ids
                Dim e = doc.GetElement(id)
                If mirrorCopies Then
                    e = doc.CopyElement(e)
                    result.Add(e.Id)
                End If
                TransformElement(e, t)
            Next
            Return result
        End Function
    End Class

End Namespace
