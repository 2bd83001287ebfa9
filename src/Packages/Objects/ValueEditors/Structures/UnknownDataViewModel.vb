' Shows raw bytes of no known type as spaced hex text and, for two sizes, as a guessed reading.
' Four bytes are read as an integer and looked up as an object reference in the package. Eight
' bytes are read as two integers and looked up as a name index with a numeric suffix. All values
' are fixed in the constructor and nothing is saved back; a command opens a detail dialog with the
' same hex text.
Imports System.Windows.Input
Imports UPK.Explorer.Packages.Objects.Properties
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters

Namespace Packages.Objects.ValueEditors.Structures
    Public Class UnknownDataViewModel
        Inherits EditableObjectDataViewModelBase
        Private ReadOnly _propertyDisplayer As IDialogDisplayer
        Private ReadOnly _propInfo As IPropertyInfo

        Public Sub New(package As IPackageAdapter, propInfo As IPropertyInfo, value As Byte(), propertyDisplayer As IDialogDisplayer)
            ' Joins the bytes as two-digit hex separated by spaces, so the bytes &H01 and &HAB
            ' show as "01 AB"; a null array throws here.
            _ValueHex = BitConverter.ToString(value).Replace("-", " ")
            _ByteCount = value.Count
            If ByteCount = 4 Then
                ' Read in the machine's byte order, starting at offset 0.
                _IntValue = BitConverter.ToInt32(value, 0)
                _ObjectReferenceName = package.GetObjectReferenceString(IntValue)
                _IsObjectReference = Not String.IsNullOrEmpty(ObjectReferenceName)
            ElseIf ByteCount = 8 Then
                _IntValue = BitConverter.ToInt32(value, 0)
                _IntValue2 = BitConverter.ToInt32(value, 4)

                ' Name is set only when the first integer is a known index; otherwise IsName stays
                ' False and Name stays Nothing.
                If package.Names.NameProvider.HasIndex(IntValue) Then
                    _Name = package.Names.NameProvider.GetName(IntValue)
                    ' The second integer is stored one above the shown suffix. A second value of 3
                    ' appends "_2", and 0 appends nothing.
                    If (IntValue2 > 0) Then _Name = $"{Name}_{IntValue2 - 1}"
                    _IsName = True
                End If

            End If
            _propInfo = propInfo
            _propertyDisplayer = propertyDisplayer
            _ShowDataCommand = New AsyncRelayCommand(AddressOf ShowDataCommandExecuteAsync)
        End Sub

        Private _ShowDataCommand As ICommand
        Public ReadOnly Property ShowDataCommand As ICommand
            Get
                Return _ShowDataCommand
            End Get
        End Property

        Private _ValueHex As String
        Public ReadOnly Property ValueHex As String
            Get
                Return _ValueHex
            End Get
        End Property

        Private _IntValue As Integer
        Public ReadOnly Property IntValue As Integer
            Get
                Return _IntValue
            End Get
        End Property

        Private _IntValue2 As Integer
        Public ReadOnly Property IntValue2 As Integer
            Get
                Return _IntValue2
            End Get
        End Property

        Private _ByteCount As Integer
        Public ReadOnly Property ByteCount As Integer
            Get
                Return _ByteCount
            End Get
        End Property

        Private _ObjectReferenceName As String
        Public ReadOnly Property ObjectReferenceName As String
            Get
                Return _ObjectReferenceName
            End Get
        End Property

        Private _IsObjectReference As Boolean
        Public ReadOnly Property IsObjectReference As Boolean
            Get
                Return _IsObjectReference
            End Get
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                ' One row per full 32 bytes, with at least one: 100 bytes give 3 rows and 20 bytes
                ' give 1.
                Return Math.Max(ByteCount \ 32, 1)
            End Get
        End Property

        Public ReadOnly Property CanShowHex As Boolean
            Get
                Return ByteCount <= 32
            End Get
        End Property

        Private _Name As String
        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Private _IsName As Boolean
        Public ReadOnly Property IsName As Boolean
            Get
                Return _IsName
            End Get
        End Property

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Unknown data"
            End Get
        End Property

        ''' <summary>
        ''' Nothing here is editable, so saving does nothing.
        ''' </summary>
        Protected Overrides Sub OnSave()

        End Sub

        ''' <summary>
        ''' Opens the detail dialog through the injected displayer, passing the property info, the
        ''' hex text and the byte count.
        ''' </summary>
        Private Async Function ShowDataCommandExecuteAsync() As Task
            Await _propertyDisplayer.ShowDialogAsync(New BinaryDataDetailViewModel(_propInfo, ValueHex, ByteCount))
        End Function
    End Class
End Namespace
