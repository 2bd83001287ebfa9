''' <summary>
''' The program's start: Application.xaml opens MainWindow and holds the view templates.
''' </summary>
Class Application
End Class
