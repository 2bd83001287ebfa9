' Holds one byte for editing. The setter marks the model dirty only when the value actually
' changes, and OnSave hands the current byte to the save action supplied by the caller.
Namespace Packages.Objects.ValueEditors.SimpleTypes

Public Class ByteViewModel
    Inherits EditableObjectDataViewModelBase

    Private ReadOnly _saveAction As Action(Of Byte)

    Private _byteValue As Byte
    Public Property ByteValue As Byte
        Get
            Return _byteValue
        End Get
        Set(value As Byte)
            ' Assigning the same value returns early, so the model is not marked dirty.
            If value = _byteValue Then Return

            _byteValue = value
            IsDirty = True
            OnPropertyChanged(NameOf(ByteValue))
        End Set
    End Property

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property DataType As String
        Get
            Return "Byte"
        End Get
    End Property

    Public Sub New(ByVal byteValue As Byte, ByVal saveAction As Action(Of Byte))
        _byteValue = byteValue
        _saveAction = saveAction
    End Sub

    Protected Overrides Sub OnSave()
        ' Writes the value out only through the callback, because the model has no other link to
        ' the stored data.
        _saveAction.Invoke(_byteValue)
    End Sub

End Class
End Namespace
