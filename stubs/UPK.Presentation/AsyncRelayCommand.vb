' Stand-in for the maker's UPK.Presentation library: written from the calls in src (see README).
Imports System.Threading.Tasks
Imports System.Windows.Input

''' <summary>
''' Command running an asynchronous action; it cannot execute again while a run is in progress.
''' </summary>
Public Class AsyncRelayCommand
    Implements ICommand

    Private ReadOnly _execute As Func(Of Task)
    Private ReadOnly _canExecute As Func(Of Boolean)
    Private _isExecuting As Boolean

    Public Sub New(execute As Func(Of Task), Optional canExecute As Func(Of Boolean) = Nothing)
        If execute Is Nothing Then Throw New ArgumentNullException(NameOf(execute))
        _execute = execute
        _canExecute = canExecute
    End Sub

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
        End RaiseEvent
    End Event

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return Not _isExecuting AndAlso (_canExecute Is Nothing OrElse _canExecute())
    End Function

    Public Async Sub Execute(parameter As Object) Implements ICommand.Execute
        If Not CanExecute(parameter) Then Return
        _isExecuting = True
        Try
            Await ExecuteAsync()
        Finally
            _isExecuting = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs the action itself, so a caller can wait for it.
    ''' </summary>
    Public Function ExecuteAsync() As Task
        Return _execute()
    End Function

End Class
