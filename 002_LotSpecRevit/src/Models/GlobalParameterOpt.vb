Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.Revit.Attributes
Imports LotSpec.Common.Models

Namespace Models
    ''' <summary>
    ''' Holds one element, its list of conditions and the condition currently selected.
    ''' </summary>
    Public Class GlobalParameterOpt
        Inherits ObjectOptBase

        ' *  PROPERTY DECLARATIONS
        ' ********************************************************************************

        Public Shared ConditionsProperty As DependencyProperty =
            DependencyProperty.Register("Conditions", GetType(ObservableCollection(Of GlobalParameterOptCond)), GetType(GlobalParameterOpt))

        ''' <summary>
        ''' Both registrations in this class name their property with a string literal instead of
        ''' NameOf. Renaming Conditions or SelCond therefore needs the literal changed too, or
        ''' bindings by name stop matching. This field is ReadOnly, so it cannot be replaced after
        ''' type initialization, but the SelCond property itself stays settable.
        ''' </summary>
        Public Shared ReadOnly SelCondProperty As DependencyProperty =
            DependencyProperty.Register("SelCond", GetType(GlobalParameterOptCond), GetType(GlobalParameterOpt))

        ' *  PROPERTIES
        ' ********************************************************************************

        Public Property Conditions() As ObservableCollection(Of GlobalParameterOptCond)
            Get
                ' With no registered default, this returns Nothing for an instance whose
                ' constructor has not yet run the assignment below.
                Return GetValue(ConditionsProperty)
            End Get
            Set(value As ObservableCollection(Of GlobalParameterOptCond))
                SetValue(ConditionsProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' SelCond is not checked against Conditions. Any condition, or Nothing, can be stored, and
        ''' clearing Conditions does not reset it.
        ''' </summary>
        Public Property SelCond() As GlobalParameterOptCond
            Get
                Return GetValue(SelCondProperty)
            End Get
            Set(value As GlobalParameterOptCond)
                SetValue(SelCondProperty, value)
            End Set
        End Property


        ' ********************************************************************************
        Public Sub New(Optional _elem As Element = Nothing)
            MyBase.New()
            ' Elem is inherited from ObjectOptBase and is assigned only after the base constructor
            ' has finished. Each instance then gets its own Conditions collection, because the
            ' dependency property has no default collection to fall back on.
            Elem = _elem
            ' Conditions starts empty and SelCond stays Nothing until a caller picks one. Elem is
            ' Nothing when no element is passed.
            Conditions = New ObservableCollection(Of GlobalParameterOptCond)
        End Sub

    End Class

End Namespace
