Imports System.Windows.Controls

Namespace Packages.Objects
''' <summary>
''' Interaction logic for ObjectPropertyView.xaml
''' </summary>
Partial Public Class ObjectPropertyView
    Inherits UserControl

    ''' <summary>
    ''' InitializeComponent loads the XAML layout and must run before bindings apply.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
End Namespace
