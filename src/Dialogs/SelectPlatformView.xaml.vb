' Code-behind for a WPF platform selection control; the constructor only loads its XAML.
Imports System.Windows.Controls

Namespace Dialogs
Partial Public Class SelectPlatformView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class

End Namespace
