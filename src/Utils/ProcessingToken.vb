Namespace Utils
''' <summary>
''' Token for process operations like PDF exporting.
''' </summary>
Public Class ProcessingToken
    Private _imageCount As Integer = 0

    Public Event CountUpdated As EventHandler
    Public Event PdfExportStarted As EventHandler

    ''' <summary>
    ''' This property is managed by the process itself.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return _imageCount
        End Get
    End Property

    ''' <summary>
    ''' User action to stop the process.
    ''' </summary>
    Public Property IsCancelling As Boolean
    ''' <summary>
    ''' Handlers run synchronously on the thread that calls this.
    ''' </summary>
    Public Sub IncrementImageCount()
        _imageCount += 1
        RaiseEvent CountUpdated(Me, EventArgs.Empty)
    End Sub
    Public Sub NotifyStartPdfExport()
        RaiseEvent PdfExportStarted(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Raises no CountUpdated, so listeners keep the old count until the next increment.
    ''' </summary>
    Public Sub ResetImageCount()
        _imageCount = 0
    End Sub

End Class
End Namespace
