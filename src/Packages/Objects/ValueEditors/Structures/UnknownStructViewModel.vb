' Shows an unrecognized structure as its raw bytes in spaced hex, labelled with the structure name
' passed in rather than a fixed type name. Everything is set once in the constructor, nothing is
' editable, and OnSave does nothing. The only action is a command that opens a detail dialog with
' the hex text and the byte count.
Imports System.Windows.Input
Imports UPK.Explorer.Packages.Objects.Properties
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs

Namespace Packages.Objects.ValueEditors.Structures
    Public Class UnknownStructViewModel
        Inherits EditableObjectDataViewModelBase
        Private ReadOnly _strucName As String
        Private ReadOnly _propertyDisplayer As IDialogDisplayer
        Private ReadOnly _propInfo As IPropertyInfo

        Public Sub New(strucName As String, propInfo As IPropertyInfo, bytes() As Byte, propertyDisplayer As IDialogDisplayer)
            _strucName = strucName
            ' Two hex digits per byte, separated by spaces, so three bytes show as "0A 1B 2C".
            _ValueHex = BitConverter.ToString(bytes).Replace("-", " ")
            _ByteCount = bytes.Count
            _propInfo = propInfo
            _propertyDisplayer = propertyDisplayer
            _ShowDataCommand = New AsyncRelayCommand(AddressOf ShowDataCommandExecuteAsync)
        End Sub

        Private _ValueHex As String
        Public ReadOnly Property ValueHex As String
            Get
                Return _ValueHex
            End Get
        End Property

        Private _ByteCount As Integer
        Public ReadOnly Property ByteCount As Integer
            Get
                Return _ByteCount
            End Get
        End Property

        Private _ShowDataCommand As ICommand
        Public ReadOnly Property ShowDataCommand As ICommand
            Get
                Return _ShowDataCommand
            End Get
        End Property

        Public Overrides ReadOnly Property DataType As String
            Get
                Return _strucName
            End Get
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                ' Uses integer division: 64 bytes give 2 rows, and anything under 64 gives 1.
                Return Math.Max(ByteCount \ 32, 1)
            End Get
        End Property

        Public ReadOnly Property CanShowHex As Boolean
            Get
                ' Turns False from 33 bytes on, while RowCount stays 1 until 64 bytes.
                Return ByteCount <= 32
            End Get
        End Property

        Protected Overrides Sub OnSave()

        End Sub

        Private Async Function ShowDataCommandExecuteAsync() As Task
            Await _propertyDisplayer.ShowDialogAsync(New BinaryDataDetailViewModel(_propInfo, ValueHex, ByteCount))
        End Function
    End Class
End Namespace
