Imports System.Windows.Input

Namespace Helpers
    ''' <summary>
    ''' Wraps delegates as an ICommand. CanExecuteChanged forwards to
    ''' CommandManager.RequerySuggested, so WPF re-queries CanExecute on input and focus changes
    ''' rather than when state changes.
    ''' </summary>
    Public Class RelayCommand
    Implements ICommand
#Region " Constructors "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="RelayCommand" /> class.
    ''' </summary>
    ''' <param name="execute">The execute.</param>
    Public Sub New(ByVal execute As Action(Of Object))
        Me.New(execute, Nothing)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="RelayCommand" /> class.
    ''' </summary>
    ''' <param name="execute">The execute.</param>
    ''' <param name="canExecute">The can execute.</param>
    Public Sub New(ByVal execute As Action(Of Object), ByVal canExecute As Predicate(Of Object))
        ' Fail at construction rather than on the first Execute.
        If execute Is Nothing Then
            Throw New ArgumentNullException("execute")
        End If

        Me._execute = execute
        Me._canExecute = canExecute
    End Sub
#End Region
#Region " Explicit Interface Implementations "
    ''' <summary>
    ''' Defines the method that determines whether the command can execute in its current state.
    ''' </summary>
    ''' <param name="parameter">Data used by the command. If the command does not require data to be passed, this object can be set to null.</param>
    ''' <returns><c>true</c> if this command can be executed; otherwise, <c>false</c>.</returns>
    <System.Diagnostics.DebuggerStepThrough()>
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        ' Without a predicate the command is always enabled.
        Return Me._canExecute Is Nothing OrElse Me._canExecute(parameter)
    End Function

    ''' <summary>
    ''' Occurs when changes occur that affect whether or not the command should execute.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            ' RequerySuggested holds handlers weakly, so a subscriber must keep its own reference
            ' to the delegate or it may be collected.
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler

        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Defines the method to be called when the command is invoked.
    ''' </summary>
    ''' <param name="parameter">Data used by the command. If the command does not require data to be passed, this object can be set to null.</param>
    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Me._execute.Invoke(parameter)
    End Sub
#End Region
#Region " Fields "
    Private ReadOnly _canExecute As Predicate(Of Object)
    Private ReadOnly _execute As Action(Of Object)
#End Region
End Class
End Namespace
