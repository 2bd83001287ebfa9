Imports UPK.Presentation

Namespace Packages.Objects.ValueEditors.SimpleTypes
    ''' <summary>
    ''' Edits a single Single value and hands it to the save action when the base class saves.
    ''' </summary>
    Public Class FloatViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _saveAction As Action(Of Single)

        ''' <summary>
        ''' Initializes a new instance of the FloatViewModel class.
        ''' </summary>
        ''' <param name="floatValue">The float value to be represented.</param>
        ''' <param name="saveAction">The action to be taken when changes need to be saved.</param>
        Public Sub New(floatValue As Single, saveAction As Action(Of Single))
            _floatValue = floatValue
            _saveAction = saveAction
        End Sub

        Private _floatValue As Single
        Public Property FloatValue As Single
            Get
                Return _floatValue
            End Get
            Set(value As Single)
                ' Only a different value marks the editor dirty and notifies. NaN never equals
                ' itself, so assigning NaN again still marks it dirty.
                If value <> _floatValue Then
                    _floatValue = value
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

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Float"
            End Get
        End Property

        Protected Overrides Sub OnSave()
            _saveAction.Invoke(_floatValue)
        End Sub
    End Class
End Namespace
