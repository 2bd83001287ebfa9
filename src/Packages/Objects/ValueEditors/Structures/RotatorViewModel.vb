' Edits a rotation held as pitch, yaw and roll, copying each into a double-precision field at
' construction. The setters touch only those copies, and they mark the editor dirty and raise a
' change notice only when the number actually differs. OnSave writes all three back through the
' structure's Update in pitch, yaw, roll order. Until OnSave runs, the wrapped structure still
' holds its original angles.
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    Public Class RotatorViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _value As FRotator
        Private _pitchValue As Double
        Private _yawValue As Double
        Private _rollValue As Double

        Public Sub New(value As FRotator)
            ' Kept for OnSave; the angle fields below are independent value copies.
            _value = value
            _pitchValue = value.Pitch
            _yawValue = value.Yaw
            _rollValue = value.Roll
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Rotator"
            End Get
        End Property

        Public Property PitchValue As Double
            Get
                Return _pitchValue
            End Get
            Set(value As Double)
                ' The comparison is exact, so a value that differs only in its last bit still
                ' counts as a change.
                If value = _pitchValue Then Exit Property
                _pitchValue = value
                IsDirty = True
                OnPropertyChanged()
            End Set
        End Property

        Public Property YawValue As Double
            Get
                Return _yawValue
            End Get
            Set(value As Double)
                If value = _yawValue Then Exit Property
                _yawValue = value
                IsDirty = True
                OnPropertyChanged()
            End Set
        End Property

        Public Property RollValue As Double
            Get
                Return _rollValue
            End Get
            Set(value As Double)
                If value = _rollValue Then Exit Property
                _rollValue = value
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
            _value.Update(PitchValue, YawValue, RollValue)
        End Sub
    End Class
End Namespace
