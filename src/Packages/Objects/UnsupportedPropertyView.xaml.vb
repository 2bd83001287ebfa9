Imports System.Windows.Controls

Namespace Packages.Objects
  Partial Public Class UnsupportedPropertyView
    Inherits UserControl
  End Class
End Namespace
