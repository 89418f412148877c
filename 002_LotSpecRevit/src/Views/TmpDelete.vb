Imports System.Windows
Imports System.Windows.Controls

Namespace Views
''' <summary>
''' Only loads its markup; it adds no behaviour of its own.
''' </summary>
Class TmpDelete
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
End Class
End Namespace
