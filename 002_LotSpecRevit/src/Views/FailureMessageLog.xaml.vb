' A WPF window that lists failure messages. It copies the supplied list into a bindable observable
' collection and binds the window to itself. SelRevitFailure holds one entry as a bindable
' property.
Imports System.Collections.ObjectModel
Imports LotSpec.Revit.Models

Namespace Views
Public Class FailureMessageLog

    Public Shared RevitFailureMessagesProperty As DependencyProperty = DependencyProperty.Register("RevitFailureMessages", GetType(ObservableCollection(Of FailureMessageModel)), GetType(FailureMessageLog))
    Public Property RevitFailureMessages As ObservableCollection(Of FailureMessageModel)
        Get
            Return GetValue(RevitFailureMessagesProperty)
        End Get
        Set(value As ObservableCollection(Of FailureMessageModel))
            SetValue(RevitFailureMessagesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelRevitFailureProperty As DependencyProperty = DependencyProperty.Register("SelRevitFailure", GetType(FailureMessageModel), GetType(FailureMessageLog))
    Public Property SelRevitFailure As FailureMessageModel
        Get
            Return GetValue(SelRevitFailureProperty)
        End Get
        Set(value As FailureMessageModel)
            SetValue(SelRevitFailureProperty, value)
        End Set
    End Property

    Public Sub New(_fms As List(Of FailureMessageModel))
        InitializeComponent()

        ' The constructor copies the list, so later changes to the caller's List are not reflected
        ' here, and a Nothing argument throws.
        Me.RevitFailureMessages = New ObservableCollection(Of FailureMessageModel)(_fms)

        ' With DataContext set to the window, XAML bindings resolve against RevitFailureMessages
        ' and SelRevitFailure.
        Me.DataContext = Me
    End Sub
End Class
End Namespace
