' A bindable record of one reported error, with text fields for type, severity, description and
' resolution plus two lists of element ids held as integers. It contains no logic of its own. The
' constructor fills every property, so bindings and callers that append ids start from empty
' values rather than Nothing.
Imports System.Windows
Namespace Models
Public Class SolveErrorModel
    Inherits DependencyObject

    Public Shared TypeProperty = DependencyProperty.Register("Type", GetType(String), GetType(SolveErrorModel))
    Public Property Type As String
        Get
            Return GetValue(TypeProperty)
        End Get
        Set(value As String)
            SetValue(TypeProperty, value)
        End Set
    End Property

    Public Shared SeverityProperty = DependencyProperty.Register("Severity", GetType(String), GetType(SolveErrorModel))
    Public Property Severity As String
        Get
            Return GetValue(SeverityProperty)
        End Get
        Set(value As String)
            SetValue(SeverityProperty, value)
        End Set
    End Property

    Public Shared DescriptionProperty = DependencyProperty.Register("Description", GetType(String), GetType(SolveErrorModel))
    Public Property Description As String
        Get
            Return GetValue(DescriptionProperty)
        End Get
        Set(value As String)
            SetValue(DescriptionProperty, value)
        End Set
    End Property

    Public Shared ResolutionProperty = DependencyProperty.Register("Resolution", GetType(String), GetType(SolveErrorModel))
    Public Property Resolution As String
        Get
            Return GetValue(ResolutionProperty)
        End Get
        Set(value As String)
            SetValue(ResolutionProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' A List(Of Integer) raises no change notifications, so adding ids does not refresh bound
    ''' views; assigning a new list through the setter does.
    ''' </summary>
    Public Shared FailingElementIdsProperty = DependencyProperty.Register("FailingElementIds", GetType(List(Of Integer)), GetType(SolveErrorModel))
    Public Property FailingElementIds As List(Of Integer)
        Get
            Return GetValue(FailingElementIdsProperty)
        End Get
        Set(value As List(Of Integer))
            SetValue(FailingElementIdsProperty, value)
        End Set
    End Property

    Public Shared AdditionalElementIdsProperty = DependencyProperty.Register("AdditionalElementIds", GetType(List(Of Integer)), GetType(SolveErrorModel))
    Public Property AdditionalElementIds As List(Of Integer)
        Get
            Return GetValue(AdditionalElementIdsProperty)
        End Get
        Set(value As List(Of Integer))
            SetValue(AdditionalElementIdsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each instance gets its own pair of lists, so adding ids to one error leaves every other
    ''' error's lists untouched.
    ''' </summary>
    Public Sub New()
        Type = ""
        Severity = ""
        Description = ""
        Resolution = ""
        FailingElementIds = New List(Of Integer)
        AdditionalElementIds = New List(Of Integer)
    End Sub
End Class
End Namespace
