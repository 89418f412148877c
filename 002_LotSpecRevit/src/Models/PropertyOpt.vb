' Models a property option: a host element plus an ordered list of conditions, each saying that
' when a rule holds, a chosen parameter takes a value. PrepareForEdit loads the element's
' parameters, flags those whose values differ across Elems, and rebinds saved conditions to the
' loaded properties. IsLoading is raised during that step so the change callbacks in
' PropertyOptCond leave stored ids and values alone. Outside loading, those callbacks keep
' ParameterId, ElementId and OptValue in step with the selections made in the UI. FindDuplicate
' matches options by element type, category and conditions, and UpdateConditionDisplay builds the
' readable "IF ... THEN ..." text.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows


Namespace Models

    Public Class PropertyOpt
        Inherits ObjectOptBase

        ''' <summary>
        ''' While True, every PropertyOptCond change callback returns at once. PrepareForEdit sets
        ''' it at the start and clears it at the end.
        ''' </summary>
        Public IsLoading As Boolean = False


        Public Shared ReadOnly PropertiesProperty As DependencyProperty =
            DependencyProperty.Register("Properties", GetType(ObservableCollection(Of PropertyModel)), GetType(PropertyOpt))
        Public Shared ConditionsProperty As DependencyProperty =
            DependencyProperty.Register("Conditions", GetType(ObservableCollection(Of PropertyOptCond)), GetType(PropertyOpt))
        Public Shared ReadOnly SelCondProperty As DependencyProperty =
            DependencyProperty.Register("SelCond", GetType(PropertyOptCond), GetType(PropertyOpt))

        Public Property Properties As ObservableCollection(Of PropertyModel)
            Get
                Return GetValue(PropertiesProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of PropertyModel))
                SetValue(PropertiesProperty, value)
            End Set
        End Property

        Public Property Conditions As ObservableCollection(Of PropertyOptCond)
            Get
                Return GetValue(ConditionsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of PropertyOptCond))
                SetValue(ConditionsProperty, value)
            End Set
        End Property

        Public Property SelCond As PropertyOptCond
            Get
                Return GetValue(SelCondProperty)
            End Get
            Set(ByVal value As PropertyOptCond)
                SetValue(SelCondProperty, value)
            End Set
        End Property

        Public m_Handler As EditPropertyOptHandler
        Public m_ExEvent As ExternalEvent

        Public Function FindDuplicate(ByVal DistinctOpts As List(Of PropertyOpt), Optional doc As Document = Nothing, Optional ps As ProjectSettings = Nothing) As PropertyOpt
            If ps Is Nothing Then ps = New ProjectSettings()
            For Each opt In DistinctOpts
                ' Only options whose element has the same runtime type and the same category id
                ' are compared at all.
                If opt.Elem.GetType.Equals(Elem.GetType) AndAlso opt.Elem.Category.Id.IntegerValue = Elem.Category.Id.IntegerValue Then
                    If opt.Conditions.Count = Conditions.Count Then
                        Dim hasMatching As Boolean = True
                        For i As Integer = 0 To opt.Conditions.Count - 1
                            Dim oldCond = opt.Conditions(i)
                            Dim newCond = Conditions(i)
                            ' The rule is compared case-insensitively. OptValue is compared as a
                            ' plain string, so "1" and "01" differ.
                            If oldCond.Rule.ToLower <> newCond.Rule.ToLower OrElse oldCond.OptValue <> newCond.OptValue Then
                                hasMatching = False
                                Exit For
                            ElseIf (oldCond.ParameterId Is Nothing And newCond.ParameterId IsNot Nothing) OrElse (oldCond.ParameterId IsNot Nothing And newCond.ParameterId Is Nothing) Then
                                hasMatching = False
                                Exit For
                            ElseIf (oldCond.ElementId Is Nothing And newCond.ElementId IsNot Nothing) OrElse (oldCond.ElementId IsNot Nothing And newCond.ElementId Is Nothing) Then
                                hasMatching = False
                                Exit For
                            ElseIf oldCond.ParameterId IsNot Nothing And newCond.ParameterId IsNot Nothing AndAlso oldCond.ParameterId.IntegerValue <> newCond.ParameterId.IntegerValue Then
                                hasMatching = False
                                Exit For
                            ElseIf oldCond.ElementId IsNot Nothing And newCond.ElementId IsNot Nothing AndAlso oldCond.ElementId.IntegerValue <> newCond.ElementId.IntegerValue Then
                                hasMatching = False
                                Exit For
                            End If
                        Next
                        If hasMatching Then
                            ' Without a document, a match on the conditions alone is returned.
                            ' Otherwise the label grouping must also succeed.
                            If doc Is Nothing OrElse OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, opt.Elem) Then
                                Return opt
                            End If
                        End If
                    End If
                End If
            Next
            Return Nothing
        End Function


        ''' <summary>
        ''' Fills Properties from the host element and restores each condition's UI selections from
        ''' its stored ids and values. Nothing in this method pushes values back through the
        ''' callbacks.
        ''' </summary>
        Public Sub PrepareForEdit(ByVal doc As Document)
            IsLoading = True
            Properties = New ObservableCollection(Of PropertyModel)(ProjectTools.GetElementProperties(doc, Elem))
            ' Iterates a copy of the list because Properties.Remove is called inside the loop.
            For Each p In Properties.ToList
                Dim varies As Boolean = False
                For Each item In Elems
                    Dim pValue = ProjectTools.GetParameterById(item, p.Parameter.Id.IntegerValue)
                    ' A parameter that is missing on any element in Elems is dropped, since the
                    ' option could not apply to all of them.
                    If pValue Is Nothing Then
                        Properties.Remove(p)
                        Exit For
                    Else
                        ' Compares the host element's value with each element in turn, and the
                        ' first difference stops the scan. For example, widths of 3.0, 3.0 and 3.5
                        ' mark Width as varying on the third element.
                        If pValue.StorageType = StorageType.ElementId Then
                            If p.Parameter.AsElementId.IntegerValue <> pValue.AsElementId.IntegerValue Then
                                varies = True
                            End If
                        ElseIf p.Parameter.StorageType = StorageType.Integer Then
                            If p.Parameter.AsInteger <> pValue.AsInteger Then
                                varies = True
                            End If
                        ElseIf p.Parameter.StorageType = StorageType.Double Then
                            If p.Parameter.AsDouble <> pValue.AsDouble Then
                                varies = True
                            End If
                        ElseIf p.Parameter.StorageType = StorageType.String Then
                            If p.Parameter.AsString <> pValue.AsString Then
                                varies = True
                            End If
                        End If
                        If varies Then
                            Exit For
                        End If
                    End If
                Next
                ' Varies is only ever set to True here and is never reset to False.
                If varies Then
                    p.Varies = True
                End If
            Next

            ' With no properties left, the conditions are not rebound and their display text is
            ' not rebuilt.
            If Properties.Count > 0 Then
                For Each cond In Conditions
                    If cond.ParameterId IsNot Nothing Then
                        Dim selProperties = Properties.Where(Function(pm) pm.Parameter.Id.IntegerValue = cond.ParameterId.IntegerValue)
                        If selProperties.Count > 0 Then
                            cond.SelProperty = selProperties(0)
                            If cond.SelProperty.Parameter.StorageType = StorageType.ElementId Then
                                If cond.ElementId IsNot Nothing Then
                                    ' The stored ElementId is matched by integer value against the
                                    ' element values the property offers.
                                    Dim selValues = cond.SelProperty.ElementValues.Where(Function(tmpElem) tmpElem.Id.IntegerValue = cond.ElementId.IntegerValue)
                                    If selValues.Count > 0 Then
                                        cond.SelElemValue = selValues(0)
                                    End If
                                End If
                            ElseIf cond.SelProperty.EnumValues.Count > 0 Then
                                Dim enumInt As Integer
                                ' Enum choices are stored as integer text in OptValue. For
                                ' example, "2" selects the EnumModel whose Value is 2, while
                                ' non-numeric text leaves SelEnumValue unset.
                                If Integer.TryParse(cond.OptValue, enumInt) Then
                                    Dim selValues = cond.SelProperty.EnumValues.Where(Function(tmpEnum) tmpEnum.Value = enumInt)
                                    If selValues.Count > 0 Then
                                        cond.SelEnumValue = selValues(0)
                                    End If
                                End If
                            ElseIf cond.SelProperty.Parameter.Definition.GetDataType = SpecTypeId.Boolean.YesNo Then
                                ' OptValue holds "0" or "1", which VB's implicit string-to-Boolean
                                ' conversion turns into False or True.
                                cond.YesNoValue = cond.OptValue
                            End If
                        Else
                            ' A saved parameter that is no longer offered falls back to the first
                            ' property. ParameterId, ElementId and OptValue are set by hand because
                            ' the change callback is suppressed while loading.
                            cond.SelProperty = Properties(0)
                            cond.ParameterId = Properties(0).Parameter.Id
                            cond.ElementId = Nothing
                            ' "0" matches what OnSelPropertyChanged writes for a fresh Yes/No
                            ' selection, where Convert.ToInt32(False) gives 0.
                            cond.OptValue = If(Properties(0).Parameter.Definition.GetDataType = SpecTypeId.Boolean.YesNo, "0", "")
                        End If
                    Else
                        ' A condition with no saved parameter gets the first property. Its
                        ' ElementId and OptValue are left as they were.
                        cond.SelProperty = Properties(0)
                        cond.ParameterId = Properties(0).Parameter.Id
                    End If
                    ' Passing the document makes the display read the element value through the
                    ' stored ElementId rather than through SelElemValue.
                    cond.UpdateConditionDisplay(doc)
                Next
            End If
            IsLoading = False
        End Sub
        ''' <summary>
        ''' A new option always starts with one condition linked back to it, so the condition's
        ''' callbacks can read IsLoading.
        ''' </summary>
        Public Sub New(Optional _elem As Element = Nothing)
            Elem = _elem
            Properties = New ObservableCollection(Of PropertyModel)
            Conditions = New ObservableCollection(Of PropertyOptCond)
            Conditions.Add(New PropertyOptCond(Me))
        End Sub
    End Class

    ''' <summary>
    ''' One condition of a PropertyOpt. ParameterId, ElementId and OptValue are the stored values,
    ''' while SelProperty, SelElemValue, SelEnumValue and YesNoValue are the UI selections. The
    ''' change callbacks copy selections into the stored values unless the owning option is loading.
    ''' </summary>
    Public Class PropertyOptCond
        Inherits DependencyObject

        ''' <summary>
        ''' These are plain fields rather than dependency properties, so changing them raises no
        ''' binding notifications.
        ''' </summary>
        Public ParameterId As ElementId
        Public ElementId As ElementId

        Public Shared InitialParameterProperty As DependencyProperty =
            DependencyProperty.Register("InitialParameter", GetType(Parameter), GetType(PropertyOptCond))
        Public Shared InitialOptValueProperty As DependencyProperty =
            DependencyProperty.Register("InitialOptValue", GetType(String), GetType(PropertyOptCond))
        Public Shared PropertyOptProperty As DependencyProperty =
            DependencyProperty.Register("PropertyOpt", GetType(PropertyOpt), GetType(PropertyOptCond))
        Public Shared RuleProperty As DependencyProperty =
            DependencyProperty.Register("Rule", GetType(String), GetType(PropertyOptCond))
        ''' <summary>
        ''' Each FrameworkPropertyMetadata callback runs only when the new value differs from the
        ''' old one.
        ''' </summary>
        Public Shared SelPropertyProperty As DependencyProperty =
            DependencyProperty.Register("SelProperty", GetType(PropertyModel), GetType(PropertyOptCond),
                                        New FrameworkPropertyMetadata(AddressOf OnSelPropertyChanged))
        Public Shared SelElemValueProperty As DependencyProperty =
            DependencyProperty.Register("SelElemValue", GetType(Element), GetType(PropertyOptCond),
                                        New FrameworkPropertyMetadata(AddressOf OnSelElemValueChanged))
        Public Shared SelEnumValueProperty As DependencyProperty =
            DependencyProperty.Register("SelEnumValue", GetType(EnumModel), GetType(PropertyOptCond),
                                        New FrameworkPropertyMetadata(AddressOf OnSelEnumValueChanged))
        Public Shared YesNoValueProperty As DependencyProperty =
            DependencyProperty.Register("YesNoValue", GetType(Boolean), GetType(PropertyOptCond),
                                        New FrameworkPropertyMetadata(AddressOf OnYesNoValueChanged))
        Public Shared OptValueProperty As DependencyProperty =
            DependencyProperty.Register("OptValue", GetType(String), GetType(PropertyOptCond))
        Public Shared ConditionDisplayProperty As DependencyProperty =
            DependencyProperty.Register("ConditionDisplay", GetType(String), GetType(PropertyOptCond))

        Public Property InitialParameter As Parameter
            Get
                Return GetValue(InitialParameterProperty)
            End Get
            Set(ByVal value As Parameter)
                SetValue(InitialParameterProperty, value)
            End Set
        End Property
        Public Property InitialOptValue As String
            Get
                Return GetValue(InitialOptValueProperty)
            End Get
            Set(ByVal value As String)
                SetValue(InitialOptValueProperty, value)
            End Set
        End Property

        Public Property PropertyOpt As PropertyOpt
            Get
                Return GetValue(PropertyOptProperty)
            End Get
            Set(ByVal value As PropertyOpt)
                SetValue(PropertyOptProperty, value)
            End Set
        End Property
        Public Property Rule As String
            Get
                Return GetValue(RuleProperty)
            End Get
            Set(ByVal value As String)
                SetValue(RuleProperty, value)
            End Set
        End Property

        Public Property SelProperty As PropertyModel
            Get
                Return GetValue(SelPropertyProperty)
            End Get
            Set(ByVal value As PropertyModel)
                SetValue(SelPropertyProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Picking a new parameter resets every value selection. ElementId and OptValue are also
        ''' written directly because the nested callbacks fire only on a real change. For example,
        ''' when SelElemValue is already Nothing, OnSelElemValueChanged does not run.
        ''' </summary>
        Private Shared Sub OnSelPropertyChanged(ByVal d As DependencyObject,
                                                ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
            Dim cond = CType(d, PropertyOptCond)
            If cond.PropertyOpt.IsLoading Then Return
            If cond.SelProperty?.Parameter IsNot Nothing Then
                cond.ParameterId = cond.SelProperty.Parameter.Id
            Else
                cond.ParameterId = Nothing
            End If
            cond.SelElemValue = Nothing
            cond.ElementId = Nothing
            cond.SelEnumValue = Nothing
            cond.YesNoValue = False
            If cond.SelProperty?.Parameter IsNot Nothing AndAlso cond.SelProperty.Parameter.Definition.GetDataType = SpecTypeId.Boolean.YesNo Then
                ' YesNoValue was just set to False, so a Yes/No parameter starts with OptValue
                ' "0". Any other parameter starts with an empty string.
                cond.OptValue = Convert.ToInt32(cond.YesNoValue).ToString
            Else
                cond.OptValue = ""
            End If
        End Sub

        Public Property SelElemValue As Element
            Get
                Return GetValue(SelElemValueProperty)
            End Get
            Set(ByVal value As Element)
                SetValue(SelElemValueProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Copies the chosen element's id into ElementId, and clearing the selection clears the id.
        ''' </summary>
        Private Shared Sub OnSelElemValueChanged(ByVal d As DependencyObject,
                                                 ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
            Dim cond = CType(d, PropertyOptCond)
            If cond.PropertyOpt.IsLoading Then Return
            If cond.SelElemValue IsNot Nothing Then
                cond.ElementId = cond.SelElemValue.Id
            Else
                cond.ElementId = Nothing
            End If
        End Sub

        Public Property SelEnumValue As EnumModel
            Get
                Return GetValue(SelEnumValueProperty)
            End Get
            Set(ByVal value As EnumModel)
                SetValue(SelEnumValueProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Only a non-null choice writes OptValue as the enum's integer text, so clearing the
        ''' selection leaves the last value in place.
        ''' </summary>
        Private Shared Sub OnSelEnumValueChanged(ByVal d As DependencyObject,
                                                 ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
            Dim cond = CType(d, PropertyOptCond)
            If cond.PropertyOpt.IsLoading Then Return
            If cond.SelEnumValue IsNot Nothing Then
                cond.OptValue = cond.SelEnumValue.Value.ToString()
            End If
        End Sub

        Public Property YesNoValue As Boolean
            Get
                Return GetValue(YesNoValueProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(YesNoValueProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Writes "1" or "0", but only when the selected parameter is of Yes/No type.
        ''' </summary>
        Private Shared Sub OnYesNoValueChanged(ByVal d As DependencyObject,
                                               ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
            Dim cond = CType(d, PropertyOptCond)
            If cond.PropertyOpt.IsLoading Then Return
            If cond.SelProperty?.Parameter IsNot Nothing AndAlso cond.SelProperty.Parameter.Definition.GetDataType = SpecTypeId.Boolean.YesNo Then
                cond.OptValue = Convert.ToInt32(cond.YesNoValue).ToString
            End If
        End Sub

        Public Property OptValue As String
            Get
                Return GetValue(OptValueProperty)
            End Get
            Set(ByVal value As String)
                SetValue(OptValueProperty, value)
            End Set
        End Property
        Public Property ConditionDisplay As String
            Get
                Return GetValue(ConditionDisplayProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ConditionDisplayProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Builds text of the form "IF rule THEN name = value". For example, Rule "A", parameter
        ''' Mark and OptValue "X" give "IF A THEN Mark = X". An element value that is an ElementType
        ''' shows as "FamilyName: TypeName".
        ''' </summary>
        Public Sub UpdateConditionDisplay(Optional doc As Document = Nothing)
            Dim conDisp As String = ""
            conDisp = $"IF {Rule} THEN "
            ' Without a usable ParameterId, the text stops at "IF rule THEN ". The parameter is
            ' looked up on the owning option's element.
            If ParameterId IsNot Nothing AndAlso ParameterId <> ElementId.InvalidElementId Then
                Dim param = ProjectTools.GetParameterById(PropertyOpt.Elem, ParameterId.IntegerValue)
                conDisp &= $"{param.Definition.Name} = "
                If param.StorageType = StorageType.ElementId Then
                    If ElementId IsNot Nothing AndAlso ElementId <> ElementId.InvalidElementId Then
                        ' Without a document, the selected element is used. With one, the stored
                        ' ElementId is looked up, and an id the document cannot resolve adds no
                        ' value text.
                        Dim paramValue = If(doc Is Nothing, SelElemValue, doc.GetElement(ElementId))
                        Dim type = TryCast(paramValue, ElementType)
                        If type IsNot Nothing Then
                            conDisp &= $"{type.FamilyName}: {type.Name}"
                        ElseIf paramValue IsNot Nothing Then
                            conDisp &= $"{paramValue.Name}"
                        End If
                    End If
                Else
                    conDisp &= OptValue
                End If
            End If
            ConditionDisplay = conDisp
        End Sub
        ''' <summary>
        ''' This constructor leaves PropertyOpt and Rule unset.
        ''' </summary>
        Public Sub New()
            OptValue = ""
            ConditionDisplay = ""
        End Sub
        ''' <summary>
        ''' Links the condition to its option so the change callbacks and UpdateConditionDisplay can
        ''' reach the option's IsLoading flag and element.
        ''' </summary>
        Public Sub New(ByVal po As PropertyOpt, Optional r As String = "")
            PropertyOpt = po
            OptValue = ""
            ConditionDisplay = ""
            Rule = r
        End Sub
    End Class
End Namespace
