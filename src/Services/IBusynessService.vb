Namespace Services
''' <summary>
''' The program's single busy state: long operations report their message and progress through
''' it, and read IsCancelling to stop when the user cancels.
''' </summary>
Public Interface IBusynessService
    ReadOnly Property IsBusy As Boolean
    ReadOnly Property IsCancelling As Boolean
    Sub SetBusyness(message As String)
    ''' <summary>
    ''' Busy with a known number of steps, reported with SetProgress.
    ''' </summary>
    Sub SetBusyness(message As String, count As Integer)
    Sub SetProgress(value As Integer)
    Sub SetIdleness()
End Interface
End Namespace
