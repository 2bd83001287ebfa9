' Empty code-behind class with no logic beyond its XAML.
Namespace Packages.Objects.ValueEditors.Structures
    Public Class ColorView
    End Class
End Namespace
