' Pairs a display name with an integer value as a bindable WPF object, so lists of
' enumeration-like choices can be shown and selected in the interface.
Imports System.Windows
Namespace Models

    ' ********************************************************************************
    Public Class EnumModel
        Inherits DependencyObject

        ' *  PROPERTY DECLARATIONS
        ' ********************************************************************************

        Public Shared NameProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Name), GetType(String), GetType(EnumModel))

        ''' <summary>
        ''' Both properties are registered without metadata, so an unset Value reads as 0 and an
        ''' unset Name reads as Nothing.
        ''' </summary>
        Public Shared ValueProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Value), GetType(Integer), GetType(EnumModel))


        ' *  PROPERTIES
        ' ********************************************************************************

        Public Property Name() As String
            Get
                Return GetValue(NameProperty)
            End Get
            Set(value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

        Public Property Value() As Integer
            Get
                ' The getter returns the Object from GetValue and relies on VB's implicit
                ' conversion to Integer, so only integers should be stored here.
                Return GetValue(ValueProperty)
            End Get
            Set(value As Integer)
                SetValue(ValueProperty, value)
            End Set
        End Property

        ' ********************************************************************************
        Public Sub New(_name As String, _value As Integer)
            ' Both values go through the dependency properties, so bindings see them as soon as
            ' the object is constructed.
            Name = _name
            Value = _value
        End Sub

    End Class

End Namespace
