Namespace Views
''' <summary>
''' Placeholder control. Its XAML holds only an empty grid.
''' </summary>
Public Class MasterSetViewMapCtrl
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class

End Namespace
