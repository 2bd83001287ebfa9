Imports System.Windows.Controls
Imports UPK.Explorer.UI.Common.Views

Namespace Packages.Objects
  ''' <summary>
  ''' Interaction logic for ObjectPropertyView.xaml
  ''' </summary>
  Partial Public Class ObjectPropertyView
    Inherits PropertyViewBase

    ''' <summary>
    ''' InitializeComponent loads the XAML content; without it the view shows nothing.
    ''' </summary>
    Public Sub New()
      InitializeComponent()
    End Sub

  End Class
End Namespace
