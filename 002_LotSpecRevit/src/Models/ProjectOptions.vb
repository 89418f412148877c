' Holds a project's object options and property options in two observable collections and merges
' them into one list for hierarchical display. Both collections are created in the constructor,
' and Children wraps whichever instances are current when it is read.
Imports System.Collections.ObjectModel
Imports System.Collections

Imports System.Windows
Imports System.Windows.Data

Namespace Models

    ' ********************************************************************************
    Public Class ProjectOptions
        Inherits DependencyObject

        ' *  PROPERTY DECLARATIONS
        ' ********************************************************************************

        Public Shared ObjectOptionsProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(ObjectOptions), GetType(ObservableCollection(Of ObjectOpt)), GetType(ProjectOptions))

        Public Shared PropertyOptionsProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(PropertyOptions), GetType(ObservableCollection(Of PropertyOpt)), GetType(ProjectOptions))


        ' *  PROPERTIES
        ' ********************************************************************************

        Public Property ObjectOptions() As ObservableCollection(Of ObjectOpt)
            Get
                Return GetValue(ObjectOptionsProperty)
            End Get
            Set(value As ObservableCollection(Of ObjectOpt))
                SetValue(ObjectOptionsProperty, value)
            End Set
        End Property

        Public Property PropertyOptions() As ObservableCollection(Of PropertyOpt)
            Get
                Return GetValue(PropertyOptionsProperty)
            End Get
            Set(value As ObservableCollection(Of PropertyOpt))
                SetValue(PropertyOptionsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Builds a new CompositeCollection on every read, with object options first and property
        ''' options after them. For example, two ObjectOpt and three PropertyOpt give five items in
        ''' that order.
        ''' </summary>
        Public ReadOnly Property Children() As IList
            Get
                Dim oc1 As New CollectionContainer()
                ' CollectionContainer passes on add and remove notifications from the observable
                ' collections, so items added later still appear. Replacing ObjectOptions or
                ' PropertyOptions with a new collection does not update a Children list that was
                ' already read, because Children raises no change notice.
                oc1.Collection = ObjectOptions

                Dim oc2 As New CollectionContainer()
                oc2.Collection = PropertyOptions

                Dim cc As New CompositeCollection()
                cc.Add(oc1)
                cc.Add(oc2)

                Return cc
            End Get
        End Property


        ' ********************************************************************************
        Public Sub New()
            ObjectOptions = New ObservableCollection(Of ObjectOpt)
            PropertyOptions = New ObservableCollection(Of PropertyOpt)
        End Sub

    End Class

End Namespace
