' Wraps one segment of a dimension together with the size of its value text as drawn in a plan
' view. The constructor asks AutoDimTools.GetTextExtents for the text's bounding box. It passes
' the parent DimensionModel's dimension type and horizontal flag, along with the segment's value
' string and text position. TextWidth and TextHeight are then derived from that box. IsRelocated
' and IsHidden are plain flags that start False and are not changed here.
Imports System.Windows

Namespace Models
Public Class DimensionSegmentModel
    Inherits DependencyObject
    ''' <summary>
    ''' Registered with no metadata, so the object-typed properties default to Nothing, the Double
    ''' ones to 0 and the Boolean ones to False until set.
    ''' </summary>
    Public Shared DimensionModelProperty As DependencyProperty = DependencyProperty.Register("DimensionModel", GetType(DimensionModel), GetType(DimensionSegmentModel))
    Public Shared DimensionSegmentProperty As DependencyProperty = DependencyProperty.Register("DimensionSegment", GetType(Autodesk.Revit.DB.DimensionSegment), GetType(DimensionSegmentModel))
    Public Shared TextExtentsProperty As DependencyProperty = DependencyProperty.Register("TextExtents", GetType(Autodesk.Revit.DB.BoundingBoxXYZ), GetType(DimensionSegmentModel))
    Public Shared TextWidthProperty As DependencyProperty = DependencyProperty.Register("TextWidth", GetType(Double), GetType(DimensionSegmentModel))
    Public Shared TextHeightProperty As DependencyProperty = DependencyProperty.Register("TextHeight", GetType(Double), GetType(DimensionSegmentModel))
    Public Shared IsRelocatedProperty As DependencyProperty = DependencyProperty.Register("IsRelocated", GetType(Boolean), GetType(DimensionSegmentModel))
    Public Shared IsHiddenProperty As DependencyProperty = DependencyProperty.Register("IsHidden", GetType(Boolean), GetType(DimensionSegmentModel))
    Public Property DimensionModel() As DimensionModel
        Get
            Return CType(GetValue(DimensionModelProperty), DimensionModel)
        End Get
        Set(value As DimensionModel)
            SetValue(DimensionModelProperty, value)
        End Set
    End Property
    Public Property DimensionSegment() As Autodesk.Revit.DB.DimensionSegment
        Get
            Return CType(GetValue(DimensionSegmentProperty), Autodesk.Revit.DB.DimensionSegment)
        End Get
        Set(value As Autodesk.Revit.DB.DimensionSegment)
            SetValue(DimensionSegmentProperty, value)
        End Set
    End Property
    Public Property TextExtents() As Autodesk.Revit.DB.BoundingBoxXYZ
        Get
            Return CType(GetValue(TextExtentsProperty), Autodesk.Revit.DB.BoundingBoxXYZ)
        End Get
        Set(value As Autodesk.Revit.DB.BoundingBoxXYZ)
            SetValue(TextExtentsProperty, value)
        End Set
    End Property
    Public Property TextWidth() As Double
        Get
            Return CDbl(GetValue(TextWidthProperty))
        End Get
        Set(value As Double)
            SetValue(TextWidthProperty, value)
        End Set
    End Property
    Public Property TextHeight() As Double
        Get
            Return CDbl(GetValue(TextHeightProperty))
        End Get
        Set(value As Double)
            SetValue(TextHeightProperty, value)
        End Set
    End Property
    Public Property IsRelocated() As Boolean
        Get
            Return CBool(GetValue(IsRelocatedProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsRelocatedProperty, value)
        End Set
    End Property
    Public Property IsHidden() As Boolean
        Get
            Return CBool(GetValue(IsHiddenProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsHiddenProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Needs dm.Dimension and ds to be present, since their type, value string and text position
    ''' feed the extents call.
    ''' </summary>
    Public Sub New(doc As Autodesk.Revit.DB.Document, v As Autodesk.Revit.DB.ViewPlan, dm As DimensionModel, ds As Autodesk.Revit.DB.DimensionSegment)
        DimensionModel = dm
        DimensionSegment = ds
        ' Must be assigned before the width and height lines below, which read its Min and Max
        ' corners.
        TextExtents = AutoDimTools.GetTextExtents(doc, v, dm.Dimension.DimensionType, ds.ValueString, dm.IsHorizontal, ds.TextPosition)
        ' Axes are swapped for non-horizontal dimensions. With extents from (0, 0) to (2, 0.5), a
        ' horizontal dimension gets width 2 and height 0.5, while a vertical one gets width 0.5
        ' and height 2.
        If dm.IsHorizontal Then
            TextWidth = TextExtents.Max.X - TextExtents.Min.X
            TextHeight = TextExtents.Max.Y - TextExtents.Min.Y
        Else
            TextWidth = TextExtents.Max.Y - TextExtents.Min.Y
            TextHeight = TextExtents.Max.X - TextExtents.Min.X
        End If
    End Sub
End Class
End Namespace
