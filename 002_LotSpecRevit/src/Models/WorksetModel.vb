Imports Autodesk.Revit.DB
Imports System.Windows

Namespace Models
    ''' <summary>
    ''' WorksetModel pairs a Revit Workset with a free-text rule, exposed as dependency properties
    ''' that a WPF view can bind to. As a DependencyObject, an instance is tied to the thread that
    ''' created it, and reading or writing its properties from another thread throws.
    ''' </summary>
    Public Class WorksetModel
        Inherits DependencyObject


        ' *  PROPERTY DECLARATIONS
        ' ********************************************************************************

        Public Shared WorksetProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Workset), GetType(Workset), GetType(WorksetModel))

        ''' <summary>
        ''' Rule is registered without metadata, so it defaults to Nothing. The constructor replaces
        ''' that with an empty string.
        ''' </summary>
        Public Shared RuleProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Rule), GetType(String), GetType(WorksetModel))


        ' *  PROPERTIES
        ' ********************************************************************************

        Public Property Workset() As Workset
            Get
                ' This returns the Workset passed to the constructor or set later, converted
                ' implicitly from Object.
                Return GetValue(WorksetProperty)
            End Get
            Set(value As Workset)
                SetValue(WorksetProperty, value)
            End Set
        End Property

        Public Property Rule() As String
            Get
                Return GetValue(RuleProperty)
            End Get
            Set(value As String)
                ' After construction, any string, including Nothing, can be set, so the
                ' empty-string starting value is not a lasting guarantee.
                SetValue(RuleProperty, value)
            End Set
        End Property

        ' ********************************************************************************
        Public Sub New(doc As Document, ws As Workset)
            ' The workset is stored as given; Nothing is accepted.
            Workset = ws
            ' Rule starts empty rather than Nothing, so comparisons and bound text need no null
            ' check.
            Rule = ""
        End Sub

    End Class
End Namespace
