' Edits a two-component single-precision vector by holding X and Y in fields copied at
' construction. The setters change only the copies, and only when the new number differs; they
' then mark the editor dirty and raise a change notice. OnSave writes both back through the
' structure's Update, so the wrapped structure is untouched until then.
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    Public Class Vector2DViewModel
        Inherits EditableObjectDataViewModelBase

        ''' <summary>
        ''' Read once by the constructor and written only by OnSave.
        ''' </summary>
        Private ReadOnly _value As FVector2D
        Private _xValue As Single
        Private _yValue As Single

        Public Sub New(value As FVector2D)
            _value = value
            _xValue = value.X
            _yValue = value.Y
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Vector2D"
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
