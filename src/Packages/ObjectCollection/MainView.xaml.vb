Namespace Packages.ObjectCollection
    ''' <summary>
    ''' The object tree of a package (MainViewModel) and the selected object's detail.
    ''' </summary>
    Public Class MainView
    End Class
End Namespace
