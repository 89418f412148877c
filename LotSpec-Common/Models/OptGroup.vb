Imports System.Collections.ObjectModel

Namespace Models

    ''' <summary>
    ''' An option group: a named set of option selections.
    ''' </summary>
    Public Class OptGroup
        Inherits NotifyBase

        Private _code As String = ""
        Private _name As String = ""
        Private _isSelected As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Writes the fields directly rather than through the properties, so building a group
        ''' raises no PropertyChanged.
        ''' </summary>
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

        ''' <summary>
        ''' Description, IsLinked and OptSels are plain auto-properties, so assigning them raises no
        ''' PropertyChanged, unlike Code, Name and IsSelected.
        ''' </summary>
        Public Property Description As String = ""
        Public Property IsLinked As Boolean
        Public Property OptSels As New ObservableCollection(Of OptSel)

        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                SetField(_isSelected, value)
            End Set
        End Property

        ''' <summary>
        ''' Filters OptSels by IsSelected and copies the matches into a new list, so the result is a
        ''' snapshot that later selection changes do not update.
        ''' </summary>
        Public ReadOnly Property GetSelOpts As IEnumerable(Of OptSel)
            Get
                Return OptSels.Where(Function(os) os.IsSelected).ToList
            End Get
        End Property

        ''' <summary>
        ''' Sets the group's own flag and the IsSelected of every option in OptSels to the same
        ''' value in one call.
        ''' </summary>
        Public Sub SelAllOpts(value As Boolean)
            IsSelected = value
            For Each os In OptSels
                os.IsSelected = value
            Next
        End Sub

        ''' <summary>
        ''' Returns Name, so any display that formats the group as text shows its name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

End Namespace
