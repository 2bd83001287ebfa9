Imports System.Windows.Controls

Namespace Packages.Objects
  ''' <summary>
  ''' Interaction logic for Vector2DPropertyView.xaml
  ''' </summary>
  Partial Public Class Vector2DPropertyView
    Inherits UserControl

  End Class
End Namespace
