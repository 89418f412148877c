' A transform option: an element option from ObjectOptBase carrying an ordered list of transform
' conditions, plus a duplicate search that matches it against options already collected. The
' constructor seeds one empty-rule condition linked to this option, and FindDuplicate compares
' conditions position by position on the values TransformOptCond holds.
Imports System.Windows
Imports System.Collections.ObjectModel
Imports Autodesk.Revit
Imports System.Windows.Controls
Imports LotSpec.Common.Models

Namespace Models
Public Class TransformOpt
        Inherits ObjectOptBase
    Public m_Handler As EditTransOptHandler
    Public m_ExEvent As UI.ExternalEvent

    Public Shared ConditionsProperty As DependencyProperty = DependencyProperty.Register("Conditions", GetType(ObservableCollection(Of TransformOptCond)), GetType(TransformOpt))
    Public Property Conditions As ObservableCollection(Of TransformOptCond)
        Get
            Return GetValue(ConditionsProperty)
        End Get
        Set(value As ObservableCollection(Of TransformOptCond))
            SetValue(ConditionsProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Returns the first option in DistinctOpts whose conditions match this one's, or Nothing.
    ''' Conditions are paired by index, so the same conditions in a different order do not match.
    ''' When doc is given, a candidate also needs OptionLabelTools.GroupInPlaceOptionLabels to
    ''' return True for the two Elem values; ps falls back to a new ProjectSettings only for that
    ''' call.
    ''' </summary>
    Public Function FindDuplicate(DistinctOpts As List(Of TransformOpt), Optional doc As DB.Document = Nothing, Optional ps As ProjectSettings = Nothing) As TransformOpt
        If ps Is Nothing Then ps = New LotSpec.Common.Models.ProjectSettings
        For Each to0 In DistinctOpts
            If to0.Conditions.Count = Me.Conditions.Count Then
                Dim foundmatch As Boolean = True
                For tfocounter0 As Integer = 0 To to0.Conditions.Count - 1
                    Dim to1 As TransformOptCond = to0.Conditions(tfocounter0)
                    Dim to2 As TransformOptCond = Me.Conditions(tfocounter0)
                    ' Every flag and value must agree, with MirrorPlaneSet tested in its own
                    ' OrElse clause. Rule is lowercased, so it must be non-null on both sides.
                    If Not (to1.Rule.ToLower = to2.Rule.ToLower AndAlso
                           to1.Translate = to2.Translate AndAlso
                           to1.X = to2.X AndAlso
                           to1.Y = to2.Y AndAlso
                           to1.Z = to2.Z AndAlso
                           to1.Rotate = to2.Rotate AndAlso
                           to1.RotateAngle = to2.RotateAngle AndAlso
                           to1.Mirror = to2.Mirror AndAlso
                           to1.Copy = to2.Copy AndAlso
                           to1.RotatePlanesSet = to2.RotatePlanesSet) OrElse
                       Not to1.MirrorPlaneSet = to2.MirrorPlaneSet Then
                        foundmatch = False
                        Exit For
                    Else 'check rotate planes
                        ' Rotate planes match in either order: planes A,B match B,A, but A,B
                        ' against A,C does not.
                        If to1.RotatePlanesSet AndAlso to2.RotatePlanesSet Then
                            'check if equal or reverse equal
                            If Not ((to1.RotatePlane1.Id.IntegerValue = to2.RotatePlane1.Id.IntegerValue AndAlso
                                 to1.RotatePlane2.Id.IntegerValue = to2.RotatePlane2.Id.IntegerValue) OrElse
                                    (to1.RotatePlane1.Id.IntegerValue = to2.RotatePlane2.Id.IntegerValue AndAlso
                                 to1.RotatePlane2.Id.IntegerValue = to2.RotatePlane1.Id.IntegerValue)) Then
                                foundmatch = False
                                Exit For
                            End If
                        End If
                        ' Both flags already agree at this point, so this compares mirror plane
                        ' ids only when both conditions have one.
                        If to1.MirrorPlaneSet AndAlso to2.MirrorPlaneSet Then
                            If Not to1.MirrorPlane.Id.IntegerValue = to2.MirrorPlane.Id.IntegerValue Then
                                foundmatch = False
                                Exit For
                            End If
                        End If
                    End If
                Next
                If foundmatch Then
                    If doc Is Nothing OrElse OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Me.Elem, to0.Elem) Then
                        Return to0
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function


    Public Sub New()
        MyBase.New()
            Me.Conditions = New ObservableCollection(Of TransformOptCond)
            Me.Conditions.Add(New TransformOptCond(Me, ""))
        End Sub

    End Class
End Namespace
