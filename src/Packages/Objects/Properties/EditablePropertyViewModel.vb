Imports System.ComponentModel
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects.Properties
    ''' <summary>
    ''' Property row whose value is edited in an editor (Content). The editor's IsDirty and SizeDiff
    ''' are the row's; saving the row saves the editor, which writes to the adapter.
    ''' </summary>
    Public Class EditablePropertyViewModel
        Inherits PropertyViewModelBase

        ''' <summary>
        ''' The editor owns the edited value, and the row hands its save, row count and dispose on
        ''' to it.
        ''' </summary>
        Private ReadOnly _content As EditableObjectDataViewModelBase

        Public Sub New(value As FObjectPropertyAdapterBase, parent As IPropertyInfo, editor As EditableObjectDataViewModelBase)
            MyBase.New(value, parent)
            ' The handler added below is removed in OnDispose, which also disposes the editor, so
            ' the row owns the editor it is given.
            If editor Is Nothing Then Throw New ArgumentNullException(NameOf(editor))

            _content = editor
            AddHandler _content.PropertyChanged, AddressOf Content_PropertyChanged
        End Sub

        Public ReadOnly Property Content As EditableObjectDataViewModelBase
            Get
                Return _content
            End Get
        End Property

        ''' <summary>
        ''' The row reports the editor's row count, so an array editor counts every row of its
        ''' expanded items.
        ''' </summary>
        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return _content.RowCount
            End Get
        End Property

        Protected Overrides Sub OnSave()
            _content.Save()
        End Sub

        Protected Overrides Sub OnDispose()
            ' The handler goes first, so a change the editor raises while it is disposed is not
            ' passed on to the row.
            RemoveHandler _content.PropertyChanged, AddressOf Content_PropertyChanged
            _content.Dispose()
            MyBase.OnDispose()
        End Sub

        Private Sub Content_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' The editor raises the same property names as the row, so NameOf on the row's own
            ' members matches its events; any other property change is ignored.
            If e.PropertyName = NameOf(IsDirty) Then
                IsDirty = _content.IsDirty
            ElseIf e.PropertyName = NameOf(SizeDiff) Then
                SizeDiff = _content.SizeDiff
            End If
        End Sub

    End Class
End Namespace
