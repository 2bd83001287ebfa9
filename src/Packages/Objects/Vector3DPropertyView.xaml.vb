Imports System.Windows.Controls

Namespace Packages.Objects
  ''' <summary>
  ''' Interaction logic for Vector3DPropertyView.xaml
  ''' </summary>
  Partial Public Class Vector3DPropertyView
    Inherits UserControl
  End Class
End Namespace
