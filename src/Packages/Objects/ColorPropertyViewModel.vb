' Edits a four-byte color as a "#AARRGGBB" hex string. The constructor builds the string from the
' adapter's bytes, and the setter marks the model dirty. DoSave parses the string back into bytes.
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Core

Namespace Packages.Objects
Public Class ColorPropertyViewModel
    Inherits PropertyViewModelBase(Of FObjectPropertyAdapter(Of FColor))

    Private _color As String

    Public Sub New(value As FObjectPropertyAdapter(Of FColor))
        MyBase.New(value)
        ' The bytes are stored as B, G, R, A and reversed into A, R, G, B order. For example,
        ' {10,20,30,FF} becomes "#FF302010".
        _color = "#" + BitConverter.ToString(value.Value.Value.Reverse.ToArray).Replace("-", "")
    End Sub

    Public Property Color() As String
        Get
            Return _color
        End Get
        Set(ByVal value As String)
            If value <> _color Then
                _color = value
                IsDirty = True
                OnPropertyChanged("Color")
            End If
        End Set
    End Property

    Public Overrides Sub DoSave()
        ' Each two-digit pair is parsed on its own. The setter does not check its input, so text
        ' shorter than nine characters or with non-hex digits throws here.
        Dim a As Byte = CByte(Integer.Parse(_color.Substring(1, 2), System.Globalization.NumberStyles.HexNumber))
        Dim r As Byte = CByte(Integer.Parse(_color.Substring(3, 2), System.Globalization.NumberStyles.HexNumber))
        Dim g As Byte = CByte(Integer.Parse(_color.Substring(5, 2), System.Globalization.NumberStyles.HexNumber))
        Dim b As Byte = CByte(Integer.Parse(_color.Substring(7, 2), System.Globalization.NumberStyles.HexNumber))

        ' The bytes are written in B, G, R, A order, the reverse of the string, matching how the
        ' constructor read them.
        _value.Value.Update(New Byte() {b, g, r, a})
    End Sub
End Class
End Namespace
