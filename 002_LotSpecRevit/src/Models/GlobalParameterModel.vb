' Wraps a Revit global parameter for display, keeping the parameter itself, its name, the
' document's units and a text form of its current value. The parameterless constructor gives an
' empty placeholder. The document-based constructor reads everything from the parameter once, so
' later changes in the model are not picked up, because nothing reads the parameter again.
Imports System.Windows
Imports Autodesk.Revit.DB

Namespace Models

    Public Class GlobalParameterModel
        Inherits DependencyObject


        ' *  PROPERTY DECLARATIONS
        ' ********************************************************************************

        Public Shared GlobalParameterProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(GlobalParameter), GetType(GlobalParameter), GetType(GlobalParameterModel))

        Public Shared NameProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Name), GetType(String), GetType(GlobalParameterModel))

        Public Shared ValueAsStringProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(ValueAsString), GetType(String), GetType(GlobalParameterModel))

        ''' <summary>
        ''' Holds the Units object of the whole document, which is read from the document rather
        ''' than from the parameter.
        ''' </summary>
        Public Shared UnitsProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Units), GetType(Units), GetType(GlobalParameterModel))


        ' *  PROPERTIES
        ' ********************************************************************************

        Public Property GlobalParameter() As GlobalParameter
            Get
                Return GetValue(GlobalParameterProperty)
            End Get
            Set(value As GlobalParameter)
                SetValue(GlobalParameterProperty, value)
            End Set
        End Property

        Public Property Name() As String
            Get
                Return GetValue(NameProperty)
            End Get
            Set(value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

        Public Property ValueAsString() As String
            Get
                Return GetValue(ValueAsStringProperty)
            End Get
            Set(value As String)
                SetValue(ValueAsStringProperty, value)
            End Set
        End Property

        Public Property Units() As Units
            Get
                Return GetValue(UnitsProperty)
            End Get
            Set(value As Units)
                SetValue(UnitsProperty, value)
            End Set
        End Property

        ' ********************************************************************************
        Public Sub New()
            ' Empty strings rather than Nothing, so bound text shows blank; GlobalParameter and
            ' Units stay unset.
            Name = ""
            ValueAsString = ""
        End Sub

        ' ********************************************************************************
        Public Sub New(doc As Document, gp As GlobalParameter)
            GlobalParameter = gp
            ' The name comes from the parameter's definition.
            Dim definition = gp.GetDefinition()

            Name = definition.Name
            Units = doc.GetUnits()

            ' The value is a ParameterValue subclass, and only the three types tested below are
            ' turned into text.
            Dim val = gp.GetValue

            ' Any other value type leaves ValueAsString as Nothing.
            If TypeOf val Is StringParameterValue Then
                Dim strParamValue = CType(val, StringParameterValue)
                ValueAsString = strParamValue.Value

            ElseIf TypeOf val Is IntegerParameterValue Then
                Dim nbrParamValue = CType(val, IntegerParameterValue)
                ' Integer and double values become text through VB's implicit conversion, which
                ' uses the current culture. For example, 2.5 gives "2.5" or "2,5" depending on
                ' culture, and it is the raw stored number, not formatted with Units.
                ValueAsString = nbrParamValue.Value

            ElseIf TypeOf val Is DoubleParameterValue Then
                Dim nbrParamValue = CType(val, DoubleParameterValue)
                ValueAsString = nbrParamValue.Value
            End If


        End Sub


    End Class

End Namespace
