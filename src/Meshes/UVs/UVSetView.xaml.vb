Imports System.Windows.Controls

Namespace Meshes.UVs
Partial Public Class UVSetView
    Inherits UserControl

    ''' <summary>
    ''' Loads the layout defined in XAML; this view holds no logic.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class

End Namespace
