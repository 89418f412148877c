' Declares the code-behind class for the BoundaryOption view, adding no members.
Imports LotSpec.Revit
Imports System.Windows

Namespace Global.LotSpec.Revit.Views
    Public Class BoundaryOption
    End Class
End Namespace
