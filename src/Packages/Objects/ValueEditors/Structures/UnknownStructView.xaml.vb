' Code-behind that only loads the control's XAML-defined layout when it is constructed.
Imports System.Windows.Controls

Namespace Packages.Objects.ValueEditors.Structures
    ''' <summary>
    ''' Logique d'interaction pour UnknownStructView.xaml
    ''' </summary>
    Public Partial Class UnknownStructView
        Inherits UserControl

        Public Sub New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
