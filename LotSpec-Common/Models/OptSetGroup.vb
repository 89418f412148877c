Imports System.Collections.ObjectModel

Namespace Models

    ''' <summary>
    ''' A node of the option-set tree. Each level groups the sets by their selection in one option
    ''' group (matched by name); the sets of a node are in OptSets, its sub-groups in OptSetGroups.
    ''' </summary>
    Public Class OptSetGroup
        Inherits NotifyBase

        Private _isSelected As Boolean
        Private _isExpanded As Boolean
        Private _optSets As New ObservableCollection(Of OptSet)
        Private _optSetGroups As New ObservableCollection(Of OptSetGroup)

        ''' <summary>
        ''' BuildOptSetTree copies this into each child node.
        ''' </summary>
        Public Property lspecFile As String = ""
        Public Property Name As String = ""

        Public Property OptSets As ObservableCollection(Of OptSet)
            Get
                Return _optSets
            End Get
            Set(value As ObservableCollection(Of OptSet))
                SetField(_optSets, value)
            End Set
        End Property

        Public Property OptSetGroups As ObservableCollection(Of OptSetGroup)
            Get
                Return _optSetGroups
            End Get
            Set(value As ObservableCollection(Of OptSetGroup))
                SetField(_optSetGroups, value)
            End Set
        End Property

        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                SetField(_isSelected, value)
            End Set
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get
            Set(value As Boolean)
                SetField(_isExpanded, value)
            End Set
        End Property

        ''' <summary>
        ''' Rebuilds the tree: one level per entry of groups, in order. Sets with no selection in a
        ''' level's option group go to a "(none)" node.
        ''' </summary>
        Public Sub BuildOptSetTree(sets As List(Of OptSet), groups As List(Of OptGroup), expand As Boolean)
            ' Each node keeps all the sets beneath it, not only the leaves. The root holds every
            ' set, and a child holds the sets sharing its key.
            OptSets = New ObservableCollection(Of OptSet)(sets)
            IsExpanded = expand
            Dim children As New ObservableCollection(Of OptSetGroup)
            ' When no levels are left, the node becomes a leaf with an empty OptSetGroups. Each
            ' recursive call passes groups without its first entry, so the recursion ends.
            If groups.Count > 0 Then
                Dim level As String = groups(0).Name
                Dim keyOf = Function(os As OptSet) As String
                                ' The first selection whose group name equals this level's name
                                ' decides the set's key at this level.
                                Dim sel = os.OptSels.FirstOrDefault(Function(s) s.OptGroup IsNot Nothing AndAlso s.OptGroup.Name = level)
                                ' Sets with no selection in this level's group all share the
                                ' "(none)" key, so they form a single child.
                                Return If(sel Is Nothing, "(none)", sel.Code)
                            End Function
                ' Children are ordered by key. For example, sets A.2CF, A.3CF and B.2CF with
                ' levels [Elevation, Garage] give children A (with 2CF and 3CF) and B (with 2CF).
                For Each grp In sets.GroupBy(keyOf).OrderBy(Function(g) g.Key)
                    Dim child As New OptSetGroup With {.lspecFile = lspecFile, .Name = grp.Key}
                    child.BuildOptSetTree(grp.ToList, groups.Skip(1).ToList, expand)
                    children.Add(child)
                Next
            End If
            ' The new children replace the old collection in one assignment, so a rebuild drops
            ' the previous subtree along with its selected and expanded states.
            OptSetGroups = children
        End Sub

        ''' <summary>
        ''' The flag is applied to this node, to its own sets and, recursively, to every child.
        ''' Because each node holds all sets beneath it, a set can be set once per ancestor, always
        ''' to the same value.
        ''' </summary>
        Public Sub SelAllSets(value As Boolean)
            IsSelected = value
            For Each os In OptSets
                os.IsSelected = value
            Next
            For Each child In OptSetGroups
                child.SelAllSets(value)
            Next
        End Sub

        Public Sub ExpandAllSets(value As Boolean)
            IsExpanded = value
            For Each child In OptSetGroups
                child.ExpandAllSets(value)
            Next
        End Sub

        ''' <summary>
        ''' This returns only the ticked sets held by this node, which at the root means all ticked
        ''' sets. A new list is built on each read.
        ''' </summary>
        Public ReadOnly Property GetSelectedOptSets As List(Of OptSet)
            Get
                Return OptSets.Where(Function(os) os.IsSelected).ToList
            End Get
        End Property

    End Class

End Namespace
