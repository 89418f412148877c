Namespace Models

    ''' <summary>
    ''' Project-level settings kept in the ProjectSettings element of lotspec.xml.
    ''' Distances are in feet.
    ''' </summary>
    Public Class ProjectSettings
        Inherits NotifyBase

        Private _xrayDatabase As String = ""

        Public Property IsRotatedPlan As Boolean
        Public Property CenterLabelMaxObjectExtents As Double = 5
        Public Property GroupLabelsMaxObjectDistance As Double = 5
        Public Property IgnoreWarningsWithoutResolutions As Boolean
        Public Property ReloadLinkedDrawingsAfterSolve As Boolean

        ''' <summary>Set from the file picker as well as bound, so it notifies.</summary>
        Public Property XrayDatabase As String
            Get
                Return _xrayDatabase
            End Get
            Set(value As String)
                SetField(_xrayDatabase, value)
            End Set
        End Property
    End Class

End Namespace
