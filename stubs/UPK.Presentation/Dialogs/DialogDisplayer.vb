' Stand-in for the maker's UPK.Presentation library: written from the calls in src (see README).
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Dialogs
''' <summary>
''' Shows each dialog in a modal window over the active window. The window's content is the view
''' model itself, so WPF picks the view from the DataTemplate of its type in the application
''' resources; the window's title is bound to the view model's Title where it has one.
''' </summary>
Public Class DialogDisplayer
    Implements IDialogDisplayer

    Public Function ShowDialogAsync(dialog As DialogViewModelBase) As Task Implements IDialogDisplayer.ShowDialogAsync
        If dialog Is Nothing Then Throw New ArgumentNullException(NameOf(dialog))
        Return Application.Current.Dispatcher.InvokeAsync(Sub() ShowDialog(dialog)).Task
    End Function

    Private Shared Sub ShowDialog(dialog As DialogViewModelBase)
        Dim window As New Window With {
            .Content = dialog,
            .DataContext = dialog,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .SizeToContent = SizeToContent.WidthAndHeight,
            .MaxWidth = SystemParameters.WorkArea.Width,
            .MaxHeight = SystemParameters.WorkArea.Height,
            .Owner = Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(x) x.IsActive)
        }
        window.SetBinding(Window.TitleProperty, New Binding("Title") With {.FallbackValue = Application.Current.MainWindow?.Title})
        If Not dialog.IsResizable Then window.ResizeMode = ResizeMode.NoResize

        Dim onCloseRequested As EventHandler = Sub() window.Close()
        AddHandler dialog.CloseRequested, onCloseRequested
        Try
            window.ShowDialog()
        Finally
            RemoveHandler dialog.CloseRequested, onCloseRequested
        End Try
    End Sub

End Class
End Namespace
