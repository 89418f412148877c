' Describes a Revit parameter together with two lists of candidate values: Revit elements, and
' named integer values as EnumModel items. ProjectTools builds both lists from the document and
' the parameter. A Varies flag sits alongside them, and neither constructor sets it.
Imports System.Windows
Imports System.Collections.ObjectModel
Imports Autodesk.Revit.DB

Namespace Models

    ' ********************************************************************************
    Public Class PropertyModel
        Inherits DependencyObject


        ' *  PROPERTY DECLARATIONS
        ' ********************************************************************************

        Public Shared ParameterProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Parameter), GetType(Parameter), GetType(PropertyModel))

        ''' <summary>
        ''' Varies defaults to False and changes only when a caller sets it.
        ''' </summary>
        Public Shared VariesProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Varies), GetType(Boolean), GetType(PropertyModel))

        Public Shared ElementValuesProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(ElementValues), GetType(ObservableCollection(Of Element)), GetType(PropertyModel))

        Public Shared EnumValuesProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(EnumValues), GetType(ObservableCollection(Of EnumModel)), GetType(PropertyModel))


        ' *  PROPERTIES
        ' ********************************************************************************

        Public Property Parameter() As Parameter
            Get
                Return GetValue(ParameterProperty)
            End Get
            Set(value As Parameter)
                SetValue(ParameterProperty, value)
            End Set
        End Property

        Public Property Varies() As Boolean
            Get
                Return GetValue(VariesProperty)
            End Get
            Set(value As Boolean)
                SetValue(VariesProperty, value)
            End Set
        End Property

        Public Property ElementValues() As ObservableCollection(Of Element)
            Get
                Return GetValue(ElementValuesProperty)
            End Get
            Set(value As ObservableCollection(Of Element))
                SetValue(ElementValuesProperty, value)
            End Set
        End Property

        Public Property EnumValues() As ObservableCollection(Of EnumModel)
            Get
                Return GetValue(EnumValuesProperty)
            End Get
            Set(value As ObservableCollection(Of EnumModel))
                SetValue(EnumValuesProperty, value)
            End Set
        End Property


        ' ********************************************************************************
        Public Sub New()
            ' Both lists start empty, so bindings and callers can add items without checking for
            ' Nothing.
            ElementValues = New ObservableCollection(Of Element)
            EnumValues = New ObservableCollection(Of EnumModel)

        End Sub

        ' ********************************************************************************
        Public Sub New(doc As Document, p As Parameter)
            Parameter = p
            ' The helper results are copied into new observable collections, so items added here
            ' raise change notices for the interface.
            ElementValues = New ObservableCollection(Of Element)(ProjectTools.GetParameterElementValues(doc, p))
            ' The document is used only to build ElementValues; EnumValues depends on the
            ' parameter alone.
            EnumValues = New ObservableCollection(Of EnumModel)(ProjectTools.GetParameterEnumValues(p))

        End Sub

    End Class

End Namespace
