' Edits a byte both as a boolean and as a raw number, keeping the two in sync. Each setter updates
' the other backing field, raises change notifications for both properties and marks the model
' dirty. OnSave passes the current byte to the save action supplied by the caller.
Namespace Packages.Objects.ValueEditors.SimpleTypes
Public Class BoolAsByteViewModel
    Inherits EditableObjectDataViewModelBase

    Private ReadOnly _saveAction As Action(Of Byte)

    Private _byteValue As Byte
    Public Property BoolValue As Boolean
        Get
            Return _boolValue
        End Get
        Set(value As Boolean)
            ' If the value is unchanged, the setter returns early and does not set the dirty flag
            ' or raise a notification.
            If value = _boolValue Then Return

            _boolValue = value
            ' Setting the boolean normalizes the byte to 1 or 0. For example, a stored 5 that is
            ' switched off and then on again becomes 1.
            If _boolValue Then
                _byteValue = 1
            Else
                _byteValue = 0
            End If
            OnPropertyChanged(NameOf(ByteValue))
            IsDirty = True
            OnPropertyChanged(NameOf(BoolValue))
        End Set
    End Property
    Private _boolValue As Boolean

    Public Property ByteValue As Byte
        Get
            Return _byteValue
        End Get
        Set(value As Byte)
            If value = _byteValue Then Return

            _byteValue = value
            ' Any nonzero byte reads as True, and the byte itself is kept as entered, so 2 stays
            ' 2.
            _boolValue = _byteValue > 0
            OnPropertyChanged(NameOf(BoolValue))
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
            Return "Boolean stored as byte"
        End Get
    End Property

    Public Sub New(ByVal byteValue As Byte, ByVal saveAction As Action(Of Byte))
        _byteValue = byteValue
        ' Both fields are seeded from the same byte without marking the model dirty.
        _boolValue = byteValue > 0
        _saveAction = saveAction
    End Sub

    Protected Overrides Sub OnSave()
        _saveAction.Invoke(_byteValue)
    End Sub

End Class
End Namespace
