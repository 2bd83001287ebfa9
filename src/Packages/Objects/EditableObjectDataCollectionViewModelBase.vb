' Groups child editable-data view models: it sums their row counts, mirrors their dirty flags and
' size differences, saves them together and disposes them. Subclasses fill _properties and then
' must call InitProperties, or child changes are never reflected here.
Imports System.ComponentModel

Namespace Packages.Objects

Public MustInherit Class EditableObjectDataCollectionViewModelBase
    Inherits EditableObjectDataViewModelBase

    Protected ReadOnly _properties As List(Of EditableObjectDataViewModelBase)

    Protected Sub New()
        _properties = New List(Of EditableObjectDataViewModelBase)
    End Sub

    Public ReadOnly Property Properties As IEnumerable(Of EditableObjectDataViewModelBase)
        Get
            Return _properties
        End Get
    End Property

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            ' For example, children with 1, 3 and 2 rows give 6.
            Return _properties.Sum(Function(x) x.RowCount)
        End Get
    End Property

    Public Sub InitProperties()
        _properties.ForEach(Sub(x)
                                AddHandler x.PropertyChanged, AddressOf OnItemPropertyChanged
                            End Sub)
    End Sub

    Protected Overrides Sub OnSave()
        _properties.ForEach(Sub(x)
                                x.Save()
                            End Sub)
    End Sub

    ''' <summary>
    ''' Handlers are detached before each child is disposed, so a disposed child no longer drives
    ''' this aggregate.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        _properties.ForEach(Sub(x)
                                RemoveHandler x.PropertyChanged, AddressOf OnItemPropertyChanged
                                x.Dispose()
                            End Sub)

        MyBase.OnDispose()
    End Sub

    Private Sub OnItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = NameOf(IsDirty) Then
            ' Both aggregates are recomputed from all children rather than the sender, so IsDirty
            ' turns false once the last dirty child is saved.
            IsDirty = _properties.Any(Function(x) x.IsDirty)
        ElseIf e.PropertyName = NameOf(SizeDiff) Then
            SizeDiff = _properties.Sum(Function(x) x.SizeDiff)
        End If
    End Sub

End Class

End Namespace
