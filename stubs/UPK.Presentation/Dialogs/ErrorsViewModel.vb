' Stand-in for the maker's UPK.Presentation library: written from the calls in src (see README).

Namespace Dialogs
''' <summary>
''' Dialog listing errors as key/value rows under two column names.
''' </summary>
Public Class ErrorsViewModel
    Inherits DialogViewModelBase

    Public Sub New(title As String, keyName As String, valueName As String, errors As IEnumerable(Of KeyValuePair(Of String, String)))
        If errors Is Nothing Then Throw New ArgumentNullException(NameOf(errors))
        Me.Title = title
        Me.KeyName = keyName
        Me.ValueName = valueName
        Me.Errors = errors.ToArray()
    End Sub

    Public ReadOnly Property Title As String
    Public ReadOnly Property KeyName As String
    Public ReadOnly Property ValueName As String
    Public ReadOnly Property Errors As IReadOnlyList(Of KeyValuePair(Of String, String))

End Class
End Namespace
