' Declares the named editable value view class, which adds no members here.
Namespace Packages.Objects
Public Class NamedEditableValueView
End Class
End Namespace
