' Records, for one wall, the views it applies to together with each view's checked state and mode,
' as an option item built on ObjectOptBase. FindDuplicate returns the first item in a given list
' whose wall type and per-view settings match this one. When a document is passed, a match also
' requires OptionLabelTools.GroupInPlaceOptionLabels to return True for the two elements.
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace Models
Public Class IntAutoDimWallOverride
    Inherits ObjectOptBase
    Public Shared WallProperty As DependencyProperty = DependencyProperty.Register("Wall", GetType(Autodesk.Revit.DB.Wall), GetType(IntAutoDimWallOverride))
    Public Shared ViewsProperty As DependencyProperty = DependencyProperty.Register("Views", GetType(ObservableCollection(Of ViewModel)), GetType(IntAutoDimWallOverride))
    Public Shared DescriptionProperty As DependencyProperty = DependencyProperty.Register("Description", GetType(String), GetType(IntAutoDimWallOverride))
    Public Property Wall() As Autodesk.Revit.DB.Wall
        Get
            Return CType(GetValue(WallProperty), Autodesk.Revit.DB.Wall)
        End Get
        Set(value As Autodesk.Revit.DB.Wall)
            SetValue(WallProperty, value)
        End Set
    End Property
    Public Property Views() As ObservableCollection(Of ViewModel)
        Get
            Return CType(GetValue(ViewsProperty), ObservableCollection(Of ViewModel))
        End Get
        Set(value As ObservableCollection(Of ViewModel))
            SetValue(ViewsProperty, value)
        End Set
    End Property
    Public Property Description() As String
        Get
            Return CStr(GetValue(DescriptionProperty))
        End Get
        Set(value As String)
            SetValue(DescriptionProperty, value)
        End Set
    End Property
    Public Function FindDuplicate(DistinctOpts As List(Of IntAutoDimWallOverride), Optional doc As Autodesk.Revit.DB.Document = Nothing, Optional ps As Common.Models.ProjectSettings = Nothing) As IntAutoDimWallOverride
        ' The settings object is only passed on to the label grouping call, so this default
        ' matters only when a document is given.
        If ps Is Nothing Then ps = New Common.Models.ProjectSettings
        ' Both Elem and each candidate's Elem must be walls; CType throws InvalidCastException
        ' otherwise.
        Dim wallNew As Autodesk.Revit.DB.Wall = CType(Elem, Autodesk.Revit.DB.Wall)
        For Each tmpOpt As IntAutoDimWallOverride In DistinctOpts
            Dim wallTmp As Autodesk.Revit.DB.Wall = CType(tmpOpt.Elem, Autodesk.Revit.DB.Wall)
            If wallTmp.WallType.Id.IntegerValue = wallNew.WallType.Id.IntegerValue Then
                Dim duplicate As Boolean = True
                ' Views are paired by view id, and a view present in only one of the two lists
                ' does not affect the result. For example, candidate views A (checked, mode 1) and
                ' B against this item's A (checked, mode 1) and C still count as a duplicate.
                For Each tmpView As ViewModel In tmpOpt.Views
                    For Each newView As ViewModel In Views
                        If newView.View.Id.IntegerValue = tmpView.View.Id.IntegerValue Then
                            If newView.IsChecked <> tmpView.IsChecked OrElse newView.IntAutoDimWallMode.Value <> tmpView.IntAutoDimWallMode.Value Then duplicate = False
                            Exit For
                        End If
                    Next
                    If Not duplicate Then Exit For
                Next
                If duplicate Then
                    ' OrElse skips the label call when doc is Nothing, so the settings match alone
                    ' decides. Otherwise, a False result moves the search on to the next
                    ' candidate.
                    If doc Is Nothing OrElse OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, tmpOpt.Elem) Then
                        Return tmpOpt
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function
    Public Sub New(_elem As Autodesk.Revit.DB.Element)
        Elem = _elem
        ' Wall holds the same element as Elem, cast once here; a non-wall element throws.
        Wall = CType(_elem, Autodesk.Revit.DB.Wall)
        Views = New ObservableCollection(Of ViewModel)
        Elems = New ObservableCollection(Of Autodesk.Revit.DB.Element)
        Description = ""
    End Sub
End Class
End Namespace
