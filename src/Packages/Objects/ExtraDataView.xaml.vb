' Declares the view's code-behind class and adds no logic of its own.
Namespace Packages.Objects

Public Class ExtraDataView

End Class

End Namespace
