' Holds one option for automatic dimensioning of exterior openings. Each condition in the option
' is tied to a plan view and carries side flags, dimension flags and a rule. The Views list holds
' the plan views offered for selection. PrepareForEdit fills Views from the document and points
' each condition at a view. IsValid accepts the option only when every condition has a view id.
' FindDuplicate compares condition lists position by position against options already kept, and
' when a document is given it also asks OptionLabelTools to group the labels.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports System.Windows
Imports System.ComponentModel


Namespace Models
    Public Class ExtOpeningAutoDim
        Inherits ObjectOptBase

        ''' <summary>
        ''' Both collections are registered as WPF dependency properties so bound controls see when
        ''' the whole collection is replaced.
        ''' </summary>
        Public Shared ReadOnly ViewsProperty As DependencyProperty =
            DependencyProperty.Register("Views", GetType(ObservableCollection(Of View)), GetType(ExtOpeningAutoDim))
        Public Shared ConditionsProperty As DependencyProperty =
            DependencyProperty.Register("Conditions", GetType(ObservableCollection(Of ExtOpeningAutoDimCond)), GetType(ExtOpeningAutoDim))

        Public Property Views As ObservableCollection(Of View)
            Get
                Return GetValue(ViewsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of View))
                SetValue(ViewsProperty, value)
            End Set
        End Property
        Public Property Conditions As ObservableCollection(Of ExtOpeningAutoDimCond)
            Get
                Return GetValue(ConditionsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of ExtOpeningAutoDimCond))
                SetValue(ConditionsProperty, value)
            End Set
        End Property

        Public m_Handler As EditExtOpeningAutoDimHandler
        Public m_ExEvent As ExternalEvent

        ''' <summary>
        ''' Returns the first option in DistinctOpts whose conditions match this one's in both count
        ''' and order. Conditions are compared by index, so the same conditions listed in a
        ''' different order do not match. Rules are compared case-insensitively.
        ''' </summary>
        Public Function FindDuplicate(ByVal DistinctOpts As List(Of ExtOpeningAutoDim), Optional doc As Document = Nothing, Optional ps As ProjectSettings = Nothing) As ExtOpeningAutoDim
            If ps Is Nothing Then ps = New ProjectSettings()
            For Each opt In DistinctOpts
                If opt.Conditions.Count = Conditions.Count Then
                    Dim hasMatching As Boolean = True
                    For i As Integer = 0 To opt.Conditions.Count - 1
                        Dim oldCond = opt.Conditions(i)
                        Dim newCond = Conditions(i)
                        ' A view id present on only one side is a mismatch. When both ids are
                        ' Nothing, the views count as equal.
                        If (oldCond.ViewId Is Nothing And newCond.ViewId IsNot Nothing) OrElse (oldCond.ViewId IsNot Nothing And newCond.ViewId Is Nothing) Then
                            hasMatching = False
                            Exit For
                        ElseIf oldCond.ViewId IsNot Nothing And newCond.ViewId IsNot Nothing AndAlso oldCond.ViewId.IntegerValue <> newCond.ViewId.IntegerValue Then
                            hasMatching = False
                            Exit For
                        ElseIf oldCond.IsFront <> newCond.IsFront OrElse oldCond.IsBack <> newCond.IsBack OrElse
                               oldCond.IsLeft <> newCond.IsLeft OrElse oldCond.IsRight <> newCond.IsRight OrElse
                               oldCond.DimLeft <> newCond.DimLeft OrElse oldCond.DimRight <> newCond.DimRight OrElse
                               oldCond.DimCenter <> newCond.DimCenter OrElse oldCond.Rule.ToLower <> newCond.Rule.ToLower Then
                            hasMatching = False
                            Exit For
                        End If
                    Next
                    If hasMatching Then
                        ' Without a document, a match on the conditions alone is enough. Otherwise
                        ' the label grouping must also succeed, or the scan moves on to the next
                        ' option.
                        If doc Is Nothing OrElse OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, opt.Elem) Then
                            Return opt
                        End If
                    End If
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Offers only non-template plan views that carry a valid entity of the view schema, sorted
        ''' by name.
        ''' </summary>
        Public Sub PrepareForEdit(ByVal doc As Document)
            Dim allViews As New List(Of View)
            Dim viewSchema = MySchemas.SolveViewSchema()
            Dim collector = New FilteredElementCollector(doc)
            collector.OfClass(GetType(ViewPlan)).WhereElementIsNotElementType()
            For Each v As View In collector
                If v.IsTemplate Then
                    Continue For
                End If
                Dim entity = v.GetEntity(viewSchema)
                If entity.IsValid Then
                    allViews.Add(v)
                End If
            Next
            Dim orderedViews = allViews.OrderBy(Function(v) v.Name)

            Views = New ObservableCollection(Of View)(orderedViews.ToList)
            ' A condition whose saved view is no longer in the list keeps whatever SelView it
            ' already had.
            For Each cond In Conditions
                If cond.ViewId IsNot Nothing Then
                    Dim selViews = Views.Where(Function(v) v.Id.IntegerValue = cond.ViewId.IntegerValue)
                    If selViews.Count > 0 Then
                        cond.SelView = selViews(0)
                    End If
                Else
                    ' With no saved view, the active view is preferred. If it is not offered, the
                    ' first sorted view is used, and with an empty list SelView is left unchanged.
                    Dim selViews = Views.Where(Function(v) v.Id.IntegerValue = doc.ActiveView.Id.IntegerValue)
                    If selViews.Count > 0 Then
                        cond.SelView = selViews(0)
                    Else
                        If Views.Count > 0 Then
                            cond.SelView = Views(0)
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns False for an empty or missing condition list, or as soon as any condition lacks
        ''' a ViewId.
        ''' </summary>
        Public Function IsValid() As Boolean
            If Me.Conditions Is Nothing OrElse Me.Conditions.Count < 1 Then
                Return False
            End If
            For Each cond In Me.Conditions
                If cond.ViewId Is Nothing Then
                    Return False
                End If
            Next
            Return True
        End Function

        Public Sub New()
            Views = New ObservableCollection(Of View)
            Conditions = New ObservableCollection(Of ExtOpeningAutoDimCond)
            ' A new option always starts with one condition that has an empty rule.
            Conditions.Add(New ExtOpeningAutoDimCond(Me, ""))
        End Sub
    End Class
End Namespace
