Imports System.Windows.Controls

Namespace Packages.Objects
  ''' <summary>
  ''' Interaction logic for QuatPropertyView.xaml
  ''' </summary>
  Partial Public Class QuatPropertyView
    Inherits UserControl

  End Class
End Namespace
