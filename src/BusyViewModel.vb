Imports UPK.Presentation

''' <summary>
''' One busy state of ProgressViewModel: its message and, when the number of steps is known, the
''' progress through them.
''' </summary>
Public Class BusyViewModel
    Inherits ViewModelBase

    Private _progress As Integer
    Private _count As Integer

    Public Sub New(message As String)
        Me.New(message, 0)
    End Sub

    Public Sub New(message As String, count As Integer)
        Me.Message = message
        _count = count
    End Sub

    Public ReadOnly Property Message As String

    Public ReadOnly Property Progress As Integer
        Get
            Return _progress
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return _count
        End Get
    End Property

    ''' <summary>
    ''' Without a count, the progress bar only shows that work goes on.
    ''' </summary>
    Public ReadOnly Property IsIndeterminate As Boolean
        Get
            Return _count <= 0
        End Get
    End Property

    Public Sub SetProgress(value As Integer)
        _progress = value
        OnPropertyChanged(NameOf(Progress))
    End Sub

    ''' <summary>
    ''' A count of 0 keeps the current count.
    ''' </summary>
    Public Sub SetProgress(value As Integer, count As Integer)
        If count > 0 Then
            _count = count
            OnPropertyChanged(NameOf(Count))
            OnPropertyChanged(NameOf(IsIndeterminate))
        End If
        SetProgress(value)
    End Sub

End Class
