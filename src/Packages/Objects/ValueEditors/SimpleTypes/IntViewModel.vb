Imports UPK.Presentation

Namespace Packages.Objects.ValueEditors.SimpleTypes
    ''' <summary>
    ''' Edits a single Int32 value and hands it to the save action when the base class saves.
    ''' </summary>
    Public Class IntViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _saveAction As Action(Of Integer)

        ''' <summary>
        ''' Initializes a new instance of the IntViewModel class.
        ''' </summary>
        ''' <param name="intValue">The intValue parameter is an Integer value that represents the initial value of the integer.</param>
        ''' <param name="saveAction">The saveAction parameter is an Action delegate that is used to specify the method to be executed when saving.</param>
        Public Sub New(intValue As Integer, saveAction As Action(Of Integer))
            _intValue = intValue
            _saveAction = saveAction
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Int32"
            End Get
        End Property

        Private _intValue As Integer
        Public Property IntValue As Integer
            Get
                Return _intValue
            End Get
            Set(value As Integer)
                ' Assigning the current value again does nothing, so re-entering the same number
                ' neither marks the editor dirty nor raises PropertyChanged.
                If value <> _intValue Then
                    _intValue = value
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
            _saveAction.Invoke(_intValue)
        End Sub
    End Class
End Namespace
