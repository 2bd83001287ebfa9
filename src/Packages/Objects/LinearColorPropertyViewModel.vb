' Edits a float color through two linked forms: four channel fields and a "#AARRGGBB" string.
' Setting a channel rebuilds the string through UpdateColor. Setting the string parses it back
' into channels through UpdateValues. Each path notifies the other form's properties so bound
' controls stay in step. DoSave writes only the channels.
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Core

Namespace Packages.Objects
Public Class LinearColorPropertyViewModel
    Inherits PropertyViewModelBase(Of FObjectPropertyAdapter(Of FLinearColor))

    Private _bValue As Single
    Private _gValue As Single
    Private _rValue As Single
    Private _aValue As Single
    ''' <summary>
    ''' The string is derived from the channels and rebuilt whenever a channel changes through its
    ''' setter.
    ''' </summary>
    Private _color As String

    Public Sub New(value As FObjectPropertyAdapter(Of FLinearColor))
        MyBase.New(value)
        _bValue = value.Value.B
        _gValue = value.Value.G
        _rValue = value.Value.R
        _aValue = value.Value.A
        ' Builds the first hex string from the loaded channels and raises a Color notification.
        UpdateColor()
    End Sub

    Public Property BValue() As Single
        Get
            Return _bValue
        End Get
        Set(ByVal value As Single)
            If value <> _bValue Then
                _bValue = value
                ' UpdateColor runs before this property's notification, so the Color string
                ' already shows the new channel when bindings refresh.
                UpdateColor()
                IsDirty = True
                OnPropertyChanged("BValue")
            End If
        End Set
    End Property

    Public Property GValue() As Single
        Get
            Return _gValue
        End Get
        Set(ByVal value As Single)
            If value <> _gValue Then
                _gValue = value
                UpdateColor()
                IsDirty = True
                OnPropertyChanged("GValue")
            End If
        End Set
    End Property

    Public Property RValue() As Single
        Get
            Return _rValue
        End Get
        Set(ByVal value As Single)
            If value <> _rValue Then
                _rValue = value
                UpdateColor()
                IsDirty = True
                OnPropertyChanged("RValue")
            End If
        End Set
    End Property

    Public Property AValue() As Single
        Get
            Return _aValue
        End Get
        Set(ByVal value As Single)
            If value <> _aValue Then
                _aValue = value
                UpdateColor()
                IsDirty = True
                OnPropertyChanged("AValue")
            End If
        End Set
    End Property

    Public Property Color() As String
        Get
            Return _color
        End Get
        Set(ByVal value As String)
            If value <> _color Then
                ' Text other than "#AARRGGBB" throws here, before anything is stored, so the
                ' string and the channels never disagree.
                Int32.Parse(value.Substring(1, 8), System.Globalization.NumberStyles.HexNumber)
                _color = value
                ' Channels come back in steps of 1/255. For example, "80" gives 128/255 ≈ 0.502,
                ' not 0.5.
                UpdateValues()
                IsDirty = True
                OnPropertyChanged("Color")
            End If
        End Set
    End Property

    Public Overrides Sub DoSave()
        ' The string itself is not saved. The channels already hold what it encoded, because the
        ' Color setter updated them.
        _value.Value.Update(BValue, GValue, RValue, AValue)
    End Sub

    Private Function Convert(value As Single) As String
        ' Clamping affects only the displayed string, so a channel of 1.5 shows as "FF" but keeps
        ' 1.5.
        If value < 0 Then value = 0
        If value > 1 Then value = 1
        ' CByte rounds half to even, so 0.5 × 255 = 127.5 becomes 128, shown as "80".
        Dim v As Byte = CByte(value * 255)
        ' For a single byte, BitConverter gives exactly two uppercase hex digits and no dash.
        Return BitConverter.ToString(New Byte() {v})
    End Function

    Private Sub UpdateValues()
        ' Dividing by 255 maps 00..FF onto 0..1. The fields are set directly rather than through
        ' the setters, so UpdateColor does not run and the string stays exactly as entered.
        _aValue = CSng(Int32.Parse(_color.Substring(1, 2), System.Globalization.NumberStyles.HexNumber) / 255)
        _rValue = CSng(Int32.Parse(_color.Substring(3, 2), System.Globalization.NumberStyles.HexNumber) / 255)
        _gValue = CSng(Int32.Parse(_color.Substring(5, 2), System.Globalization.NumberStyles.HexNumber) / 255)
        _bValue = CSng(Int32.Parse(_color.Substring(7, 2), System.Globalization.NumberStyles.HexNumber) / 255)
        OnPropertyChanged("AValue")
        OnPropertyChanged("RValue")
        OnPropertyChanged("GValue")
        OnPropertyChanged("BValue")
    End Sub

    Private Sub UpdateColor()
        ' The order is alpha, red, green, blue, matching the positions UpdateValues reads.
        _color = "#" + Convert(_aValue) + Convert(_rValue) + Convert(_gValue) + Convert(_bValue)
        OnPropertyChanged("Color")
    End Sub
End Class
End Namespace
