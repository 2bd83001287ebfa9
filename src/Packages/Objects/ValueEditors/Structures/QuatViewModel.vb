' Edits a four-component single-precision value (X, Y, Z and W), and serves as the row editor for
' each plane of MatrixViewModel. The constructor copies the components into fields, the setters
' change only those copies, and OnSave hands all four to the structure's Update at once. A setter
' exits early when the new value equals the stored one, so setting the same number neither marks
' the editor dirty nor raises a notice. NaN never compares equal, so assigning NaN always does
' both.
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    Public Class QuatViewModel
        Inherits EditableObjectDataViewModelBase

        ''' <summary>
        ''' Source and destination of the edit; it is read in the constructor and written only by
        ''' OnSave.
        ''' </summary>
        Private ReadOnly _value As FQuat
        Private _xValue As Single
        Private _yValue As Single
        Private _zValue As Single
        Private _wValue As Single

        Public Sub New(value As FQuat)
            _value = value
            _xValue = value.X
            _yValue = value.Y
            _zValue = value.Z
            _wValue = value.W
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Quat"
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

        Public Property WValue As Single
            Get
                Return _wValue
            End Get
            Set(value As Single)
                If value = _wValue Then Exit Property
                _wValue = value
                IsDirty = True
                OnPropertyChanged()
            End Set
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' Passes the components in X, Y, Z, W order.
        ''' </summary>
        Protected Overrides Sub OnSave()
            _value.Update(XValue, YValue, ZValue, WValue)
        End Sub
    End Class
End Namespace
