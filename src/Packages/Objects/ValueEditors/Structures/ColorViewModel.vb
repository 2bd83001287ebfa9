' Edits a color as a "#AARRGGBB" hex string. The string is built from the color's bytes when the
' editor is created and parsed back into bytes on save. The color object is kept and updated in
' place.
Imports UPK.Presentation
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    Public Class ColorViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _value As FColor

        ''' <summary>
        ''' Initializes an instance of the ColorViewModel class.
        ''' </summary>
        ''' <param name="value">The value parameter is an instance of the FColor class that represents the color value.</param>
        Public Sub New(value As FColor)
            _value = value
            ' BitConverter yields dash-separated hex pairs, and removing the dashes gives, for
            ' example, A=255, R=16, G=32, B=0 → "#FF102000".
            _color = $"#{BitConverter.ToString(New Byte() {value.A, value.R, value.G, value.B}).Replace("-", "")}"
        End Sub

        Private _color As String
        Public Property Color As String
            Get
                Return _color
            End Get
            Set(value As String)
                If value <> _color Then
                    _color = value
                    IsDirty = True
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Color"
            End Get
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Sub OnSave()
            ' The pairs are read at offsets 1, 3, 5 and 7, so the string must be "#" plus eight
            ' hex digits in ARGB order. A shorter string or a non-hex digit makes Substring or
            ' Integer.Parse throw.
            Dim newA As Byte = CByte(Integer.Parse(_color.Substring(1, 2), Globalization.NumberStyles.HexNumber))
            Dim newR As Byte = CByte(Integer.Parse(_color.Substring(3, 2), Globalization.NumberStyles.HexNumber))
            Dim newG As Byte = CByte(Integer.Parse(_color.Substring(5, 2), Globalization.NumberStyles.HexNumber))
            Dim newB As Byte = CByte(Integer.Parse(_color.Substring(7, 2), Globalization.NumberStyles.HexNumber))
            ' Update takes its arguments in B, G, R, A order, the reverse of the string's order.
            _value.Update(newB, newG, newR, newA)
        End Sub
    End Class
End Namespace
