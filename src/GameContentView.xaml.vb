' Code-behind for a WPF game content control; the constructor only loads its XAML.
Imports System.Windows.Controls

Partial Public Class GameContentView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
