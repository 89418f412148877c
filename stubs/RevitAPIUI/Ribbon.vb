' Stand-in for the Revit API (RevitAPIUI.dll): ribbon panels and buttons, recorded so they can be listed.
Imports System.Collections.Generic
Imports System.Windows.Media

Namespace Autodesk.Revit.UI

    ''' <summary>
    ''' Revit's ContextualHelpType also has None, ContextId and ChmFile. This stub has only Url, so
    ''' help of those kinds cannot be built here.
    ''' </summary>
    Public Enum ContextualHelpType
        Url
    End Enum

    Public Class ContextualHelp
        Public Sub New(helpType As ContextualHelpType, helpPath As String)
            Me.HelpType = helpType
            Me.HelpPath = helpPath
        End Sub

        Public ReadOnly Property HelpType As ContextualHelpType
        Public ReadOnly Property HelpPath As String
    End Class

    Public MustInherit Class RibbonItemData
        Friend Help As ContextualHelp

        Protected Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public Property ToolTip As String

        Public Sub SetContextualHelp(help As ContextualHelp)
            Me.Help = help
        End Sub

        Friend MustOverride Function CreateItem() As RibbonItem
    End Class

    Public MustInherit Class ButtonData
        Inherits RibbonItemData

        Protected Sub New(name As String, text As String)
            MyBase.New(name)
            Me.Text = text
        End Sub

        Public Property Text As String
        Public Property Image As ImageSource
        Public Property LargeImage As ImageSource
    End Class

    Public Class PushButtonData
        Inherits ButtonData

        Public Sub New(name As String, text As String, assemblyName As String, className As String)
            MyBase.New(name, text)
            Me.AssemblyName = assemblyName
            Me.ClassName = className
        End Sub

        Public Property AssemblyName As String
        Public Property ClassName As String
        Public Property AvailabilityClassName As String

        Friend Overrides Function CreateItem() As RibbonItem
            Return New PushButton(Me)
        End Function
    End Class

    Public Class PulldownButtonData
        Inherits ButtonData

        Public Sub New(name As String, text As String)
            MyBase.New(name, text)
        End Sub

        Friend Overrides Function CreateItem() As RibbonItem
            Return New PulldownButton(Me)
        End Function
    End Class

    Public Class SplitButtonData
        Inherits PulldownButtonData

        Public Sub New(name As String, text As String)
            MyBase.New(name, text)
        End Sub

        Friend Overrides Function CreateItem() As RibbonItem
            Return New SplitButton(Me)
        End Function
    End Class

    ''' <summary>
    ''' Name, text, tooltip and help are copied from the data, but its Image and LargeImage are not.
    ''' The items made here have no images, unlike Revit's buttons, which keep them.
    ''' </summary>
    Public Class RibbonItem
        Friend Help As ContextualHelp

        Friend Sub New(data As ButtonData)
            Name = data.Name
            ItemText = data.Text
            ToolTip = data.ToolTip
            Help = data.Help
        End Sub

        Public ReadOnly Property Name As String
        Public Property ItemText As String
        Public Property ToolTip As String
        Public Property Enabled As Boolean = True

        Public Sub SetContextualHelp(help As ContextualHelp)
            Me.Help = help
        End Sub
    End Class

    Public Class PushButton
        Inherits RibbonItem

        Friend Sub New(data As PushButtonData)
            MyBase.New(data)
            AssemblyName = data.AssemblyName
            ClassName = data.ClassName
            AvailabilityClassName = data.AvailabilityClassName
        End Sub

        Public ReadOnly Property AssemblyName As String
        Public ReadOnly Property ClassName As String
        Public Property AvailabilityClassName As String
    End Class

    Public Class PulldownButton
        Inherits RibbonItem

        Private ReadOnly _items As New List(Of PushButton)

        Friend Sub New(data As PulldownButtonData)
            MyBase.New(data)
        End Sub

        Public Function AddPushButton(buttonData As PushButtonData) As PushButton
            Dim button As New PushButton(buttonData)
            _items.Add(button)
            Return button
        End Function

        Public Function GetItems() As IList(Of PushButton)
            Return _items.AsReadOnly()
        End Function
    End Class

    Public Class SplitButton
        Inherits PulldownButton

        Friend Sub New(data As SplitButtonData)
            MyBase.New(data)
        End Sub

        Public Property IsSynchronizedWithCurrentItem As Boolean = True
    End Class

    Public Class RibbonPanel
        Private ReadOnly _items As New List(Of RibbonItem)

        Friend Sub New(tabName As String, name As String)
            Me.TabName = tabName
            Me.Name = name
        End Sub

        Friend ReadOnly Property TabName As String
        Public ReadOnly Property Name As String
        Public Property Enabled As Boolean = True

        ''' <summary>
        ''' Names are not checked here, so an item whose name is already in the panel is simply
        ''' added again. Revit throws instead when another item of the panel already uses that name.
        ''' </summary>
        Public Function AddItem(itemData As RibbonItemData) As RibbonItem
            Dim item = itemData.CreateItem()
            _items.Add(item)
            Return item
        End Function

        ''' <summary>Two or three items in one column; each is also an item of the panel.</summary>
        Public Function AddStackedItems(item1 As RibbonItemData, item2 As RibbonItemData, Optional item3 As RibbonItemData = Nothing) As IList(Of RibbonItem)
            Return {item1, item2, item3}.Where(Function(d) d IsNot Nothing).Select(AddressOf AddItem).ToList()
        End Function

        ''' <summary>Items added after this sit in the panel's slide-out, which only changes how the panel is drawn.</summary>
        Public Sub AddSlideOut()
        End Sub

        Public Function GetItems() As IList(Of RibbonItem)
            Return _items.AsReadOnly()
        End Function
    End Class

End Namespace
