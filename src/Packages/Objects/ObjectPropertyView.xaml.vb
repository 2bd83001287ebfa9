Imports System.Windows.Controls

Namespace Packages.Objects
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
