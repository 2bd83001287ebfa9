' Presents an unhandled property read-only as hex text and a byte count taken once at
' construction; DoSave writes nothing back.
Imports UPK.Explorer.UI.Common.ViewModels
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects
  Public Class UnsupportedPropertyViewModel
    Inherits PropertyViewModelBase(Of FObjectPropertyAdapter)

    Private _ValueHex As String
    Private _ByteCount As Integer

    Public Sub New(value As FObjectPropertyAdapter)
      MyBase.New(value)

      ' Example: bytes 1, 2, 171 become "01-02-AB" and then "01 02 AB".
      _ValueHex = BitConverter.ToString(_value.ValueAsBytes).Replace("-", " ")
      _ByteCount = _value.ValueAsBytes.Count
    End Sub

    Public ReadOnly Property ValueHex As String
      Get
        Return _ValueHex
      End Get
    End Property

    Public ReadOnly Property ByteCount As Integer
      Get
        Return _ByteCount
      End Get
    End Property

    Public Overrides Sub DoSave()
    End Sub
  End Class
End Namespace
