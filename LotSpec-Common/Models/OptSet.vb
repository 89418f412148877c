Imports System.Collections.ObjectModel

Namespace Models

    ''' <summary>
    ''' An option set: a named combination of option selections, one per lot or elevation.
    ''' </summary>
    Public Class OptSet
        Inherits NotifyBase

        Private _code As String = ""
        Private _name As String = ""
        Private _description As String = ""
        Private _isSelected As Boolean
        ''' <summary>
        ''' A set starts enabled and stays so until a caller clears the flag.
        ''' </summary>
        Private _isEnabled As Boolean = True
        ''' <summary>
        ''' The collection starts empty, so a set built with any constructor has no selections
        ''' rather than Nothing.
        ''' </summary>
        Private _optSels As New ObservableCollection(Of OptSel)

        Public Sub New()
        End Sub

        Public Sub New(code As String)
            _code = code
        End Sub

        Public Sub New(code As String, name As String)
            _code = code
            _name = name
        End Sub

        Public Property Code As String
            Get
                Return _code
            End Get
            Set(value As String)
                SetField(_code, value)
            End Set
        End Property

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                SetField(_name, value)
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                SetField(_description, value)
            End Set
        End Property

        Public Property OptSels As ObservableCollection(Of OptSel)
            Get
                Return _optSels
            End Get
            Set(value As ObservableCollection(Of OptSel))
                ' Replacing the whole collection goes through SetField. Adding to the current
                ' collection raises only that collection's own change events.
                SetField(_optSels, value)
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

        ''' <summary>False when a selection of the set is no longer an option of the spec file.</summary>
        Public Property IsEnabled As Boolean
            Get
                Return _isEnabled
            End Get
            Set(value As Boolean)
                SetField(_isEnabled, value)
            End Set
        End Property

        ''' <summary>
        ''' Selects in the groups exactly the selections of this set.
        ''' </summary>
        Public Sub SelOptsFromGroups(groups As ObservableCollection(Of OptGroup))
            ' Every option in every group is overwritten, not only ticked on, so ticks left by
            ' another set are cleared. For example, a set holding "a" and "2CF" ticks "A" in one
            ' group and "2CF" in another, and unticks all the rest.
            For Each grp In groups
                For Each os In grp.OptSels
                    ' Matching is by code, compared case-insensitively, not by reference. This
                    ' lets a set read separately tick the group's own OptSel objects. A code that
                    ' appears in two groups ticks both.
                    os.IsSelected = OptSels.Any(Function(s) String.Equals(s.Code, os.Code, StringComparison.OrdinalIgnoreCase))
                Next
                ' A group is selected when at least one of its options ended up ticked. A group
                ' with no options ends unselected.
                grp.IsSelected = grp.OptSels.Any(Function(s) s.IsSelected)
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return Code
        End Function

    End Class

End Namespace
