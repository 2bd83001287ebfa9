' Edits a string property and tracks how many bytes the edit adds or removes. The setter
' recomputes SizeDiff from the change in character count, doubling it for the Unicode format.
' DoSave hands the new text to the adapter.
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Core

Namespace Packages.Objects
Public Class StrPropertyViewModel
    Inherits PropertyViewModelBase(Of FObjectStrPropertyAdapter)

    Private ReadOnly _originalLenght As Integer
    Private _stringValue As String
    Private _isOversized As BoolAsBytePropertyView

    Public Sub New(value As FObjectStrPropertyAdapter)
        MyBase.New(value)
        _stringValue = value.ValueString
        ' The loaded text's length is the fixed baseline for every SizeDiff calculation.
        _originalLenght = _stringValue.Count
    End Sub

    Public Property StringValue() As String
        Get
            Return _stringValue
        End Get
        Set(ByVal value As String)
            ' SizeDiff is measured against the original length, not the previous edit, so
            ' returning to the original length gives 0 even though IsDirty stays True.
            If value <> _stringValue Then
                _stringValue = value
                If _value.Format = FStringFormat.Unicode Then
                    ' Unicode uses two bytes per character. For example, growing from 5 to 8
                    ' characters gives 6 bytes, while the other format gives 3.
                    Me.SizeDiff = (_stringValue.Count - _originalLenght) * 2
                Else
                    Me.SizeDiff = _stringValue.Count - _originalLenght
                End If
                IsDirty = True
                OnPropertyChanged("StringValue")
            End If
        End Set
    End Property

    Public Overrides Sub DoSave()
        ' Only the text is passed on; the adapter's UpdateStringValue handles the encoding.
        _value.UpdateStringValue(_stringValue)
    End Sub

End Class
End Namespace
