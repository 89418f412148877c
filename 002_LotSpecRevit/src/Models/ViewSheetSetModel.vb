' Wraps a Revit view sheet set and a copy of its name as bindable properties. The name is read
' once at construction and does not follow a later rename of the set.
Imports Autodesk.Revit.DB


Imports System.Windows

Namespace Models

    Public Class ViewSheetSetModel
        Inherits DependencyObject

        ' ***********************************************
        '  PROPERTY DECLARATIONS
        ' ***********************************************

        Public Shared ViewSheetSetProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(ViewSheetSet), GetType(ViewSheetSet), GetType(ViewSheetSetModel))

        Public Shared NameProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Name), GetType(String), GetType(ViewSheetSetModel))


        ' ***********************************************
        '  PROPERTIES
        ' ***********************************************

        Public Property ViewSheetSet() As ViewSheetSet
            Get
                Return GetValue(ViewSheetSetProperty)
            End Get
            Set(value As ViewSheetSet)
                SetValue(ViewSheetSetProperty, value)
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


        ' ***********************************************
        Public Sub New()
            ' The parameterless constructor gives a placeholder with no sheet set and an empty
            ' name, so bound text shows blank.
            ViewSheetSet = Nothing
            Name = ""
        End Sub

        ' ***********************************************
        Public Sub New(vss As ViewSheetSet)
            ViewSheetSet = vss
            ' vss must not be Nothing, because its name is read here.
            Name = vss.Name
        End Sub

    End Class


End Namespace
