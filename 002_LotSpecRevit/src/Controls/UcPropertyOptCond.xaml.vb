Namespace Controls
''' <summary>
''' Editor of one property option condition (its DataContext): rule, property and value.
''' </summary>
Public Class UcPropertyOptCond
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
