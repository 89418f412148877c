' Holds one filter for a batch property option: a list of conditions on element parameters and a
' readable text form of them. PrepareForEdit rebuilds each condition's selections (property,
' element, enum entry or yes/no value) from its stored ids and raw value, then calls
' UpdateFilterDisplay. UpdateFilterDisplay walks the same Conditions list and writes the finished
' text into FilterDisplay. IsLoading is True only while PrepareForEdit is running.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.Revit.DB

Namespace Models
Public Class BatchPropertyOptFilter
    Inherits DependencyObject
    ''' <summary>
    ''' Registered without metadata, so each of these properties reads Nothing until the constructor
    ''' assigns it.
    ''' </summary>
    Public Shared BatchPropertyOptProperty As DependencyProperty =
        DependencyProperty.Register("BatchPropertyOpt", GetType(BatchPropertyOpt), GetType(BatchPropertyOptFilter))
    Public Shared ConditionsProperty As DependencyProperty =
        DependencyProperty.Register("Conditions", GetType(ObservableCollection(Of BatchPropertyOptFilterCond)), GetType(BatchPropertyOptFilter))
    Public Shared FilterDisplayProperty As DependencyProperty =
                                           DependencyProperty.Register("FilterDisplay", GetType(String), GetType(BatchPropertyOptFilter))
    Public Property BatchPropertyOpt() As BatchPropertyOpt
        Get
            Return CType(GetValue(BatchPropertyOptProperty), BatchPropertyOpt)
        End Get
        Set(value As BatchPropertyOpt)
            SetValue(BatchPropertyOptProperty, value)
        End Set
    End Property
    Public Property Conditions() As ObservableCollection(Of BatchPropertyOptFilterCond)
        Get
            Return CType(GetValue(ConditionsProperty), ObservableCollection(Of BatchPropertyOptFilterCond))
        End Get
        Set(value As ObservableCollection(Of BatchPropertyOptFilterCond))
            SetValue(ConditionsProperty, value)
        End Set
    End Property
    Public Property FilterDisplay() As String
        Get
            Return CStr(GetValue(FilterDisplayProperty))
        End Get
        Set(value As String)
            SetValue(FilterDisplayProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' A plain field, not a dependency property. PrepareForEdit sets it True at its start and back
    ''' to False after the display is rebuilt, so it marks the span in which conditions are being
    ''' filled in rather than edited.
    ''' </summary>
    Public IsLoading As Boolean = False
    Public Sub PrepareForEdit(doc As Autodesk.Revit.DB.Document)
        IsLoading = True
        ' Candidate properties come from the option's PropertyOpt. When this list is empty, the
        ' conditions are left untouched and only the display is rebuilt.
        Dim propertyOptProperties As ObservableCollection(Of PropertyModel) = BatchPropertyOpt.PropertyOpt.Properties
        If propertyOptProperties.Count > 0 Then
            For Each cond As BatchPropertyOptFilterCond In Conditions
                If Not cond.ParameterId Is Nothing Then
                    ' Matched by integer id value. A condition whose ParameterId is not among the
                    ' option's properties falls through to the else branch and is repointed to the
                    ' first property.
                    Dim firstProp As IEnumerable(Of PropertyModel) = From pm As PropertyModel In propertyOptProperties Where pm.Parameter.Id.IntegerValue = cond.ParameterId.IntegerValue
                    If firstProp.Count > 0 Then
                        cond.SelProperty = firstProp(0)
                        ' Only one branch applies. ElementId parameters restore SelElemValue;
                        ' otherwise a non-empty enum list restores SelEnumValue; otherwise a
                        ' yes/no parameter restores YesNoValue. Any other parameter keeps only its
                        ' raw OptValue.
                        If cond.SelProperty.Parameter.StorageType = Autodesk.Revit.DB.StorageType.ElementId Then
                            If Not cond.ElementId Is Nothing Then
                                Dim firstElem As IEnumerable(Of Autodesk.Revit.DB.Element) = From tmpElem As Autodesk.Revit.DB.Element In cond.SelProperty.ElementValues Where tmpElem.Id.IntegerValue = cond.ElementId.IntegerValue
                                If firstElem.Count > 0 Then
                                    cond.SelElemValue = firstElem(0)
                                End If
                            End If
                        ElseIf cond.SelProperty.EnumValues.Count > 0 Then
                            ' OptValue must convert to an integer. For example, OptValue 3 selects
                            ' the enum entry whose Value is 3, and no match leaves SelEnumValue as
                            ' it was.
                            Dim firstOption As IEnumerable(Of EnumModel) = From tmpEnum As EnumModel In cond.SelProperty.EnumValues Where tmpEnum.Value = Convert.ToInt32(cond.OptValue)
                            If firstOption.Count > 0 Then cond.SelEnumValue = firstOption(0)
                        ElseIf cond.SelProperty.Parameter.Definition.GetDataType() = Autodesk.Revit.DB.SpecTypeId.Boolean.YesNo Then
                            cond.YesNoValue = CBool(cond.OptValue)
                        End If
                    Else
                        ' display arbitrary property
                        cond.SelProperty = propertyOptProperties(0)
                        ' ParameterId is overwritten too, so the stored condition now refers to
                        ' the first property and UpdateFilterDisplay names that parameter.
                        cond.ParameterId = propertyOptProperties(0).Parameter.Id
                    End If
                Else
                    ' display arbitrary property
                    cond.SelProperty = propertyOptProperties(0)
                    cond.ParameterId = propertyOptProperties(0).Parameter.Id
                End If
            Next
        End If
        ' Runs with the document, so element names come from the model by stored id rather than
        ' from SelElemValue.
        UpdateFilterDisplay(doc)
        IsLoading = False
    End Sub
    ''' <summary>
    ''' Builds text such as "WHERE Mark = A1 AND Comments &lt;&gt; x". A condition with no usable
    ''' ParameterId adds no text.
    ''' </summary>
    Public Sub UpdateFilterDisplay(Optional doc As Autodesk.Revit.DB.Document = Nothing)
        ' Stays empty when no condition has a valid ParameterId, which gives an empty
        ' FilterDisplay.
        Dim filter As String = ""
        For Each cond As BatchPropertyOptFilterCond In Conditions
            If Not cond.ParameterId Is Nothing Then
                If cond.ParameterId <> Autodesk.Revit.DB.ElementId.InvalidElementId Then
                    If String.IsNullOrEmpty(filter) Then
                        filter = "WHERE "
                    Else
                        filter &= " AND "
                    End If
                    ' The id is cast to BuiltInParameter; a shared or project parameter is found
                    ' among the element's parameters.
                    Dim param As Autodesk.Revit.DB.Parameter = ProjectTools.GetParameterById(cond.BatchPropertyOptFilter.BatchPropertyOpt.PropertyOpt.Elem, cond.ParameterId.IntegerValue)
                    filter &= param.Definition.Name
                    If cond.IsEqual Then filter &= " = " Else filter &= " <> "
                    If param.StorageType = StorageType.ElementId Then
                        If Not cond.ElementId Is Nothing Then
                            If cond.ElementId <> Autodesk.Revit.DB.ElementId.InvalidElementId Then
                                Dim elem As Element
                                ' Without a document, the element comes from the condition's
                                ' current selection; with one, it is fetched by the stored
                                ' ElementId.
                                If doc Is Nothing Then
                                    elem = cond.SelElemValue
                                Else
                                    elem = doc.GetElement(cond.ElementId)
                                End If
                                ' An element type shows as "FamilyName: Name", any other element
                                ' by its Name, and a missing element as "?".
                                Dim elemType As ElementType = TryCast(elem, ElementType)
                                If Not elemType Is Nothing Then
                                    filter &= elemType.FamilyName & ": " & elemType.Name
                                ElseIf Not elem Is Nothing Then
                                    filter &= elem.Name
                                Else
                                    filter &= "?"
                                End If
                            Else
                                filter &= "?"
                            End If
                        Else
                            filter &= "?"
                        End If
                    Else
                        ' Non-element parameters show their raw OptValue text, not the enum or
                        ' yes/no selection.
                        filter &= cond.OptValue
                    End If
                End If
            End If
        Next
        ' Assigned once after the loop, so bindings see only the finished text.
        FilterDisplay = filter
    End Sub

    Sub New(bpo As BatchPropertyOpt)
        BatchPropertyOpt = bpo
        ' Starts with an empty condition list, so calling UpdateFilterDisplay before any
        ' conditions are added yields an empty display.
        Conditions = New ObservableCollection(Of BatchPropertyOptFilterCond)
        FilterDisplay = ""
    End Sub
End Class
End Namespace
