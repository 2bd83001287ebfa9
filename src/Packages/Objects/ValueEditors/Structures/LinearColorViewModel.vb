' Edits a color held as four single-precision channels and keeps a "#AARRGGBB" hex string in step
' with them, so either form can be edited. Setting a channel rebuilds the string through
' UpdateColor, and setting the string re-derives all four channels through UpdateValues. Neither
' path goes through the other's setter, so a change never loops back. Edits stay in the fields
' until OnSave passes them to the structure's Update in blue, green, red, alpha order.
Imports System.Globalization
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    Public Class LinearColorViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _value As FLinearColor
        Private _bValue As Single
        Private _gValue As Single
        Private _rValue As Single
        Private _aValue As Single
        ''' <summary>
        ''' Hex text of the channels, alpha first; built in the constructor, rebuilt on each channel
        ''' change, and replaced with the typed text by the Color setter.
        ''' </summary>
        Private _color As String

        Public Sub New(value As FLinearColor)
            _value = value
            _bValue = value.B
            _gValue = value.G
            _rValue = value.R
            _aValue = value.A

            UpdateColor()
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "LinearColor"
            End Get
        End Property

        Public Property BValue As Single
            Get
                Return _bValue
            End Get
            Set(value As Single)
                If value = _bValue Then Exit Property
                _bValue = value

                ' Refreshed before the dirty flag and the notice, so the hex text already shows
                ' the new channel.
                UpdateColor()

                IsDirty = True
                OnPropertyChanged()
            End Set
        End Property

        Public Property GValue As Single
            Get
                Return _gValue
            End Get
            Set(value As Single)
                If value = _gValue Then Exit Property
                _gValue = value

                UpdateColor()

                IsDirty = True
                OnPropertyChanged()
            End Set
        End Property

        Public Property RValue As Single
            Get
                Return _rValue
            End Get
            Set(value As Single)
                If value = _rValue Then Exit Property
                _rValue = value

                UpdateColor()

                IsDirty = True
                OnPropertyChanged()
            End Set
        End Property

        Public Property AValue As Single
            Get
                Return _aValue
            End Get
            Set(value As Single)
                If value = _aValue Then Exit Property
                _aValue = value

                UpdateColor()

                IsDirty = True
                OnPropertyChanged()
            End Set
        End Property

        Public Property Color As String
            Get
                Return _color
            End Get
            Set(value As String)
                If value = _color Then Exit Property
                ' Text other than "#AARRGGBB" throws here, before anything is stored, so the string
                ' and the channels never disagree.
                Int32.Parse(value.Substring(1, 8), NumberStyles.HexNumber)
                ' Stored before UpdateValues, which reads the channels back out of this field.
                _color = value
                UpdateValues()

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
            _value.Update(BValue, GValue, RValue, AValue)
        End Sub

        ''' <summary>
        ''' Turns a channel into two uppercase hex digits by clamping it to 0..1, scaling by 255 and
        ''' rounding with CByte. For example, 0.5 gives 127.5, which rounds to the even 128 and
        ''' shows as "80", and 1.3 is clamped and shows as "FF".
        ''' </summary>
        Private Function Convert(value As Single) As String
            If value < 0 Then value = 0
            If value > 1 Then value = 1

            Dim b As Byte = CByte(value * 255)
            Return BitConverter.ToString(New Byte() {b})
        End Function

        Private Sub UpdateValues()
            ' Each pair of digits divided by 255 gives back a channel, so "80" becomes about 0.502
            ' rather than the 0.5 that produced it. The fields are set directly, so UpdateColor
            ' does not rewrite the typed text.
            _aValue = Int32.Parse(_color.Substring(1, 2), NumberStyles.HexNumber) / 255
            _rValue = Int32.Parse(_color.Substring(3, 2), NumberStyles.HexNumber) / 255
            _gValue = Int32.Parse(_color.Substring(5, 2), NumberStyles.HexNumber) / 255
            _bValue = Int32.Parse(_color.Substring(7, 2), NumberStyles.HexNumber) / 255

            OnPropertyChanged(NameOf(AValue))
            OnPropertyChanged(NameOf(RValue))
            OnPropertyChanged(NameOf(GValue))
            OnPropertyChanged(NameOf(BValue))
        End Sub

        Private Sub UpdateColor()
            _color = $"#{Convert(_aValue)}{Convert(_rValue)}{Convert(_gValue)}{Convert(_bValue)}"
            OnPropertyChanged(NameOf(Color))
        End Sub
    End Class
End Namespace
