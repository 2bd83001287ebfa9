Namespace Packages.Dialogs.SelectImportProperties
    ''' <summary>
    ''' The choice of the properties an import keeps and takes (MainViewModel).
    ''' </summary>
    Public Class MainView
    End Class
End Namespace
