Imports UPK.Explorer.Services
Imports Xunit

''' <summary>
''' Busyness service for tests that open packages and run their tabs' work: ProgressViewModel's
''' SetIdleness needs WPF.
''' Tests that register a busyness service share the collection "Busyness", so they do not run at
''' the same time.
''' </summary>
Friend Class TestBusyness
    Implements IBusynessService

    Public Property IsBusy As Boolean Implements IBusynessService.IsBusy
    Public Property IsCancelling As Boolean Implements IBusynessService.IsCancelling
    Public Property Progress As Integer

    Public Shared Function Register() As TestBusyness
        Dim busyness As New TestBusyness()
        ServiceLocator.Instance.RegisterService(Of IBusynessService)(busyness)
        Return busyness
    End Function

    Public Sub SetBusyness(message As String) Implements IBusynessService.SetBusyness
        IsBusy = True
    End Sub

    Public Sub SetBusyness(message As String, count As Integer) Implements IBusynessService.SetBusyness
        IsBusy = True
    End Sub

    Public Sub SetProgress(value As Integer) Implements IBusynessService.SetProgress
        Progress = value
    End Sub

    Public Sub SetIdleness() Implements IBusynessService.SetIdleness
        IsBusy = False
    End Sub

End Class
