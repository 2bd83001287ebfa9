' Notification dialog model that shows a package file name and, on close, runs the caller's
' callback.
Imports System
Imports UPK.Presentation.Dialogs

Namespace Dialogs
Public Class SaveCopyNotificationViewModel
    Inherits DialogViewModelBase

    Private ReadOnly _closeAction As Action

    Private _FileName As String
    Public Sub New(packageName As String, closeAction As Action)
        MyBase.New(False)

        _FileName = packageName
        _closeAction = closeAction
    End Sub

    Public ReadOnly Property FileName As String
        Get
            Return _FileName
        End Get
    End Property

    Protected Overrides Sub Close()
        MyBase.Close()
        ' Runs after the base close logic has finished, so the callback observes the dialog
        ' already closed.
        Call _closeAction()
    End Sub

End Class

End Namespace
