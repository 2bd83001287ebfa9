' Read-only pairing of an object adapter with an integer size difference, both set once in the
' constructor.
Imports UPK.Utils.Adapters.Objects

Namespace Packages
  Public Class DirtyObject

    Public Sub New(dirtyObject As IObjectAdapter, sizeDiff As Integer)
      _DirtyObject = dirtyObject
      _SizeDiff = sizeDiff
    End Sub

    Public ReadOnly Property DirtyObject As IObjectAdapter
      Get
        Return _DirtyObject
      End Get
    End Property
    Private ReadOnly _DirtyObject As IObjectAdapter

    Public ReadOnly Property SizeDiff() As Integer
      Get
        Return _SizeDiff
      End Get
    End Property
    Private ReadOnly _SizeDiff As Integer
  End Class
End Namespace
