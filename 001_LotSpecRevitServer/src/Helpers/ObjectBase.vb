Imports System.ComponentModel

Namespace Helpers
    Public MustInherit Class ObjectBase
    Implements INotifyPropertyChanged
    Implements ICloneable

    ''' <summary>
    ''' Raise Property changed event.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raise on the Property Changed event for a property.
    ''' </summary>
    ''' <param name="propertyName">Property to raise for act</param>
    Public Sub RaisePropertyChanged(ByVal propertyName As String)
        ' The name must match the property exactly, or bound controls do not refresh.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Clone a copy.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        ' Shallow copy: reference fields, including PropertyChanged subscribers, are shared with
        ' the original.
        Return MemberwiseClone()
    End Function

End Class
End Namespace
