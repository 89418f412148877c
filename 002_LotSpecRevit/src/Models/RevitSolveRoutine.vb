' Describes one routine to run as part of a solve: the phase it runs in, its kind, its path, a
' rule string, an enabled flag, a sort order and an identifier, all held in bindable dependency
' properties. Changing RoutineType clears RoutinePath through a property-changed callback, so any
' code that sets both must set the type first.
Imports System.Windows

Namespace Models

    Public Class RevitSolveRoutine
        Inherits DependencyObject

        ''' <summary>
        ''' The numbering starts at 1, so a SolvePhase still at its zero default matches no named
        ''' phase; both constructors assign a phase.
        ''' </summary>
        Public Enum SolveRoutinePhase
            PreSolve = 1
            PostSolve_PreMirror
            PostSolve_PostMirror
        End Enum

        ''' <summary>
        ''' Also starts at 1, so zero is not a named routine type and the default value of
        ''' RoutineTypeProperty is not a valid member.
        ''' </summary>
        Public Enum SolveRoutineType
            DynamoScript = 1
            DocumentMacro
            ApplicationMacro
        End Enum

        Public Shared SortOrderProperty As DependencyProperty = _
            DependencyProperty.Register("SortOrder", GetType(Double), GetType(RevitSolveRoutine))
        Public Shared SolvePhaseProperty As DependencyProperty = _
         DependencyProperty.Register("SolvePhase", GetType(SolveRoutinePhase), GetType(RevitSolveRoutine))
        ''' <summary>
        ''' Only this property registers a change callback. WPF calls it only when the stored value
        ''' actually changes, so assigning the same type again leaves the path intact.
        ''' </summary>
        Public Shared RoutineTypeProperty As DependencyProperty = _
        DependencyProperty.Register("RoutineType", GetType(SolveRoutineType), GetType(RevitSolveRoutine),
                           New FrameworkPropertyMetadata(New PropertyChangedCallback(AddressOf OnRoutineTypePropertyChanged)))
        Public Shared RoutinePathProperty As DependencyProperty = _
       DependencyProperty.Register("RoutinePath", GetType(String), GetType(RevitSolveRoutine))
        ''' <summary>
        ''' ReadOnly only fixes the shared field. The property is registered with the ordinary
        ''' Register, so IsRelativePath can still be set through SetValue.
        ''' </summary>
        Public Shared ReadOnly IsRelativePathProperty As DependencyProperty = _
           DependencyProperty.Register("IsRelativePath", GetType(Boolean), GetType(RevitSolveRoutine))
        Public Shared RuleProperty As DependencyProperty = _
       DependencyProperty.Register("Rule", GetType(String), GetType(RevitSolveRoutine))
        Public Shared IsEnabledProperty As DependencyProperty = _
       DependencyProperty.Register("IsEnabled", GetType(Boolean), GetType(RevitSolveRoutine))
        Public Shared GUIDProperty As DependencyProperty = _
           DependencyProperty.Register("GUID", GetType(String), GetType(RevitSolveRoutine))

        Public Property SortOrder As Double
            Get
                Return GetValue(SortOrderProperty)
            End Get
            Set(value As Double)
                SetValue(SortOrderProperty, value)
            End Set
        End Property

        Public Property SolvePhase As SolveRoutinePhase
            Get
                Return GetValue(SolvePhaseProperty)
            End Get
            Set(value As SolveRoutinePhase)
                SetValue(SolvePhaseProperty, value)
            End Set
        End Property

        Public Property RoutineType As SolveRoutineType
            Get
                Return GetValue(RoutineTypeProperty)
            End Get
            Set(value As SolveRoutineType)
                SetValue(RoutineTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Clears the path whenever the routine type changes, so a path chosen for one kind of
        ''' routine is not kept for another.
        ''' </summary>
        Private Shared Sub OnRoutineTypePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

            Dim rt As RevitSolveRoutine = d

            rt.RoutinePath = ""

        End Sub

        Public Property RoutinePath As String
            Get
                Return GetValue(RoutinePathProperty)
            End Get
            Set(value As String)
                SetValue(RoutinePathProperty, value)
            End Set
        End Property

        Public Property IsRelativePath As Boolean
            Get
                Return GetValue(IsRelativePathProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsRelativePathProperty, value)
            End Set
        End Property

        Public Property Rule As String
            Get
                Return GetValue(RuleProperty)
            End Get
            Set(value As String)
                SetValue(RuleProperty, value)
            End Set
        End Property

        Public Property IsEnabled As Boolean
            Get
                Return GetValue(IsEnabledProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsEnabledProperty, value)
            End Set
        End Property

        Public Property GUID As String
            Get
                Return GetValue(GUIDProperty)
            End Get
            Set(value As String)
                SetValue(GUIDProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Setting DynamoScript changes RoutineType from its zero default and fires the callback;
        ''' the path is blank anyway. SortOrder stays 0, IsRelativePath stays False, and each call
        ''' gets a new GUID.
        ''' </summary>
        Public Sub New()
            SolvePhase = SolveRoutinePhase.PostSolve_PostMirror
            RoutineType = SolveRoutineType.DynamoScript
            RoutinePath = ""
            Rule = ""
            IsEnabled = True
            GUID = System.Guid.NewGuid.ToString
        End Sub

        ''' <summary>
        ''' Takes every value from the caller, including the GUID, so an existing identifier is kept
        ''' rather than replaced. IsRelativePath is not among the arguments and stays False.
        ''' </summary>
        Public Sub New(_sort As Double,
                       _phs As SolveRoutinePhase,
                       _type As SolveRoutineType,
                       _path As String,
                       ByVal rl As String,
                       _enabled As Boolean, id As String)

            SortOrder = _sort
            SolvePhase = _phs
            ' The type must be assigned before the path: the callback on the next line's property
            ' would otherwise wipe _path. For example, swapping these two lines with a non-default
            ' _type would leave RoutinePath empty.
            RoutineType = _type
            RoutinePath = _path
            Rule = rl
            IsEnabled = _enabled
            GUID = id

        End Sub

    End Class

End Namespace
