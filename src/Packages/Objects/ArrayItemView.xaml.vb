' WPF user control code-behind for a single array item, with no logic.
Imports System.Windows.Controls

Namespace Packages.Objects
    Public Class ArrayItemView
        Inherits UserControl
    End Class
End Namespace
