' WPF user control code-behind that adds no members of its own.
Imports System.Windows
Imports System.Windows.Controls

Namespace Packages.Objects.Properties.Arrays
Class ArrayPropertyView : Inherits UserControl

End Class

End Namespace
