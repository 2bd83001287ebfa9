' Wraps another editable view model under a display name and passes row count, data type and
' saving through to it. It mirrors the inner model's IsDirty and SizeDiff onto itself and disposes
' the inner model along with itself.
Imports System.ComponentModel

Namespace Packages.Objects
Public Class NamedEditableValueViewModel
  Inherits EditableObjectDataViewModelBase

  Private ReadOnly _content As EditableObjectDataViewModelBase
  Private _Name As String
  Private _ShowName As Boolean

  ''' <summary>
  ''' Content must not be null, because attaching the handler dereferences it.
  ''' </summary>
  Sub New(name As String, content As EditableObjectDataViewModelBase, Optional showName As Boolean = True)
    _content = content
    _Name = name
    _ShowName = showName
    AddHandler _content.PropertyChanged, AddressOf OnContentPropertyChanged
  End Sub

  Public ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property

  Public ReadOnly Property ShowName As Boolean
    Get
      Return _ShowName
    End Get
  End Property

  Public ReadOnly Property Content As EditableObjectDataViewModelBase
    Get
      Return _content
    End Get
  End Property

  Public Overrides ReadOnly Property RowCount As Integer
    Get
      Return _content.RowCount
    End Get
  End Property

  Public Overrides ReadOnly Property DataType As String
    Get
      Return Content.DataType
    End Get
  End Property

  Protected Overrides Sub OnSave()
    _content.Save()
  End Sub

  ''' <summary>
  ''' The handler is detached before the content is disposed, so the disposed inner model no longer
  ''' updates this wrapper; base disposal runs last.
  ''' </summary>
  Protected Overrides Sub OnDispose()
    If _content IsNot Nothing Then
      RemoveHandler _content.PropertyChanged, AddressOf OnContentPropertyChanged
      _content.Dispose()
    End If
    MyBase.OnDispose()
  End Sub

  ''' <summary>
  ''' Each change copies the inner value instead of toggling it. For example, inner IsDirty going
  ''' True then False leaves the wrapper False. Other property names are ignored.
  ''' </summary>
  Private Sub OnContentPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    If e.PropertyName = NameOf(IsDirty) Then
      IsDirty = _content.IsDirty
    ElseIf e.PropertyName = NameOf(SizeDiff) Then
      SizeDiff = _content.SizeDiff
    End If
  End Sub
End Class
End Namespace
