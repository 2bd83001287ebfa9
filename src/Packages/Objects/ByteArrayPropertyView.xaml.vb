' WPF user control code-behind for a byte array property, with no logic.
Imports System.Windows.Controls

Namespace Packages.Objects
    Public Class ByteArrayPropertyView
        Inherits UserControl
    End Class
End Namespace
