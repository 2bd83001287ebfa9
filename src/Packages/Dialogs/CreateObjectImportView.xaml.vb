Namespace Packages.Dialogs
    ''' <summary>
    ''' The dialog of a new or edited import entry (CreateObjectImportViewModel).
    ''' </summary>
    Public Class CreateObjectImportView
    End Class
End Namespace
