Imports System.Windows.Controls

Namespace Meshes
    Public Class LODUVIndexView
        Inherits UserControl

        Public Sub New()
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

        End Sub

    End Class
End Namespace
