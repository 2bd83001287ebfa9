' WPF user control code-behind for one object array item, with no logic.
Imports System.Windows.Controls

Namespace Packages.Objects
    Public Class ObjectItemView
        Inherits UserControl
    End Class
End Namespace
