''' <summary>
''' Main window: the busy overlay over the program's commands.
''' </summary>
Class MainWindow

    Public Sub New()
        InitializeComponent()
        ' The progress view model registers itself as the busyness service that long operations use.
        Progress.DataContext = New ProgressViewModel()
        GameContent.DataContext = New GameContentViewModel(New UPK.Presentation.Dialogs.DialogDisplayer())
    End Sub

End Class
