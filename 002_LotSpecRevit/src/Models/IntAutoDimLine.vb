' Holds the data of one IntAutoDimLine as bindable values: the id of its dimension line, whether
' it is a spline, the id of its offset line, and an exterior Orientation. The object is created
' empty, and every value is filled in afterwards by setting properties.
Imports System.Windows

Namespace Models
Public Class IntAutoDimLine
    Inherits DependencyObject
    ''' <summary>
    ''' With no metadata, both id properties start as Nothing and IsSpline as False.
    ''' </summary>
    Public Shared DimensionLineIdProperty As DependencyProperty =
                                          DependencyProperty.Register("DimensionLineId", GetType(Autodesk.Revit.DB.ElementId), GetType(IntAutoDimLine))
    Public Shared IsSplineProperty As DependencyProperty =
                                          DependencyProperty.Register("IsSpline", GetType(Boolean), GetType(IntAutoDimLine))
    Public Shared OffsetLineIdProperty As DependencyProperty =
                                          DependencyProperty.Register("OffsetLineId", GetType(Autodesk.Revit.DB.ElementId), GetType(IntAutoDimLine))
    Public Shared ExteriorOrientationProperty As DependencyProperty =
        DependencyProperty.Register("ExteriorOrientation", GetType(Orientation), GetType(IntAutoDimLine))

    Public Property DimensionLineId() As Autodesk.Revit.DB.ElementId
        Get
            Return CType(GetValue(DimensionLineIdProperty), Autodesk.Revit.DB.ElementId)
        End Get
        Set(value As Autodesk.Revit.DB.ElementId)
            SetValue(DimensionLineIdProperty, value)
        End Set
    End Property
    Public Property IsSpline() As Boolean
        Get
            Return CBool(GetValue(IsSplineProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsSplineProperty, value)
        End Set
    End Property
    Public Property OffsetLineId() As Autodesk.Revit.DB.ElementId
        Get
            Return CType(GetValue(OffsetLineIdProperty), Autodesk.Revit.DB.ElementId)
        End Get
        Set(value As Autodesk.Revit.DB.ElementId)
            SetValue(OffsetLineIdProperty, value)
        End Set
    End Property

    Public Property ExteriorOrientation() As Orientation
        Get
            ' The stored value is read back through Integer before being cast to Orientation.
            Return CType(CInt(GetValue(ExteriorOrientationProperty)), Orientation)
        End Get
        Set(value As Orientation)
            SetValue(ExteriorOrientationProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Leaves every property at its registered default; callers set the values afterwards.
    ''' </summary>
    Public Sub New()

    End Sub

End Class
End Namespace
