' Copies the integer id, definition name and storage type of a Revit parameter into bindable
' properties, so the interface can list parameters without holding the Parameter itself. The
' values are read once in the constructor and do not follow later changes to the parameter.
Imports Autodesk.Revit.DB

Imports System.Windows


Namespace Models

    ' ********************************************************************************
    Public Class ParameterModel
        Inherits DependencyObject

        ' *  DECLARATIONS
        ' ********************************************************************************

        Public Shared IdProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Id), GetType(Integer), GetType(ParameterModel))

        Public Shared NameProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Name), GetType(String), GetType(ParameterModel))

        ''' <summary>
        ''' An unset StorageType reads as the enum's zero value, StorageType.None, which is the case
        ''' after the parameterless constructor.
        ''' </summary>
        Public Shared StorageTypeProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(StorageType), GetType(StorageType), GetType(ParameterModel))


        ' *  PROPERTIES
        ' ********************************************************************************

        Public Property Id() As Integer
            Get
                Return GetValue(IdProperty)
            End Get
            Set(value As Integer)
                SetValue(IdProperty, value)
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

        Public Property StorageType() As StorageType
            Get
                Return GetValue(StorageTypeProperty)
            End Get
            Set(value As StorageType)
                SetValue(StorageTypeProperty, value)
            End Set
        End Property

        ' ********************************************************************************
        Public Sub New()
        End Sub

        ' ********************************************************************************
        Public Sub New(param As Parameter)
            ' Id is the integer form of the parameter's ElementId, and built-in parameters have
            ' negative ids.
            Id = param.Id.IntegerValue
            Name = param.Definition.Name
            StorageType = param.StorageType
        End Sub


    End Class


End Namespace
