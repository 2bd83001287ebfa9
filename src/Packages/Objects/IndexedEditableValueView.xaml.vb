' Declares the view's code-behind class and adds no logic of its own.
Imports System.Windows

Namespace Packages.Objects

Public Class IndexedEditableValueView

End Class

End Namespace
