Imports System.Windows.Controls

Namespace Meshes
    ''' <summary>
    ''' Code-behind only loads the XAML; the view adds no behavior of its own.
    ''' </summary>
    Public Class LODsView
        Inherits UserControl

        Public Sub New()
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

        End Sub

    End Class
End Namespace
