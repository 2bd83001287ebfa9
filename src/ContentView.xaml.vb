''' <summary>
''' Code-behind for the XAML user control: the busy bar over the tabs shows the busyness service
''' that the main window's progress view shows, since this dialog is modal over that window.
''' </summary>
Public Class ContentView

    Public Sub New()
        InitializeComponent()
        Progress.DataContext = Services.ServiceLocator.Instance.GetService(Of Services.IBusynessService)()
    End Sub

End Class
