Namespace Models

    ''' <summary>
    ''' One option selection: a code inside an option group.
    ''' </summary>
    Public Class OptSel
        Inherits NotifyBase

        ''' <summary>
        ''' Backing fields for the properties that notify through SetField. Description, OptGroup,
        ''' IsLinked and IsDefault are auto-properties, so they raise no change notification.
        ''' </summary>
        Private _code As String
        Private _name As String
        Private _isSelected As Boolean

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

        Public Property Description As String = ""
        ''' <summary>
        ''' This is the group the selection belongs to. OptSetGroup.BuildOptSetTree matches a set's
        ''' selection to a tree level by this group's Name, and a selection whose OptGroup is
        ''' Nothing matches no level.
        ''' </summary>
        Public Property OptGroup As OptGroup
        Public Property IsLinked As Boolean
        ''' <summary>True when the selection belongs to the default option set.</summary>
        Public Property IsDefault As Boolean

        ''' <summary>
        ''' OptSet.SelOptsFromGroups overwrites this flag. It notifies, so bound views follow the
        ''' change.
        ''' </summary>
        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                SetField(_isSelected, value)
            End Set
        End Property

        ''' <summary>
        ''' Only the code is returned, so any list or text that shows the object directly displays
        ''' its code.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Code
        End Function

    End Class

End Namespace
