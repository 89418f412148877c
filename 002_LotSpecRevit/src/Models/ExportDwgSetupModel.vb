' Wraps a Revit DWG export settings element as a WPF dependency object so its name can be bound in
' the UI. The constructor copies the name once, so a later rename of the element is not reflected
' here.
Imports System.Windows
Imports Autodesk.Revit
Imports System.Windows.Controls

Namespace Models
Public Class ExportDwgSetupModel
    Inherits DependencyObject

    Public Shared ExportDWGSettingsProperty As DependencyProperty = DependencyProperty.Register("ExportDWGSettings", GetType(DB.ExportDWGSettings), GetType(ExportDwgSetupModel))
    Public Property ExportDWGSettings As DB.ExportDWGSettings
        Get
            Return GetValue(ExportDWGSettingsProperty)
        End Get
        Set(value As DB.ExportDWGSettings)
            SetValue(ExportDWGSettingsProperty, value)
        End Set
    End Property

    Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(ExportDwgSetupModel))
    Public Property Name As String
        Get
            Return GetValue(NameProperty)
        End Get
        Set(value As String)
            SetValue(NameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A Nothing argument is accepted: the property stays Nothing and Name gets a fixed label, so a
    ''' list of setups can still show an entry for it.
    ''' </summary>
    Public Sub New(eds As DB.ExportDWGSettings)
        MyBase.New()
        ExportDWGSettings = eds
        If Not ExportDWGSettings Is Nothing Then
            Name = eds.Name
        Else
            Name = "<in-session export setup>"
        End If
    End Sub
End Class
End Namespace
