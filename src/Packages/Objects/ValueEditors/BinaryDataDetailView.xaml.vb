Namespace Packages.Objects.ValueEditors
''' <summary>
''' Interaction logic for BinaryDataDetailView.xaml
''' </summary>
Public Class BinaryDataDetailView
    ''' <summary>
    ''' InitializeComponent loads the XAML; the named elements in it do not exist until it runs.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
End Namespace
