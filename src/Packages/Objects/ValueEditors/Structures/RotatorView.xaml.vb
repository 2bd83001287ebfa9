' Code-behind; the constructor only loads the XAML-defined view.
Imports System.Windows.Controls

Namespace Packages.Objects.ValueEditors.Structures
    Public Partial Class RotatorView
        Inherits UserControl

        Public Sub New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
