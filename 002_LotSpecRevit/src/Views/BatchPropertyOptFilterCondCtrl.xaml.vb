' Deleting takes the condition bound as this control's DataContext out of its owning filter's
' Conditions, then asks that filter to refresh its display.
Imports LotSpec.Revit
Imports System.Windows
Imports System.Windows.Controls
Imports LotSpec.Revit.Models

Namespace Global.LotSpec.Revit.Views
    Partial Public Class BatchPropertyOptFilterCondCtrl
        Inherits UserControl

        Private Sub btnDelCond_Click(sender As Object, e As RoutedEventArgs)
            Dim cond As BatchPropertyOptFilterCond = TryCast(Me.DataContext, BatchPropertyOptFilterCond)
            cond.BatchPropertyOptFilter.Conditions.Remove(cond)
            cond.BatchPropertyOptFilter.UpdateFilterDisplay(Nothing)
        End Sub
    End Class
End Namespace
