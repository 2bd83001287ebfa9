' Stand-in for the maker's UPK.Presentation library: written from the calls in src (see README).
Imports System.Threading.Tasks
Imports System.Windows.Input

Namespace Dialogs
''' <summary>
''' View model shown in its own window. Close asks the window to close; a dialog can show
''' further dialogs itself.
''' </summary>
Public MustInherit Class DialogViewModelBase
    Inherits ViewModelBase
    Implements IDialogDisplayer

    Private ReadOnly _closeCommand As ICommand

    Public Sub New()
        Me.New(True)
    End Sub

    ''' <summary>
    ''' A dialog that is not resizable keeps the window size that its content gives.
    ''' </summary>
    Public Sub New(isResizable As Boolean)
        Me.IsResizable = isResizable
        _closeCommand = New RelayCommand(AddressOf CloseCommandExecute)
    End Sub

    ''' <summary>
    ''' Raised by Close; the window showing the dialog closes on it.
    ''' </summary>
    Public Event CloseRequested As EventHandler

    Public ReadOnly Property IsResizable As Boolean

    Public ReadOnly Property CloseCommand As ICommand
        Get
            Return _closeCommand
        End Get
    End Property

    Protected Overridable Sub CloseCommandExecute()
        Close()
    End Sub

    Protected Overridable Sub Close()
        RaiseEvent CloseRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The displayer through which the dialog shows its own dialogs; Nothing: each in a modal
    ''' window (DialogDisplayer).
    ''' </summary>
    Public Property Displayer As IDialogDisplayer

    Public Function ShowDialogAsync(dialog As DialogViewModelBase) As Task Implements IDialogDisplayer.ShowDialogAsync
        Return If(Displayer, New DialogDisplayer()).ShowDialogAsync(dialog)
    End Function

End Class
End Namespace
