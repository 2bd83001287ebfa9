' Stands in for the maker's UPK.Utils library.
Namespace Adapters.Objects
    ''' <summary>
    ''' Four bytes of an object's extra data, read as an Int32, a Single, an object index and, with
    ''' the next four bytes, a name.
    ''' </summary>
    Friend NotInheritable Class ScannedExtraData
        Implements IScannedExtraData

        ''' <param name="data">The bytes the word is in; it starts at index.</param>
        Public Sub New(offset As Long, data As Byte(), index As Integer, package As IPackageAdapter)
            Me.Offset = offset
            ValueHex = BitConverter.ToString(data, index, 4).Replace("-", " ")
            IntValue = BitConverter.ToInt32(data, index)
            FloatValue = BitConverter.ToSingle(data, index)
            If IntValue <> 0 Then ObjectReference = package.GetObjectReferenceString(IntValue)
            If index + 8 <= data.Length AndAlso package.Names.HasIndex(IntValue) AndAlso BitConverter.ToInt32(data, index + 4) >= 0 Then
                Name = New NameAdapter(package.Names, New Core.UNameIndex With {.NameIndex = IntValue, .Suffix = BitConverter.ToInt32(data, index + 4)}).ToString()
            End If
        End Sub

        Public ReadOnly Property Offset As Long Implements IScannedExtraData.Offset
        Public ReadOnly Property ValueHex As String Implements IScannedExtraData.ValueHex
        Public ReadOnly Property IntValue As Integer Implements IScannedExtraData.IntValue
        Public ReadOnly Property FloatValue As Single Implements IScannedExtraData.FloatValue
        Public ReadOnly Property ObjectReference As String Implements IScannedExtraData.ObjectReference
        Public ReadOnly Property Name As String Implements IScannedExtraData.Name
    End Class
End Namespace
