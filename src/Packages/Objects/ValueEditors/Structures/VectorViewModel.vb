' Edits a three-component single-precision vector (X, Y and Z), kept as field copies taken from
' the structure at construction. Each setter returns early for an equal value; otherwise it stores
' the value, marks the editor dirty and raises a change notice. OnSave sends all three back
' through the structure's Update in X, Y, Z order, and until then the structure keeps its original
' values.
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    Public Class VectorViewModel
        Inherits EditableObjectDataViewModelBase

        ''' <summary>
        ''' The structure being edited; only the constructor reads it and only OnSave writes to it.
        ''' </summary>
        Private ReadOnly _value As FVector
        Private _xValue As Single
        Private _yValue As Single
        Private _zValue As Single

        Public Sub New(value As FVector)
            _value = value
            _xValue = value.X
            _yValue = value.Y
            _zValue = value.Z
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Vector"
            End Get
        End Property

        Public Property XValue As Single
            Get
                Return _xValue
            End Get
            Set(value As Single)
                If value = _xValue Then Exit Property
                _xValue = value
                IsDirty = True
                OnPropertyChanged()
            End Set
        End Property

        Public Property YValue As Single
            Get
                Return _yValue
            End Get
            Set(value As Single)
                If value = _yValue Then Exit Property
                _yValue = value
                IsDirty = True
                OnPropertyChanged()
            End Set
        End Property

        Public Property ZValue As Single
            Get
                Return _zValue
            End Get
            Set(value As Single)
                If value = _zValue Then Exit Property
                _zValue = value
                IsDirty = True
                OnPropertyChanged()
            End Set
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Sub OnSave()
            _value.Update(XValue, YValue, ZValue)
        End Sub
    End Class
End Namespace
