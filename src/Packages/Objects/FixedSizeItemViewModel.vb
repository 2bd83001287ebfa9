' Read-only view of one ByteArray element. It stores a space-separated hex dump and the byte
' length. For exactly four bytes, it also reads a 32-bit integer and asks the package whether that
' number names an object reference. Every value is computed once in the constructor, and the
' package is used only there and is not kept.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Properties.Arrays

Namespace Packages.Objects
    Public Class FixedSizeItemViewModel
        Inherits ArrayItemViewModelBase

        Public Sub New(package As IPackageAdapter, value As ByteArray, arrayName As String, arrayIndex As Integer, arrayType As String)
            MyBase.New(arrayName, arrayIndex, arrayType)

            _ValueHex = BitConverter.ToString(value.ValueAsBytes).Replace("-", " ")
            _ByteCount = value.ValueAsBytes.Count()

            ' Only 4-byte values are interpreted. For any other length, IntValue stays 0,
            ' ObjectReferenceName stays Nothing and IsObjectReference stays False.
            If ByteCount = 4 Then
                ' BitConverter reads in machine byte order, so on little-endian hardware the bytes
                ' 01 00 00 00 give 1.
                _IntValue = BitConverter.ToInt32(value.ValueAsBytes)
                _ObjectReferenceName = package.GetObjectReferenceString(IntValue)
                ' A null or empty name from the package means the integer is not treated as a
                ' reference.
                _IsObjectReference = Not String.IsNullOrEmpty(ObjectReferenceName)
            End If
        End Sub

        Private ReadOnly _ValueHex As String
        Public ReadOnly Property ValueHex As String
            Get
                Return _ValueHex
            End Get
        End Property

        Private ReadOnly _IntValue As Integer
        Public ReadOnly Property IntValue As Integer
            Get
                Return _IntValue
            End Get
        End Property

        Private ReadOnly _ByteCount As Integer
        Public ReadOnly Property ByteCount As Integer
            Get
                Return _ByteCount
            End Get
        End Property

        Private ReadOnly _ObjectReferenceName As String
        Public ReadOnly Property ObjectReferenceName As String
            Get
                Return _ObjectReferenceName
            End Get
        End Property

        Private ReadOnly _IsObjectReference As Boolean
        Public ReadOnly Property IsObjectReference As Boolean
            Get
                Return _IsObjectReference
            End Get
        End Property
    End Class
End Namespace
