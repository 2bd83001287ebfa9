Imports UPK.Presentation

''' <summary>
''' A tab whose content is made by its factory the first time it is shown, and disposed with the
''' tab.
''' </summary>
Public Class LazyTabItemViewModel
    Inherits ViewModelBase

    Private ReadOnly _contentFactory As Func(Of ViewModelBase)
    Private _content As ViewModelBase

    Public Sub New(header As String, contentFactory As Func(Of ViewModelBase))
        If contentFactory Is Nothing Then Throw New ArgumentNullException(NameOf(contentFactory))
        Me.Header = header
        _contentFactory = contentFactory
    End Sub

    Public ReadOnly Property Header As String

    Public ReadOnly Property Content As ViewModelBase
        Get
            If _content Is Nothing Then _content = _contentFactory.Invoke()
            Return _content
        End Get
    End Property

    Protected Overrides Sub OnDispose()
        _content?.Dispose()
        _content = Nothing
        MyBase.OnDispose()
    End Sub
End Class
