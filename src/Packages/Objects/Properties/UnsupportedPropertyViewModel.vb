' Shows a property's raw value bytes as space-separated hex and can open a dialog with the full
' data. The hex text and byte count are computed once in the constructor from the adapter's
' ValueAsBytes. ShowDataCommand passes those same values, with PropInfo, to a
' BinaryDataDetailViewModel shown through the injected dialog displayer. Saving does nothing.
Imports System.Windows.Input
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Explorer.Packages.Objects.ValueEditors

Namespace Packages.Objects.Properties
''' <summary>
''' Is used if the dataContext does not get a registered datatemplate
''' Let's us use one view for all unimplemented UProperties.
''' 
''' Will display their nameindex/index and the filedata in hex
''' </summary>
Public Class UnsupportedPropertyViewModel
    Inherits PropertyViewModelBase

    Private ReadOnly _propertyDisplayer As IDialogDisplayer

    Sub New(ByVal value As FObjectPropertyAdapter,
            ByVal parent As IPropertyInfo,
            ByVal propertyDisplayer As IDialogDisplayer)
        MyBase.New(value, parent)
        ' BitConverter gives "0A-FF-10", and replacing the dashes gives "0A FF 10".
        ValueHex = BitConverter.ToString(value.ValueAsBytes).Replace("-", " ")
        ByteCount = value.ValueAsBytes.Count
        _propertyDisplayer = propertyDisplayer
        _ShowDataCommand = New AsyncRelayCommand(AddressOf ShowDataCommandExecuteAsync)
    End Sub

    Public ReadOnly Property ValueHex As String
    Public ReadOnly Property ByteCount As Integer

    Public ReadOnly Property ShowDataCommand As ICommand

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            ' Integer division gives one row per full 32 bytes, with a minimum of one: 10 bytes
            ' gives 1 row and 100 bytes gives 3.
            Return Math.Max(ByteCount \ 32, 1)
        End Get
    End Property

    Public ReadOnly Property CanShowHex As Boolean
        Get
            ' Values of up to 32 bytes qualify for inline hex, and an empty value (0 bytes) also
            ' qualifies.
            Return ByteCount <= 32
        End Get
    End Property

    Protected Overrides Sub OnSave()
        Return
    End Sub

    Private Async Function ShowDataCommandExecuteAsync() As Task
        Await _propertyDisplayer.ShowDialogAsync(New BinaryDataDetailViewModel(PropInfo, ValueHex, ByteCount))
    End Function

End Class
End Namespace
