Imports System.Windows

Namespace Models
''' <summary>
''' Holds a unit's name and its lot spec file.
''' </summary>
Public Class BuildingUnit
    Inherits DependencyObject
    ''' <summary>
    ''' The field is ReadOnly, so this key cannot be swapped after registration. The registered
    ''' default is Nothing.
    ''' </summary>
    Public Shared ReadOnly LotSpecFileProperty As DependencyProperty =
                                          DependencyProperty.Register("LotSpecFile", GetType(String), GetType(BuildingUnit))
    Public Property LotSpecFile() As String
        Get
            Return CStr(GetValue(LotSpecFileProperty))
        End Get
        Set(value As String)
            SetValue(LotSpecFileProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The wrapper named Name reads and writes through this key, and bindings use the registered
    ''' name "Name".
    ''' </summary>
    Public Shared ReadOnly NameProperty As DependencyProperty =
                                          DependencyProperty.Register("Name", GetType(String), GetType(BuildingUnit))
    Public Property Name() As String
        Get
            Return CStr(GetValue(NameProperty))
        End Get
        Set(value As String)
            SetValue(NameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Both strings start as "" rather than Nothing.
    ''' </summary>
    Public Sub New()
        ' Without these lines both properties would return the registered default of Nothing.
        LotSpecFile = ""
        Name = ""
    End Sub

End Class
End Namespace
