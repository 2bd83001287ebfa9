' WPF user control code-behind for one fixed-size array item, with no logic.
Imports System.Windows.Controls

Namespace Packages.Objects
    Public Class FixedSizeItemView
        Inherits UserControl
    End Class
End Namespace
