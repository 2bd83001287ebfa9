Namespace Packages
    ''' <summary>
    ''' The import table of a package (ObjectImportsViewModel).
    ''' </summary>
    Public Class ObjectImportsView
    End Class
End Namespace
