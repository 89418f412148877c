' Stand-in for the Revit API (RevitAPI.dll): text notes and their types, leaders, dimensions and dimension types.
' Sizes are in feet on paper, as in Revit; a text's width is estimated from its characters.
Imports System.Collections.Generic

Namespace Autodesk.Revit.DB

    Public Class TextNoteType
        Inherits ElementType

        Friend Const AlignVertParam As Integer = -1006309

        ''' <summary>
        ''' Revit has no public constructor for text note types or dimension types; it makes them by
        ''' duplicating an existing type.
        ''' </summary>
        Public Sub New(doc As Document, name As String)
            MyBase.New(doc, BuiltInCategory.OST_TextNotes)
            _name = name
            _familyName = "Text"
            AddParameter(BuiltInParameter.TEXT_FONT, "Text Font", StorageType.String, "Arial")
            AddParameter(BuiltInParameter.TEXT_SIZE, "Text Size", StorageType.Double, 3 / 32 / 12, SpecTypeId.Length)
            AddParameter(BuiltInParameter.TEXT_WIDTH_SCALE, "Width Factor", StorageType.Double, 1.0)
            AddParameter(BuiltInParameter.TEXT_BACKGROUND, "Background", StorageType.Integer, 1)
            AddParameter(AlignVertParam, "Vertical Align", StorageType.Integer, CInt(VerticalTextAlignment.Top))
        End Sub
    End Class

    Public Class TextNoteOptions
        Public Sub New()
        End Sub

        Public Sub New(typeId As ElementId)
            Me.TypeId = typeId
        End Sub

        Public Property TypeId As ElementId = ElementId.InvalidElementId
        Public Property HorizontalAlignment As HorizontalTextAlignment = HorizontalTextAlignment.Left
        Public Property VerticalAlignment As VerticalTextAlignment = VerticalTextAlignment.Top
        Public Property Rotation As Double
    End Class

    Public Class TextElement
        Inherits Element

        Friend _text As String = ""
        Friend _coord As XYZ
        Friend _width As Double

        Friend Sub New(doc As Document, category As BuiltInCategory)
            MyBase.New(doc, category)
        End Sub

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
                ' Width only grows here. It becomes the larger of the old width and 0.8 text sizes
                ' per character of the longest line, so 10 characters at 3/32 inch give 10 ×
                ' 0.0078125 × 0.8 = 0.0625 ft. Revit instead keeps the note's width and wraps the
                ' text to it.
                _width = Math.Max(_width, EstimateWidth())
            End Set
        End Property

        Public ReadOnly Property Coord As XYZ
            Get
                Return _coord
            End Get
        End Property

        Public Property Width As Double
            Get
                Return _width
            End Get
            Set(value As Double)
                ' Accepts any value, including zero or negative ones, whereas Revit rejects widths
                ' outside its allowed range.
                _width = value
            End Set
        End Property

        Public ReadOnly Property Height As Double
            Get
                ' Counts only explicit line breaks, so text that Revit would wrap onto more lines
                ' still yields one line's height here.
                Return Lines() * TextSize() * 1.5
            End Get
        End Property

        Private Function TextSize() As Double
            Dim t = _doc.GetElement(_typeId)
            Dim p = If(t Is Nothing, Nothing, t.Parameter(BuiltInParameter.TEXT_SIZE))
            Return If(p Is Nothing, 3 / 32 / 12, p.AsDouble())
        End Function

        Private Function Lines() As Integer
            Return _text.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None).Length
        End Function

        ''' <summary>About one text size per character of the longest line.</summary>
        Private Function EstimateWidth() As Double
            Dim longest = _text.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None).Max(Function(l) l.Length)
            Return longest * TextSize() * 0.8
        End Function
    End Class

    Public Class TextNote
        Inherits TextElement

        Friend _horizontal As HorizontalTextAlignment = HorizontalTextAlignment.Left
        Friend _rotation As Double
        Friend _leaderEnds As New List(Of XYZ)

        Private Sub New(doc As Document)
            MyBase.New(doc, BuiltInCategory.OST_TextNotes)
        End Sub

        Public Shared Function Create(document As Document, viewId As ElementId, position As XYZ, text As String, typeId As ElementId) As TextNote
            Return Create(document, viewId, position, text, New TextNoteOptions(typeId))
        End Function

        Public Shared Function Create(document As Document, viewId As ElementId, position As XYZ, text As String, options As TextNoteOptions) As TextNote
            If Not TypeOf document.GetElement(viewId) Is View Then Throw New Autodesk.Revit.Exceptions.ArgumentException("viewId is not a view.")
            Dim typeId = options.TypeId
            If typeId Is Nothing OrElse typeId = ElementId.InvalidElementId Then typeId = document.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)
            If Not TypeOf document.GetElement(typeId) Is TextNoteType Then Throw New Autodesk.Revit.Exceptions.ArgumentException("typeId is not a text note type.")
            Dim tn As New TextNote(document)
            tn._typeId = typeId
            tn._ownerViewId = viewId
            tn._coord = position
            tn._horizontal = options.HorizontalAlignment
            tn.AddParameter(TextNoteType.AlignVertParam, "Vertical Align", StorageType.Integer, CInt(options.VerticalAlignment))
            tn._rotation = options.Rotation
            tn.Location = New LocationPoint(position) With {.Rotation = options.Rotation}
            tn.Text = text
            Return tn
        End Function

        Public ReadOnly Property TextNoteType As TextNoteType
            Get
                Return TryCast(_doc.GetElement(_typeId), TextNoteType)
            End Get
        End Property

        ''' <summary>
        ''' leaderType is ignored, so every leader is the same kind and ends one foot left of the
        ''' note's coordinate. Revit's leader types choose left or right and arc or straight
        ''' leaders.
        ''' </summary>
        Public Function AddLeader(leaderType As TextNoteLeaderTypes) As Leader
            _leaderEnds.Add(New XYZ(_coord.X - 1, _coord.Y, _coord.Z))
            Return New Leader(Me, _leaderEnds.Count - 1)
        End Function

        Protected Friend Overrides Sub OnTransformed(t As Transform)
            _coord = t.OfPoint(_coord)
            For i = 0 To _leaderEnds.Count - 1
                _leaderEnds(i) = t.OfPoint(_leaderEnds(i))
            Next
        End Sub
    End Class

    Public Class Leader
        Private ReadOnly _note As TextNote
        Private ReadOnly _index As Integer

        Friend Sub New(note As TextNote, index As Integer)
            _note = note
            _index = index
        End Sub

        Public Property [End] As XYZ
            Get
                Return _note._leaderEnds(_index)
            End Get
            Set(value As XYZ)
                _note._leaderEnds(_index) = value
            End Set
        End Property
    End Class

    Public Class DimensionType
        Inherits ElementType

        Friend _styleType As DimensionStyleType

        Public Sub New(doc As Document, name As String, Optional styleType As DimensionStyleType = DimensionStyleType.Linear)
            MyBase.New(doc, BuiltInCategory.OST_Dimensions)
            _name = name
            _familyName = styleType.ToString() & " Dimension Style"
            _styleType = styleType
            AddParameter(BuiltInParameter.TEXT_FONT, "Text Font", StorageType.String, "Arial")
            AddParameter(BuiltInParameter.TEXT_SIZE, "Text Size", StorageType.Double, 3 / 32 / 12, SpecTypeId.Length)
            AddParameter(BuiltInParameter.TEXT_WIDTH_SCALE, "Width Factor", StorageType.Double, 1.0)
            AddParameter(BuiltInParameter.TEXT_DIST_TO_LINE, "Text Offset", StorageType.Double, 1 / 16 / 12, SpecTypeId.Length)
            AddParameter(BuiltInParameter.WITNS_LINE_EXTENSION, "Witness Line Extension", StorageType.Double, 3 / 32 / 12, SpecTypeId.Length)
            AddParameter(BuiltInParameter.DIM_LEADER_ARROWHEAD, "Leader Arrowhead", StorageType.ElementId, ElementId.InvalidElementId)
            AddParameter(BuiltInParameter.DIM_ARROWHEAD_GAP_PLUS_DIM_LINE_GAP_TO_TEXT, "Text Gap", StorageType.Double, 0.0, SpecTypeId.Length)
            AddParameter(BuiltInParameter.DIM_ARROW_HEAD_LENGTH, "Arrowhead Length", StorageType.Double, 0.0, SpecTypeId.Length)
            AddParameter(BuiltInParameter.SPOTS_LINE_GAP, "Line Gap", StorageType.Double, 0.0, SpecTypeId.Length)
            AddParameter(BuiltInParameter.LINE_FORMAT_DRAWN_BY_STYLE, "Line Style", StorageType.ElementId, ElementId.InvalidElementId)
        End Sub

        Public ReadOnly Property StyleType As DimensionStyleType
            Get
                Return _styleType
            End Get
        End Property
    End Class

    ''' <summary>A dimension along a line; each reference is measured at the projection of its element's location on that line.</summary>
    Public Class Dimension
        Inherits Element

        Friend _lineStart As XYZ
        Friend _lineDirection As XYZ
        Friend _refIds As New List(Of ElementId)
        Friend _refSuffixes As New List(Of String)
        Friend _values As New List(Of Double)
        Friend _overrides As New List(Of String)
        Friend _textPositions As New List(Of XYZ)
        Friend _origins As New List(Of XYZ)

        Friend Sub New(view As View, line As Line, references As ReferenceArray, dimensionType As DimensionType)
            MyBase.New(view.Document, BuiltInCategory.OST_Dimensions)
            If references Is Nothing OrElse references.Size < 2 Then Throw New Autodesk.Revit.Exceptions.ArgumentException("A dimension needs two references.")
            _ownerViewId = view.Id
            _typeId = If(dimensionType Is Nothing, view.Document.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType), dimensionType.Id)
            _lineStart = line.Origin
            _lineDirection = line.Direction.Normalize()
            Dim positions As New List(Of Double)
            For Each r As Reference In references
                _refIds.Add(r._elementId)
                _refSuffixes.Add(r._suffix)
                positions.Add(PositionOf(view.Document.GetElement(r._elementId)))
            Next
            ' Values are fixed at creation as gaps between successive projections. Positions 0, 3
            ' and 5 give segments 3 and 2, with origins at 1.5 and 4 along the line. Revit
            ' recomputes them whenever the referenced elements move.
            For i = 1 To positions.Count - 1
                _values.Add(Math.Abs(positions(i) - positions(i - 1)))
                _overrides.Add("")
                _origins.Add(PointAt((positions(i) + positions(i - 1)) / 2))
                _textPositions.Add(_origins.Last())
            Next
        End Sub

        Private Function PointAt(t As Double) As XYZ
            Return _lineStart.Add(_lineDirection.Multiply(t))
        End Function

        Private Function PositionOf(e As Element) As Double
            ' An element with no point, curve or reference-plane location is measured at the
            ' origin, and a curve at its first end point, not at the referenced face or edge as in
            ' Revit.
            Dim p As XYZ = XYZ.Zero
            If TypeOf e?.Location Is LocationPoint Then p = DirectCast(e.Location, LocationPoint).Point
            If TypeOf e?.Location Is LocationCurve Then p = DirectCast(e.Location, LocationCurve).Curve.GetEndPoint(0)
            If TypeOf e Is ReferencePlane Then p = DirectCast(e, ReferencePlane).FreeEnd
            Return p.Subtract(_lineStart).DotProduct(_lineDirection)
        End Function

        Public ReadOnly Property Curve As Curve
            Get
                Return Line.CreateUnbound(_lineStart, _lineDirection)
            End Get
        End Property

        Public ReadOnly Property References As ReferenceArray
            Get
                Dim a As New ReferenceArray()
                For i = 0 To _refIds.Count - 1
                    Dim e = _doc.GetElement(_refIds(i))
                    If e IsNot Nothing Then a.Append(New Reference(e, _refSuffixes(i)))
                Next
                Return a
            End Get
        End Property

        Public Property DimensionType As DimensionType
            Get
                Return TryCast(_doc.GetElement(_typeId), DimensionType)
            End Get
            Set(value As DimensionType)
                _typeId = value.Id
            End Set
        End Property

        ''' <summary>The segments of a multi-segment dimension; empty for a single one.</summary>
        Public ReadOnly Property Segments As DimensionSegmentArray
            Get
                Dim a As New DimensionSegmentArray()
                If _values.Count > 1 Then
                    For i = 0 To _values.Count - 1
                        a.Add(New DimensionSegment(Me, i))
                    Next
                End If
                Return a
            End Get
        End Property

        Public ReadOnly Property Origin As XYZ
            Get
                Return If(_values.Count = 1, _origins(0), Nothing)
            End Get
        End Property

        Public ReadOnly Property Value As Double?
            Get
                If _values.Count <> 1 Then Return Nothing
                Return _values(0)
            End Get
        End Property

        Public ReadOnly Property ValueString As String
            Get
                If _values.Count <> 1 Then Return Nothing
                Return UnitFormatUtils.FormatValue(SpecTypeId.Length, _values(0))
            End Get
        End Property

        Public Property ValueOverride As String
            Get
                Return If(_values.Count = 1, _overrides(0), Nothing)
            End Get
            Set(value As String)
                If _values.Count = 1 Then _overrides(0) = value
            End Set
        End Property

        Public Property TextPosition As XYZ
            Get
                Return If(_values.Count = 1, _textPositions(0), Nothing)
            End Get
            Set(value As XYZ)
                If _values.Count = 1 Then _textPositions(0) = value
            End Set
        End Property

        Protected Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return MyBase.DependsOn(id) OrElse _refIds.Contains(id)
        End Function

        Protected Friend Overrides Sub OnTransformed(t As Transform)
            _lineStart = t.OfPoint(_lineStart)
            _lineDirection = t.OfVector(_lineDirection)
            For i = 0 To _textPositions.Count - 1
                _textPositions(i) = t.OfPoint(_textPositions(i))
                _origins(i) = t.OfPoint(_origins(i))
            Next
        End Sub
    End Class

    Public Class DimensionSegment
        Private ReadOnly _dim As Dimension
        Private ReadOnly _index As Integer

        Friend Sub New(d As Dimension, index As Integer)
            _dim = d
            _index = index
        End Sub

        Public ReadOnly Property Value As Double?
            Get
                Return _dim._values(_index)
            End Get
        End Property

        Public ReadOnly Property Origin As XYZ
            Get
                Return _dim._origins(_index)
            End Get
        End Property

        Public ReadOnly Property ValueString As String
            Get
                Return UnitFormatUtils.FormatValue(SpecTypeId.Length, _dim._values(_index))
            End Get
        End Property

        Public Property ValueOverride As String
            Get
                Return _dim._overrides(_index)
            End Get
            Set(value As String)
                _dim._overrides(_index) = value
            End Set
        End Property

        Public Property TextPosition As XYZ
            Get
                Return _dim._textPositions(_index)
            End Get
            Set(value As XYZ)
                _dim._textPositions(_index) = value
            End Set
        End Property

        ''' <summary>
        ''' Always true in this stub, whereas Revit's answer depends on the segment.
        ''' </summary>
        Public Function IsTextPositionAdjustable() As Boolean
            Return True
        End Function
    End Class

    Public Class DimensionSegmentArray
        Inherits List(Of DimensionSegment)

        Public ReadOnly Property Size As Integer
            Get
                Return Count
            End Get
        End Property

    End Class

End Namespace
