' Empty code-behind class; the view's behavior lives entirely in XAML.
Namespace Packages.Objects.ValueEditors.SimpleTypes
    Public Class NameView
    End Class
End Namespace
