Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Models

    ''' <summary>
    ''' Raises PropertyChanged for the bound properties of the models.
    ''' </summary>
    Public MustInherit Class NotifyBase
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' CallerMemberName fills name with the calling property's name, so setters pass only field
        ''' and value; assigning an equal value returns early and raises no event, so bindings see
        ''' only real changes.
        ''' </summary>
        Protected Sub SetField(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional name As String = Nothing)
            If Equals(field, value) Then Exit Sub
            field = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

    End Class

End Namespace
