Namespace Views
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class EditExtOpeningAutoDim
    Inherits System.Windows.Window
    Implements Global.System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''btnDelCond Name field
    '''</summary>
    Friend WithEvents btnDelCond As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnAddCond Name field
    '''</summary>
    Friend WithEvents btnAddCond As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''tcConditions Name field
    '''</summary>
    Friend WithEvents tcConditions As Global.System.Windows.Controls.TabControl
    
    '''<summary>
    '''btnSave Name field
    '''</summary>
    Friend WithEvents btnSave As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnClose Name field
    '''</summary>
    Friend WithEvents btnClose As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnOk Name field
    '''</summary>
    Friend WithEvents btnOk As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnCancel Name field
    '''</summary>
    Friend WithEvents btnCancel As Global.System.Windows.Controls.Button
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/LotSpec-Revit_2022;component/views/editextopeningautodim.xaml", Global.System.UriKind.Relative)
        
        #ExternalSource("..\..\..\..\Views\EditExtOpeningAutoDim.xaml",12)
        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    '''<summary>
    '''Connect
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            
            #ExternalSource("..\..\..\..\Views\EditExtOpeningAutoDim.xaml",22)
            AddHandler CType(target,EditExtOpeningAutoDim).Loaded, New Global.System.Windows.RoutedEventHandler(AddressOf Me.Window_Loaded)
            
            #End ExternalSource
            
            #ExternalSource("..\..\..\..\Views\EditExtOpeningAutoDim.xaml",22)
            AddHandler CType(target,EditExtOpeningAutoDim).Closed, New Global.System.EventHandler(AddressOf Me.Window_Closed)
            
            #End ExternalSource
            
            #ExternalSource("..\..\..\..\Views\EditExtOpeningAutoDim.xaml",22)
            AddHandler CType(target,EditExtOpeningAutoDim).Closing, New Global.System.ComponentModel.CancelEventHandler(AddressOf Me.Window_Closing)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 2) Then
            
            #ExternalSource("..\..\..\..\Views\EditExtOpeningAutoDim.xaml",39)
            AddHandler CType(target,Global.System.Windows.Controls.Button).Click, New Global.System.Windows.RoutedEventHandler(AddressOf Me.btnPickAnotherExtOpeningAutoDimOption_Click)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 3) Then
            Me.btnDelCond = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 4) Then
            Me.btnAddCond = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 5) Then
            Me.tcConditions = CType(target,Global.System.Windows.Controls.TabControl)
            Return
        End If
        If (connectionId = 6) Then
            Me.btnSave = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 7) Then
            Me.btnClose = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 8) Then
            Me.btnOk = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 9) Then
            Me.btnCancel = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        Me._contentLoaded = true
    End Sub
    
End Class
End Namespace
