Imports UPK.Explorer.Services
Imports Xunit

<Collection("Busyness")>
Public Class ProgressViewModelTests

    <Fact>
    Public Sub RegistersItselfAndCancelsOnlyWhileBusy()
        ' Constructing the view model registers it as the busyness service.
        Dim progress As New ProgressViewModel()
        Dim busyness = ServiceLocator.Instance.GetService(Of IBusynessService)()
        Assert.Same(progress, busyness)
        Assert.False(progress.CancelCommand.CanExecute(Nothing))

        busyness.SetBusyness("Scanning...", 3)
        busyness.SetProgress(2)

        Assert.True(busyness.IsBusy)
        Assert.Equal("Scanning...", progress.BusyVM.Message)
        Assert.Equal(2, progress.BusyVM.Progress)
        Assert.True(progress.CancelCommand.CanExecute(Nothing))

        ' Once cancelling has started, cancel is disabled again, even though the task is still
        ' busy.
        progress.CancelCommand.Execute(Nothing)

        Assert.True(busyness.IsCancelling)
        Assert.False(progress.CancelCommand.CanExecute(Nothing))
    End Sub

End Class
