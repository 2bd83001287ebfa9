Imports UPK.Presentation
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.SimpleTypes
    ''' <summary>
    ''' Edits a text value and tracks how much its stored size changes from the original.
    ''' </summary>
    Public Class StringViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _originalLenght As Integer
        Private ReadOnly _format As FStringFormat
        Private ReadOnly _updateAction As Action(Of String)
        Private _stringValue As String

        ''' <summary>
        ''' Initializes an instance of the StringViewModel class.
        ''' </summary>
        ''' <param name="value">The string value to be used for the view model.</param>
        ''' <param name="updateAction">The action to be taken when the string value is updated.</param>
        ''' <param name="format">The format of the string.</param>
        Public Sub New(value As String, updateAction As Action(Of String), format As FStringFormat)
            _stringValue = value
            _format = format
            _updateAction = updateAction
            ' Fixed at construction, so SizeDiff is always measured against the starting text. The
            ' value passed in must not be Nothing.
            _originalLenght = _stringValue.Count()
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "String"
            End Get
        End Property

        Public Property StringValue As String
            Get
                Return _stringValue
            End Get
            Set(value As String)
                If value <> _stringValue Then
                    _stringValue = value
                    ' Unicode text takes two bytes per character and other text one. With an
                    ' original of 5 characters and a new text of 8, SizeDiff is 6 for Unicode and
                    ' 3 otherwise. Restoring the original length brings it back to 0.
                    If _format = FStringFormat.UniCode Then
                        SizeDiff = (_stringValue.Count() - _originalLenght) * 2
                    Else
                        SizeDiff = _stringValue.Count() - _originalLenght
                    End If
                    IsDirty = True
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Sub OnSave()
            _updateAction.Invoke(_stringValue)
        End Sub
    End Class
End Namespace
