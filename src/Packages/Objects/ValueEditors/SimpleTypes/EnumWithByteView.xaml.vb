Namespace Packages.Objects.ValueEditors.SimpleTypes
''' <summary>
''' Interaction logic for EnumWithByteView.xaml
''' </summary>
Public Class EnumWithByteView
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
