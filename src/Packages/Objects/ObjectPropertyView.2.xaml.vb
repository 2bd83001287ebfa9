Imports System.Windows.Controls

Namespace Packages.Objects
  ''' <summary>
  ''' Interaction logic for ObjectPropertyView.xaml; its base class and constructor are in
  ''' ObjectPropertyView.xaml.vb, as in the other property views.
  ''' </summary>
  Partial Public Class ObjectPropertyView

  End Class
End Namespace
