' Read-only view model for an array property shown as raw bytes. The constructor captures the
' element count, a hex dump and the byte length once. TagType appends the count to the base type
' name, and DoSave is empty, so nothing here is written back.
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects
    Public Class ByteArrayPropertyViewModel
        Inherits PropertyViewModelBase(Of FObjectArrayPropertyAdapter)

        Public Sub New(value As FObjectArrayPropertyAdapter)
            MyBase.New(value)

            _Count = value.Count
            ' BitConverter yields text such as 0A-FF-10; replacing the dashes gives
            ' space-separated pairs such as 0A FF 10.
            _ValueHex = BitConverter.ToString(_value.ValueAsBytes).Replace("-", " ")
            _ByteCount = _value.ValueAsBytes.Count()
        End Sub

        Public Overrides ReadOnly Property TagType As String
            Get
                ' Example: a base TagType of X with a Count of 3 displays as X[3].
                Return $"{MyBase.TagType}[{Count}]"
            End Get
        End Property

        Private ReadOnly _Count As Integer
        Public ReadOnly Property Count As Integer
            Get
                Return _Count
            End Get
        End Property

        Private ReadOnly _ValueHex As String
        Public ReadOnly Property ValueHex As String
            Get
                Return _ValueHex
            End Get
        End Property

        Private ReadOnly _ByteCount As Integer
        Public ReadOnly Property ByteCount As Integer
            Get
                Return _ByteCount
            End Get
        End Property

        Public Overrides Sub DoSave()

        End Sub
    End Class
End Namespace
