' Stand-in for the maker's UPK.Presentation library: written from the calls in src (see README).
Imports System.Windows.Input

Namespace Dialogs
''' <summary>
''' Dialog closed with Open or Cancel. It counts as cancelled until Open closes it, so closing the
''' window any other way cancels it too.
''' </summary>
Public MustInherit Class CancellableDialogViewModelBase
    Inherits DialogViewModelBase

    Private ReadOnly _openCommand As ICommand
    Private ReadOnly _cancelCommand As ICommand

    Public Sub New()
        _openCommand = New RelayCommand(AddressOf OpenCommandExecute, AddressOf OpenCommandCanExecute)
        _cancelCommand = New RelayCommand(AddressOf CancelCommandExecute)
        IsCancelled = True
    End Sub

    Public Property IsCancelled As Boolean

    Public ReadOnly Property OpenCommand As ICommand
        Get
            Return _openCommand
        End Get
    End Property

    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return _cancelCommand
        End Get
    End Property

    Protected Overridable Function OpenCommandCanExecute() As Boolean
        Return True
    End Function

    Protected Overridable Sub OpenCommandExecute()
        IsCancelled = False
        Close()
    End Sub

    Protected Overridable Sub CancelCommandExecute()
        IsCancelled = True
        Close()
    End Sub

End Class
End Namespace
