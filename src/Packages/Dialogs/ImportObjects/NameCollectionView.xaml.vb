Namespace Packages.Dialogs.ImportObjects
    ''' <summary>
    ''' Code-behind only loads the XAML markup and adds no behavior.
    ''' </summary>
    Public Class NameCollectionView
        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

        End Sub
    End Class
End Namespace
