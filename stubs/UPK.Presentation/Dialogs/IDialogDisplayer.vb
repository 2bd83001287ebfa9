' Stand-in for the maker's UPK.Presentation library: written from the calls in src (see README).
Imports System.Threading.Tasks

Namespace Dialogs
''' <summary>
''' Shows a dialog view model in a window; the task ends when the window is closed.
''' </summary>
Public Interface IDialogDisplayer
    Function ShowDialogAsync(dialog As DialogViewModelBase) As Task
End Interface
End Namespace
