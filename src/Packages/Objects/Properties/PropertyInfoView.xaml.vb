' Code-behind for the PropertyInfoView XAML view; declares no members.
Namespace Packages.Objects.Properties
    Public Class PropertyInfoView

    End Class
End Namespace
