' Forwards a title, key and value names, and key/value error pairs unchanged to the base errors
' view model, adding no behavior of its own.
Imports System.Collections.Generic

Namespace Dialogs
Public Class ErrorReportViewModel
    Inherits UPK.Presentation.Dialogs.ErrorsViewModel

    Public Sub New(title As String, keyName As String, valueName As String, errors As IEnumerable(Of KeyValuePair(Of String, String)))
        MyBase.New(title, keyName, valueName, errors)
    End Sub

End Class

End Namespace
