' Represents a text option on a Revit element as an ordered list of TextOptCond entries plus a
' selected condition, and detects when another text option is equivalent. FindDuplicate compares
' conditions position by position. When a document is given, it also asks
' OptionLabelTools.GroupInPlaceOptionLabels about the two elements before reporting a match.
Imports LotSpec.Revit.ModelParams
Imports LotSpec.Revit.EventHandlers
Imports System.Windows
Imports System.Collections.ObjectModel

Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models
Imports Autodesk.Revit.DB

Namespace Models
Public Class TextOpt
    Inherits ObjectOptBase

    Public Shared ConditionsProperty As DependencyProperty = DependencyProperty.Register("Conditions", GetType(ObservableCollection(Of TextOptCond)), GetType(TextOpt))
    Public Property Conditions As ObservableCollection(Of TextOptCond)
        Get
            Return GetValue(ConditionsProperty)
        End Get
        Set(value As ObservableCollection(Of TextOptCond))
            SetValue(ConditionsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelCondProperty As DependencyProperty = DependencyProperty.Register("SelCond", GetType(TextOptCond), GetType(TextOpt))
    Public Property SelCond As TextOptCond
        Get
            Return GetValue(SelCondProperty)
        End Get
        Set(value As TextOptCond)
            SetValue(SelCondProperty, value)
        End Set
    End Property

    Public IsLoading As Boolean = False

    Public m_Handler As EditTextOptHandler
    Public m_ExEvent As ExternalEvent

    ''' <summary>
    ''' Returns the first entry in DistinctOpts whose conditions equal these at every index, or
    ''' Nothing if none does. Order matters: [A, B] does not match [B, A].
    ''' </summary>
    Function FindDuplicate(DistinctOpts As List(Of TextOpt), Optional doc As Document = Nothing, Optional ps As ProjectSettings = Nothing) As TextOpt
        If ps Is Nothing Then ps = New ProjectSettings

        For Each _o As TextOpt In DistinctOpts
            If _o.Conditions.Count <> Conditions.Count Then Continue For

            'textopts with different condition counts cannot match
            Dim match As Boolean = True

            For _i As Integer = 0 To _o.Conditions.Count - 1
                Dim _oOptCond = _o.Conditions(_i)
                Dim _optCond = Conditions(_i)
                ' Rule is compared ignoring case, so "Lot" matches "LOT"; prefix, text, suffix and
                ' ReplaceText must be identical. A Nothing Rule would throw here.
                If _oOptCond.Rule.ToLower = _optCond.Rule.ToLower AndAlso
                    _oOptCond.Prefix = _optCond.Prefix AndAlso
                    _oOptCond.Text = _optCond.Text AndAlso
                    _oOptCond.Suffix = _optCond.Suffix AndAlso
                    _oOptCond.ReplaceText = _optCond.ReplaceText Then Continue For
                match = False
                Exit For
            Next

            'at this point, a matching condition was found for the textopt.  check the elems
            If match Then
                ' With no document, matching conditions are enough. With one, the grouping call
                ' must also return True, or the search moves on to the next option.
                If doc Is Nothing OrElse OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, _o.Elem) Then Return _o
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Every new option starts with one empty-rule condition linked back to it.
    ''' </summary>
    Sub New(Optional _elem As Element = Nothing)
        Elem = _elem
        Conditions = New ObservableCollection(Of TextOptCond)
        Conditions.Add(New TextOptCond(Me))
    End Sub
End Class
End Namespace
