Namespace Packages.Objects.Properties
''' <summary>
''' Interaction logic for UnsupportedPropertyView.xaml
''' </summary>
Public Class UnsupportedPropertyView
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
