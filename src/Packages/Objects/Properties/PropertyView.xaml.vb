Namespace Packages.Objects.Properties
''' <summary>
''' Interaction logic for PropertyView.xaml
''' </summary>
Public Class PropertyView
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
