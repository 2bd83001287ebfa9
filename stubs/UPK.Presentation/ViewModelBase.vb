' Stand-in for the maker's UPK.Presentation library: written from the calls in src (see README).
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' Base of every view model: property change notification and a Dispose that runs OnDispose once.
''' </summary>
Public MustInherit Class ViewModelBase
    Implements INotifyPropertyChanged, IDisposable

    Private _isDisposed As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Without a name, the calling member's name is raised.
    ''' </summary>
    Protected Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _isDisposed Then Return
        _isDisposed = True
        OnDispose()
    End Sub

    ''' <summary>
    ''' Releases what the view model holds; overrides call MyBase.OnDispose last.
    ''' </summary>
    Protected Overridable Sub OnDispose()
    End Sub

End Class
