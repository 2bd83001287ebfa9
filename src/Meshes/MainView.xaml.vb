Imports System.Windows.Controls

Namespace Meshes
Partial Public Class MainView
    Inherits UserControl

    ''' <summary>
    ''' Loads the layout defined in XAML; this view holds no logic.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class

End Namespace
