' WPF user control code-behind for an array property, with no logic.
Imports System.Windows.Controls

Namespace Packages.Objects
    Public Class ArrayPropertyView
        Inherits UserControl
    End Class
End Namespace
