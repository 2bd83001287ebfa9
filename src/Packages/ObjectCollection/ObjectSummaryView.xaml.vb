' Code-behind for the object summary view; its constructor only loads the view's XAML through
' InitializeComponent.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Namespace Packages.ObjectCollection
    ''' <summary>
    ''' Interaction logic for ObjectSummaryView.xaml
    ''' </summary>
    Public Class ObjectSummaryView
        Inherits UserControl

        Public Sub New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
