' Registers itself as the app-wide IBusynessService and shows busy state through BusyVM. Callers
' start with SetBusyness, with a message and optionally a count, report progress, then call
' SetIdleness. Cancelling is cooperative: CancelCommand sets IsCancelling on a shared processing
' token, which stays set until SetIdleness clears it. The token's count changes are forwarded as
' progress to the current busy view model.
Imports UPK.Presentation
Imports UPK.Explorer.Services

Public Class ProgressViewModel
    Inherits ViewModelBase
    Implements IBusynessService

    ''' <summary>
    ''' Shared with work code: its IsCancelling flag carries cancel requests, and its CountUpdated
    ''' event drives progress updates.
    ''' </summary>
    Readonly _token As New Utils.ProcessingToken

    Private _busyVM As BusyViewModel
    Private _processedComicCount As Integer
    Private _processedImageCount As Integer

    Sub New()
        Services.ServiceLocator.Instance.RegisterService(Of IBusynessService)(Me)
        _CancelCommand = New RelayCommand(AddressOf CancelCommandExecute, AddressOf CancelCommandCanExecute)
        AddHandler _token.CountUpdated, AddressOf OnTokenCountUpdated
    End Sub

    Public Property BusyVM As BusyViewModel
        Get
            Return _busyVM
        End Get
        Private Set
            ' The previous busy view model is disposed before being replaced; IsBusy is derived
            ' from it, so both names are notified.
            If Not Object.ReferenceEquals(Value, _busyVM) Then
                _busyVM?.Dispose()
                _busyVM = Value
                OnPropertyChanged("BusyVM")
                OnPropertyChanged("IsBusy")
            End If
        End Set
    End Property

    Public ReadOnly Property IsBusy As Boolean Implements IBusynessService.IsBusy
        Get
            Return _busyVM IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property IsCancelling As Boolean Implements IBusynessService.IsCancelling
        Get
            Return _token.IsCancelling
        End Get
    End Property

    Public Overloads Sub SetBusyness(ByVal message As String) Implements IBusynessService.SetBusyness
        BusyVM = New BusyViewModel(message)
    End Sub

    Public Overloads Sub SetBusyness(ByVal message As String, ByVal count As Integer) Implements IBusynessService.SetBusyness
        BusyVM = New BusyViewModel(message, count)
    End Sub

    ''' <summary>
    ''' Clears busy state and the cancel flag together, then makes WPF re-query CanExecute so the
    ''' cancel command's enabled state refreshes.
    ''' </summary>
    Public Sub SetIdleness() Implements IBusynessService.SetIdleness
        BusyVM = Nothing
        _token.IsCancelling = False
        System.Windows.Input.CommandManager.InvalidateRequerySuggested()
    End Sub

    Public Sub SetProgress(ByVal value As Integer) Implements IBusynessService.SetProgress
        BusyVM?.SetProgress(value)
    End Sub

    Private _CancelCommand As System.Windows.Input.ICommand
    Public ReadOnly Property CancelCommand As System.Windows.Input.ICommand
        Get
            Return _CancelCommand
        End Get
    End Property

    Protected Overrides Sub OnDispose()
        If (_token IsNot Nothing) Then
            RemoveHandler _token.CountUpdated, AddressOf OnTokenCountUpdated
        End If

        _busyVM?.Dispose()

        MyBase.OnDispose()
    End Sub

    ''' <summary>
    ''' Cancel is offered only while busy and not already cancelling.
    ''' </summary>
    Private Function CancelCommandCanExecute() As Boolean
        Return _busyVM IsNot Nothing AndAlso _token IsNot Nothing AndAlso Not _token.IsCancelling
    End Function

    Private Sub CancelCommandExecute()
        _token.IsCancelling = True
    End Sub


    ''' <summary>
    ''' Progress passed on is _processedImageCount plus the token's count, with _processedComicCount
    ''' as the second argument; it is ignored while idle.
    ''' </summary>
    Private Sub OnTokenCountUpdated(ByVal sender As Object, ByVal e As System.EventArgs)
        If BusyVM IsNot Nothing Then
            BusyVM.SetProgress(_processedImageCount + _token.Count, _processedComicCount)
        End If
    End Sub

End Class
