' Read-only dialog model that carries a property's info, its hex text and its byte count to a
' detail view. All three are set once in the constructor.
Imports UPK.Explorer.Packages.Objects.Properties
Imports UPK.Presentation.Dialogs

Namespace Packages.Objects.ValueEditors
Public Class BinaryDataDetailViewModel
    Inherits DialogViewModelBase

    Sub New(ByVal propInfo As IPropertyInfo, ByVal valueHex As String, ByVal byteCount As Integer)
        MyBase.New(True)
        _PropInfo = propInfo
        _ValueHex = valueHex
        _ByteCount = byteCount
    End Sub

    Public ReadOnly Property PropInfo As IPropertyInfo
    Public ReadOnly Property ValueHex As String
    Public ReadOnly Property ByteCount As Integer
End Class
End Namespace
