''' <summary>
''' Code-behind for the XAML user control; it adds no logic.
''' </summary>
Public Class ContentView
End Class
