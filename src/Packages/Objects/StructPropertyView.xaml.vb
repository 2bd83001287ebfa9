Imports System.Windows.Controls

Namespace Packages.Objects
  Partial Public Class StructPropertyView
    Inherits UserControl
  End Class
End Namespace
