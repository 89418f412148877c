' Stand-in for the Revit API (RevitAPI.dll): model elements (walls, families and instances, curves, reference planes,
' points) and the project information element.
Imports System.Collections.Generic

Namespace Autodesk.Revit.DB

    Public Class ProjectInfo
        Inherits Element

        Public Sub New(doc As Document)
            MyBase.New(doc, BuiltInCategory.OST_ProjectInformation)
            _name = "Project Information"
        End Sub
    End Class

    Public Class HostObject
        Inherits Element

        Public Sub New(doc As Document, category As BuiltInCategory)
            MyBase.New(doc, category)
        End Sub
    End Class

    Public Class HostObjAttributes
        Inherits ElementType

        Public Sub New(doc As Document, category As BuiltInCategory)
            MyBase.New(doc, category)
        End Sub
    End Class

    Public Class WallType
        Inherits HostObjAttributes

        Friend _kind As WallKind

        Public Sub New(doc As Document, name As String, Optional kind As WallKind = WallKind.Basic)
            MyBase.New(doc, BuiltInCategory.OST_Walls)
            _name = name
            _familyName = If(kind = WallKind.Basic, "Basic Wall", kind.ToString() & " Wall")
            _kind = kind
        End Sub

        Public ReadOnly Property Kind As WallKind
            Get
                Return _kind
            End Get
        End Property
    End Class

    Public Class Wall
        Inherits HostObject

        Friend _levelId As ElementId
        Friend _stackedMember As Boolean

        ''' <summary>A wall along curve on the level, 10 feet high.</summary>
        Public Sub New(doc As Document, curve As Curve, wallTypeId As ElementId, levelId As ElementId)
            ' Revit has no public Wall constructor; walls are made with Wall.Create. Here the box
            ' is always 10 feet tall above the level's elevation, or above 0 when levelId names no
            ' Level, whatever the wall type.
            MyBase.New(doc, BuiltInCategory.OST_Walls)
            _typeId = wallTypeId
            _levelId = levelId
            Location = New LocationCurve(curve)
            Dim lvl = TryCast(doc.GetElement(levelId), Level)
            Dim z = If(lvl Is Nothing, 0, lvl.Elevation)
            Dim p0 = curve.GetEndPoint(0), p1 = curve.GetEndPoint(1)
            _box = New BoundingBoxXYZ With {.Min = New XYZ(Math.Min(p0.X, p1.X), Math.Min(p0.Y, p1.Y), z),
                                            .Max = New XYZ(Math.Max(p0.X, p1.X), Math.Max(p0.Y, p1.Y), z + 10)}
        End Sub

        Public ReadOnly Property WallType As WallType
            Get
                Return TryCast(_doc.GetElement(_typeId), WallType)
            End Get
        End Property

        Public ReadOnly Property IsStackedWallMember As Boolean
            Get
                Return _stackedMember
            End Get
        End Property

        Protected Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return MyBase.DependsOn(id) OrElse _levelId = id
        End Function
    End Class

    Public NotInheritable Class HostObjectUtils
        ''' <summary>One reference to the wall's interior or exterior side face.</summary>
        Public Shared Function GetSideFaces(hostObject As HostObject, side As ShellLayerType) As IList(Of Reference)
            ' This always returns exactly one reference, whatever the wall's geometry. Revit
            ' returns a reference to each face on that side, which can be several.
            Return New List(Of Reference) From {New Reference(hostObject, If(side = ShellLayerType.Interior, ":1:SURFACE", ":0:SURFACE"))}
        End Function
    End Class

    Public Class Family
        Inherits Element

        Friend _placement As FamilyPlacementType

        Public Sub New(doc As Document, name As String, category As BuiltInCategory, Optional placement As FamilyPlacementType = FamilyPlacementType.OneLevelBased)
            MyBase.New(doc, category)
            _name = name
            _placement = placement
        End Sub

        Public ReadOnly Property FamilyPlacementType As FamilyPlacementType
            Get
                Return _placement
            End Get
        End Property

        ''' <summary>The nested types that a family-type parameter of this family can take.</summary>
        Public Function GetFamilyTypeParameterValues(parameterId As ElementId) As ISet(Of ElementId)
            Return New HashSet(Of ElementId)(_doc.AllElements().OfType(Of NestedFamilyTypeReference)().
                Where(Function(n) n._familyId = Id AndAlso n._parameterId = parameterId.IntegerValue).Select(Function(n) n.Id))
        End Function
    End Class

    Public Class NestedFamilyTypeReference
        Inherits Element

        Friend _familyId As ElementId
        Friend _parameterId As Integer
        Friend _familyName As String
        Friend _typeName As String

        Public Sub New(family As Family, parameterId As Integer, familyName As String, typeName As String)
            MyBase.New(family.Document)
            _familyId = family.Id
            _parameterId = parameterId
            _familyName = familyName
            _typeName = typeName
            _name = typeName
        End Sub

        Public ReadOnly Property FamilyName As String
            Get
                Return _familyName
            End Get
        End Property

        Public ReadOnly Property TypeName As String
            Get
                Return _typeName
            End Get
        End Property

        Protected Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return MyBase.DependsOn(id) OrElse _familyId = id
        End Function
    End Class

    Public Class FamilySymbol
        Inherits ElementType

        Friend _familyId As ElementId

        Public Sub New(family As Family, name As String)
            MyBase.New(family.Document, family.Category.BuiltInCategory)
            _familyId = family.Id
            _familyName = family.Name
            _name = name
        End Sub

        Public ReadOnly Property Family As Family
            Get
                Return TryCast(_doc.GetElement(_familyId), Family)
            End Get
        End Property

        Protected Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return MyBase.DependsOn(id) OrElse _familyId = id
        End Function
    End Class

    Public Class AnnotationSymbolType
        Inherits FamilySymbol

        Public Sub New(family As Family, name As String)
            MyBase.New(family, name)
        End Sub
    End Class

    Public Class Instance
        Inherits Element

        Public Sub New(doc As Document, category As BuiltInCategory)
            MyBase.New(doc, category)
        End Sub
    End Class

    Public Class FamilyInstance
        Inherits Instance

        Friend _hostId As ElementId = ElementId.InvalidElementId
        Friend _superId As ElementId = ElementId.InvalidElementId

        ''' <summary>An instance of symbol at point, hosted by host when given (doors and windows in walls).</summary>
        Public Sub New(symbol As FamilySymbol, point As XYZ, Optional host As Element = Nothing, Optional view As View = Nothing)
            ' Revit places instances with Document.Create.NewFamilyInstance, not a public
            ' constructor. Here the bounding box is fixed at 2 feet square and 2 feet high around
            ' the point, whatever the symbol's geometry.
            MyBase.New(symbol.Document, symbol.Category.BuiltInCategory)
            _typeId = symbol.Id
            If host IsNot Nothing Then _hostId = host.Id
            If view IsNot Nothing Then _ownerViewId = view.Id
            Location = New LocationPoint(point)
            _box = New BoundingBoxXYZ With {.Min = New XYZ(point.X - 1, point.Y - 1, point.Z), .Max = New XYZ(point.X + 1, point.Y + 1, point.Z + 2)}
        End Sub

        Public ReadOnly Property Symbol As FamilySymbol
            Get
                Return TryCast(_doc.GetElement(_typeId), FamilySymbol)
            End Get
        End Property

        Public ReadOnly Property Host As Element
            Get
                Return _doc.GetElement(_hostId)
            End Get
        End Property

        ''' <summary>The instance this one is nested in, or Nothing.</summary>
        Public Property SuperComponent As Element
            Get
                Return _doc.GetElement(_superId)
            End Get
            Friend Set(value As Element)
                _superId = If(value Is Nothing, ElementId.InvalidElementId, value.Id)
            End Set
        End Property

        Protected Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return MyBase.DependsOn(id) OrElse _hostId = id OrElse _superId = id
        End Function
    End Class

    Public Class AnnotationSymbol
        Inherits FamilyInstance

        Public Sub New(symbol As AnnotationSymbolType, point As XYZ, view As View)
            MyBase.New(symbol, point, Nothing, view)
        End Sub

        Public ReadOnly Property AnnotationSymbolType As AnnotationSymbolType
            Get
                Return TryCast(_doc.GetElement(_typeId), AnnotationSymbolType)
            End Get
        End Property
    End Class

    Public Class ImportInstance
        Inherits Instance

        ''' <summary>An instance of a CAD link or import, owned by view when the import was made in that view only.</summary>
        Public Sub New(cadType As CADLinkType, Optional view As View = Nothing)
            MyBase.New(cadType.Document, BuiltInCategory.INVALID)
            _typeId = cadType.Id
            _name = cadType.Name
            If view IsNot Nothing Then _ownerViewId = view.Id
        End Sub
    End Class

    Public Class SketchPlane
        Inherits Element

        Friend _origin As XYZ
        Friend _normal As XYZ

        Public Sub New(doc As Document, name As String, plane As Plane)
            MyBase.New(doc)
            _name = name
            _origin = plane.Origin
            _normal = plane.Normal
        End Sub

        Public Function GetPlane() As Plane
            Return Plane.CreateByNormalAndOrigin(_normal, _origin)
        End Function
    End Class

    ''' <summary>Detail and model lines: the curve is the element's LocationCurve.</summary>
    Public Class CurveElement
        Inherits Element

        Friend _lineStyleId As ElementId = ElementId.InvalidElementId
        Friend _sketchPlaneId As ElementId = ElementId.InvalidElementId

        Friend Sub New(doc As Document, curve As Curve)
            MyBase.New(doc, BuiltInCategory.OST_Lines)
            Location = New LocationCurve(curve)
            Dim p0 = curve.GetEndPoint(0), p1 = curve.GetEndPoint(1)
            _box = New BoundingBoxXYZ With {.Min = New XYZ(Math.Min(p0.X, p1.X), Math.Min(p0.Y, p1.Y), Math.Min(p0.Z, p1.Z)),
                                            .Max = New XYZ(Math.Max(p0.X, p1.X), Math.Max(p0.Y, p1.Y), Math.Max(p0.Z, p1.Z))}
        End Sub

        Public Property GeometryCurve As Curve
            Get
                Dim c = DirectCast(_location, LocationCurve).Curve
                c.Reference = New Reference(Me)
                Return c
            End Get
            Set(value As Curve)
                DirectCast(_location, LocationCurve).Curve = value
            End Set
        End Property

        ''' <summary>The line style: a GraphicsStyle of a subcategory of Lines.</summary>
        Public Property LineStyle As Element
            Get
                Return _doc.GetElement(_lineStyleId)
            End Get
            Set(value As Element)
                ' Any element is accepted here and only its id is stored. Revit throws an
                ' ArgumentException when the element is not a line style the curve can take.
                _lineStyleId = value.Id
            End Set
        End Property

        Public ReadOnly Property SketchPlane As SketchPlane
            Get
                Return TryCast(_doc.GetElement(_sketchPlaneId), SketchPlane)
            End Get
        End Property

        Public Function GetLineStyleIds() As ICollection(Of ElementId)
            Dim lines = Category.GetCategory(_doc, BuiltInCategory.OST_Lines)
            Return lines.SubCategories.Cast(Of Category)().Select(Function(c) c.GetGraphicsStyle(GraphicsStyleType.Projection).Id).ToList()
        End Function
    End Class

    Public Class DetailCurve
        Inherits CurveElement

        Friend Sub New(view As View, curve As Curve)
            MyBase.New(view.Document, curve)
            _ownerViewId = view.Id
        End Sub

        ''' <summary>The detail curve for curve: a DetailLine for a line, a DetailArc for an arc.</summary>
        Friend Shared Function Make(view As View, curve As Curve) As DetailCurve
            If TypeOf curve Is Line Then Return New DetailLine(view, curve)
            If TypeOf curve Is Arc Then Return New DetailArc(view, curve)
            ' Any curve that is neither a Line nor an Arc becomes a DetailNurbSpline here. Revit
            ' makes a DetailEllipse for an ellipse.
            Return New DetailNurbSpline(view, curve)
        End Function
    End Class

    Public Class DetailLine
        Inherits DetailCurve

        Public Sub New(view As View, curve As Curve)
            MyBase.New(view, curve)
        End Sub
    End Class

    Public Class DetailArc
        Inherits DetailCurve

        Public Sub New(view As View, curve As Curve)
            MyBase.New(view, curve)
        End Sub
    End Class

    Public Class DetailNurbSpline
        Inherits DetailCurve

        Public Sub New(view As View, curve As Curve)
            MyBase.New(view, curve)
        End Sub
    End Class

    Public Class ModelCurve
        Inherits CurveElement

        Public Sub New(curve As Curve, sketchPlane As SketchPlane)
            MyBase.New(sketchPlane.Document, curve)
            _sketchPlaneId = sketchPlane.Id
        End Sub

        Protected Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return MyBase.DependsOn(id) OrElse _sketchPlaneId = id
        End Function
    End Class

    Public Class ModelLine
        Inherits ModelCurve

        Public Sub New(curve As Curve, sketchPlane As SketchPlane)
            MyBase.New(curve, sketchPlane)
        End Sub
    End Class

    ''' <summary>A reference to an element, or to a part of it named by a stable-representation suffix.</summary>
    Public Class Reference
        Friend ReadOnly _elementId As ElementId
        Friend ReadOnly _suffix As String

        Public Sub New(element As Element)
            Me.New(element, "")
        End Sub

        Friend Sub New(element As Element, suffix As String)
            _elementId = element.Id
            _suffix = suffix
        End Sub

        Public ReadOnly Property ElementId As ElementId
            Get
                Return _elementId
            End Get
        End Property

        Public Function ConvertToStableRepresentation(document As Document) As String
            Return document.GetElement(_elementId).UniqueId & _suffix
        End Function

        Public Shared Function ParseFromStableRepresentation(document As Document, representation As String) As Reference
            Dim i = representation.IndexOf(":"c)
            Dim uid = If(i < 0, representation, representation.Substring(0, i))
            Dim e = document.GetElement(uid)
            If e Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The representation names no element of the document.")
            Return New Reference(e, If(i < 0, "", representation.Substring(i)))
        End Function
    End Class

    Public Class ReferencePlane
        Inherits Element

        Friend _bubbleEnd As XYZ
        Friend _freeEnd As XYZ
        Friend _cutVector As XYZ

        ''' <summary>A reference plane through the two ends, extending along cutVector (BasisZ for one drawn in plan).</summary>
        Public Sub New(doc As Document, bubbleEnd As XYZ, freeEnd As XYZ, cutVector As XYZ, Optional name As String = "")
            MyBase.New(doc, BuiltInCategory.OST_CLines)
            _bubbleEnd = bubbleEnd
            _freeEnd = freeEnd
            _cutVector = cutVector
            _name = name
            AddParameter(BuiltInParameter.CLINE_SUBCATEGORY, "Subcategory", StorageType.ElementId, ElementId.InvalidElementId)
            AddParameter(BuiltInParameter.DATUM_VOLUME_OF_INTEREST, "Scope Box", StorageType.ElementId, ElementId.InvalidElementId)
        End Sub

        Public ReadOnly Property BubbleEnd As XYZ
            Get
                Return _bubbleEnd
            End Get
        End Property

        Public ReadOnly Property FreeEnd As XYZ
            Get
                Return _freeEnd
            End Get
        End Property

        Public ReadOnly Property Direction As XYZ
            Get
                Return _bubbleEnd.Subtract(_freeEnd).Normalize()
            End Get
        End Property

        ''' <summary>The plane: XVec along the ends, YVec along the cut vector.</summary>
        Public Function GetPlane() As Plane
            Return Plane.CreateByOriginAndBasis(_freeEnd, Direction, _cutVector.Normalize())
        End Function

        Protected Friend Overrides Sub OnTransformed(t As Transform)
            _bubbleEnd = t.OfPoint(_bubbleEnd)
            _freeEnd = t.OfPoint(_freeEnd)
            _cutVector = t.OfVector(_cutVector)
        End Sub
    End Class

    Public Class BasePoint
        Inherits Element

        Public Sub New(doc As Document, position As XYZ)
            MyBase.New(doc)
            Location = New LocationPoint(position)
        End Sub
    End Class

    Public Class ReferencePoint
        Inherits Element

        Public Sub New(doc As Document, position As XYZ)
            MyBase.New(doc)
            Location = New LocationPoint(position)
        End Sub
    End Class

End Namespace

Namespace Autodesk.Revit.DB.Mechanical
    Public Class MechanicalSystem
        Inherits Autodesk.Revit.DB.Element

        Public Sub New(doc As Autodesk.Revit.DB.Document)
            MyBase.New(doc)
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.DB.Plumbing
    Public Class PipingSystem
        Inherits Autodesk.Revit.DB.Element

        Public Sub New(doc As Autodesk.Revit.DB.Document)
            MyBase.New(doc)
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.DB.Electrical
    Public Class ElectricalSystem
        Inherits Autodesk.Revit.DB.Element

        Public Sub New(doc As Autodesk.Revit.DB.Document)
            MyBase.New(doc)
        End Sub
    End Class
End Namespace
