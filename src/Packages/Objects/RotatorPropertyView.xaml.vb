Imports System.Windows.Controls

Namespace Packages.Objects
  ''' <summary>
  ''' Interaction logic for RotatorPropertyView.xaml
  ''' </summary>
  Partial Public Class RotatorPropertyView
    Inherits UserControl
  End Class
End Namespace
