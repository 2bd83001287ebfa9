' Edits an Int32 both as a boolean and as a raw integer, keeping the two in sync. Each setter
' updates the other backing field, raises notifications for both properties and marks the model
' dirty. OnSave passes the current integer to the caller's save action.
Namespace Packages.Objects.ValueEditors.SimpleTypes
Public Class BoolAsInt32ViewModel
    Inherits EditableObjectDataViewModelBase

    Private ReadOnly _saveAction As Action(Of Int32)

    Private _intValue As Int32
    Public Property BoolValue As Boolean
        Get
            Return _boolValue
        End Get
        Set(value As Boolean)
            ' If the value is unchanged, the setter returns early and nothing is marked dirty.
            If value = _boolValue Then Return

            _boolValue = value
            ' The integer is normalized to 1 or 0 whenever the boolean is set.
            If _boolValue Then
                _intValue = 1
            Else
                _intValue = 0
            End If
            OnPropertyChanged(NameOf(IntValue))
            IsDirty = True
            OnPropertyChanged(NameOf(BoolValue))
        End Set
    End Property
    Private _boolValue As Boolean

    Public Property IntValue As Int32
        Get
            Return _intValue
        End Get
        Set(value As Int32)
            If value = _intValue Then Return

            _intValue = value
            ' Only positive values read as True: 3 gives True, while 0 and -1 both give False.
            _boolValue = _intValue > 0
            OnPropertyChanged(NameOf(BoolValue))
            IsDirty = True
            OnPropertyChanged(NameOf(IntValue))
        End Set
    End Property

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property DataType As String
        Get
            Return "Boolean stored as Int32"
        End Get
    End Property

    Public Sub New(ByVal intValue As Int32, ByVal saveAction As Action(Of Int32))
        _intValue = intValue
        ' The same greater-than-zero rule applies at construction.
        _boolValue = intValue > 0
        _saveAction = saveAction
    End Sub

    Protected Overrides Sub OnSave()
        _saveAction.Invoke(_intValue)
    End Sub

End Class
End Namespace
