' Edits a structure of two integers by copying its X and Y into local fields and changing only
' those copies as XValue and YValue are set. Both are written back together through the
' structure's Update when OnSave runs. Each setter returns early for a value equal to the current
' one, so only a real change marks the editor dirty and raises a change notice.
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    Public Class IntPointViewModel
        Inherits EditableObjectDataViewModelBase

        ''' <summary>
        ''' The structure being edited; the constructor reads it and only OnSave writes to it.
        ''' </summary>
        Private ReadOnly _value As FIntPoint
        Private _xValue As Integer
        Private _yValue As Integer

        Public Sub New(value As FIntPoint)
            _value = value
            _xValue = value.X
            _yValue = value.Y
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "IntPoint"
            End Get
        End Property

        Public Property XValue As Integer
            Get
                Return _xValue
            End Get
            Set(value As Integer)
                If value = _xValue Then Exit Property
                _xValue = value
                IsDirty = True
                OnPropertyChanged()
            End Set
        End Property

        Public Property YValue As Integer
            Get
                Return _yValue
            End Get
            Set(value As Integer)
                If value = _yValue Then Exit Property
                _yValue = value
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
            _value.Update(XValue, YValue)
        End Sub
    End Class
End Namespace
