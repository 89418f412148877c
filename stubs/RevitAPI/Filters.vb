' Stand-in for the Revit API (RevitAPI.dll): FilteredElementCollector, element filters and parameter filter rules.
Imports System.Collections.Generic

Namespace Autodesk.Revit.DB

    ''' <summary>Walks the document's elements (or those visible in one view) through the filters added so far.</summary>
    Public Class FilteredElementCollector
        Implements IEnumerable(Of Element)

        Private ReadOnly _doc As Document
        Private ReadOnly _view As View
        Private ReadOnly _filters As New List(Of Func(Of Element, Boolean))

        Public Sub New(doc As Document)
            _doc = doc
        End Sub

        Public Sub New(doc As Document, viewId As ElementId)
            _doc = doc
            _view = TryCast(doc.GetElement(viewId), View)
            If _view Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("viewId is not a view.")
        End Sub

        Private Function Add(f As Func(Of Element, Boolean)) As FilteredElementCollector
            _filters.Add(f)
            Return Me
        End Function

        Public Function OfClass(type As Type) As FilteredElementCollector
            ' Any type is accepted and matched with IsInstanceOfType, whereas Revit throws for
            ' types that exist only in the API and not in its native element model (such as Room),
            ' which must be collected through their native base class.
            Return Add(Function(e) type.IsInstanceOfType(e))
        End Function

        Public Function OfCategory(category As BuiltInCategory) As FilteredElementCollector
            Return Add(Function(e) e._categoryId = CInt(category))
        End Function

        Public Function OfCategoryId(categoryId As ElementId) As FilteredElementCollector
            Return Add(Function(e) e._categoryId = categoryId.IntegerValue)
        End Function

        Public Function WhereElementIsElementType() As FilteredElementCollector
            Return Add(Function(e) TypeOf e Is ElementType)
        End Function

        Public Function WhereElementIsNotElementType() As FilteredElementCollector
            Return Add(Function(e) Not TypeOf e Is ElementType)
        End Function

        Public Function WherePasses(filter As ElementFilter) As FilteredElementCollector
            Return Add(AddressOf filter.PassesFilter)
        End Function

        ''' <summary>In a sheet only the elements it owns are visible; in another view, its own elements and model elements not hidden in it.</summary>
        Private Function VisibleInView(e As Element) As Boolean
            If e._ownerViewId = _view.Id Then Return True
            If TypeOf _view Is ViewSheet OrElse e._ownerViewId <> ElementId.InvalidElementId Then Return False
            If TypeOf e Is ElementType OrElse TypeOf e Is View OrElse e._categoryId = -1 Then Return False
            Return Not e.IsHidden(_view)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Element) Implements IEnumerable(Of Element).GetEnumerator
            Dim items = _doc._elements.Values.ToList()
            ' Every element that passes is returned even when no filter was added, whereas Revit
            ' throws when a collector with no filter applied is iterated.
            Return items.Where(Function(e) (_view Is Nothing OrElse VisibleInView(e)) AndAlso _filters.All(Function(f) f(e))).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Function ToElements() As IList(Of Element)
            Return Me.ToList()
        End Function

    End Class

    Public MustInherit Class ElementFilter
        Private ReadOnly _inverted As Boolean

        Protected Sub New(inverted As Boolean)
            _inverted = inverted
        End Sub

        Protected MustOverride Function Matches(e As Element) As Boolean

        Public Function PassesFilter(e As Element) As Boolean
            Return Matches(e) Xor _inverted
        End Function

    End Class

    Public Class ElementClassFilter
        Inherits ElementFilter

        Private ReadOnly _type As Type

        Public Sub New(type As Type, Optional inverted As Boolean = False)
            MyBase.New(inverted)
            _type = type
        End Sub

        Protected Overrides Function Matches(e As Element) As Boolean
            Return _type.IsInstanceOfType(e)
        End Function
    End Class

    Public Class ElementCategoryFilter
        Inherits ElementFilter

        Private ReadOnly _category As Integer

        Public Sub New(category As BuiltInCategory, Optional inverted As Boolean = False)
            MyBase.New(inverted)
            _category = CInt(category)
        End Sub

        Public Sub New(categoryId As ElementId, Optional inverted As Boolean = False)
            MyBase.New(inverted)
            _category = categoryId.IntegerValue
        End Sub

        Protected Overrides Function Matches(e As Element) As Boolean
            Return e._categoryId = _category
        End Function
    End Class

    Public Class LogicalOrFilter
        Inherits ElementFilter

        Private ReadOnly _filters As List(Of ElementFilter)

        Public Sub New(filters As IList(Of ElementFilter))
            MyBase.New(False)
            _filters = filters.ToList()
        End Sub

        Public Sub New(filter1 As ElementFilter, filter2 As ElementFilter)
            Me.New(New List(Of ElementFilter) From {filter1, filter2})
        End Sub

        Protected Overrides Function Matches(e As Element) As Boolean
            Return _filters.Any(Function(f) f.PassesFilter(e))
        End Function
    End Class

    Public Class ElementWorksetFilter
        Inherits ElementFilter

        Private ReadOnly _workset As Integer

        Public Sub New(worksetId As WorksetId, Optional inverted As Boolean = False)
            MyBase.New(inverted)
            _workset = worksetId.IntegerValue
        End Sub

        Protected Overrides Function Matches(e As Element) As Boolean
            Return e._worksetId = _workset
        End Function
    End Class

    ''' <summary>Passes elements whose box lies inside the outline (within the tolerance).</summary>
    Public Class BoundingBoxIsInsideFilter
        Inherits ElementFilter

        Private ReadOnly _outline As Outline
        Private ReadOnly _tolerance As Double

        Public Sub New(outline As Outline, Optional tolerance As Double = 0, Optional inverted As Boolean = False)
            MyBase.New(inverted)
            _outline = outline
            _tolerance = tolerance
        End Sub

        Public Sub New(outline As Outline, inverted As Boolean)
            Me.New(outline, 0, inverted)
        End Sub

        Protected Overrides Function Matches(e As Element) As Boolean
            If e._box Is Nothing Then Return False
            Return _outline.Contains(e._box.Min, _tolerance) AndAlso _outline.Contains(e._box.Max, _tolerance)
        End Function
    End Class

    Public Class ElementParameterFilter
        Inherits ElementFilter

        Private ReadOnly _rules As List(Of FilterRule)

        Public Sub New(rule As FilterRule, Optional inverted As Boolean = False)
            MyBase.New(inverted)
            _rules = New List(Of FilterRule) From {rule}
        End Sub

        Public Sub New(rules As IList(Of FilterRule), Optional inverted As Boolean = False)
            MyBase.New(inverted)
            _rules = rules.ToList()
        End Sub

        Protected Overrides Function Matches(e As Element) As Boolean
            Return _rules.All(Function(r) r.Passes(e))
        End Function
    End Class

    ' ---- rules ----
    Public MustInherit Class FilterRule
        Friend MustOverride Function Passes(e As Element) As Boolean
    End Class

    Public Class ParameterValueProvider
        Public Sub New(parameterId As ElementId)
            Me.Parameter = parameterId
        End Sub

        Public ReadOnly Property Parameter As ElementId

        Friend Function GetParameter(e As Element) As Parameter
            Dim p As Parameter = Nothing
            e._params.TryGetValue(Parameter.IntegerValue, p)
            Return p
        End Function
    End Class

    Public MustInherit Class FilterNumericRuleEvaluator
        Friend MustOverride Function Evaluate(value As Double, ruleValue As Double) As Boolean
    End Class

    Public Class FilterNumericEquals
        Inherits FilterNumericRuleEvaluator

        Friend Overrides Function Evaluate(value As Double, ruleValue As Double) As Boolean
            Return value = ruleValue
        End Function
    End Class

    Public Class FilterNumericGreater
        Inherits FilterNumericRuleEvaluator

        Friend Overrides Function Evaluate(value As Double, ruleValue As Double) As Boolean
            Return value > ruleValue
        End Function
    End Class

    Public Class FilterElementIdRule
        Inherits FilterRule

        Private ReadOnly _provider As ParameterValueProvider
        Private ReadOnly _evaluator As FilterNumericRuleEvaluator
        Private ReadOnly _value As ElementId

        Public Sub New(valueProvider As ParameterValueProvider, evaluator As FilterNumericRuleEvaluator, ruleValue As ElementId)
            _provider = valueProvider
            _evaluator = evaluator
            _value = ruleValue
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Dim p = _provider.GetParameter(e)
            If p Is Nothing OrElse p.StorageType <> StorageType.ElementId Then Return False
            Return _evaluator.Evaluate(p.AsElementId().IntegerValue, _value.IntegerValue)
        End Function
    End Class

End Namespace
