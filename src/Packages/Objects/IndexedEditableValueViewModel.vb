' Adds position flags to a named editable value so that the first and last items of an indexed
' sequence can be told apart.
Namespace Packages.Objects

Public Class IndexedEditableValueViewModel
    Inherits NamedEditableValueViewModel

    Private _IsFirst As Boolean
    Private _IsLast As Boolean

    Public Sub New(name As String, index As Integer, count As Integer, content As EditableObjectDataViewModelBase, Optional showName As Boolean = True)
        MyBase.New(name, content, showName)

        ' For example, with count 3, index 0 is first and index 2 is last. With count 1, index 0
        ' is both.
        _IsFirst = index = 0
        _IsLast = index = count - 1
    End Sub

    Public ReadOnly Property IsFirst As Boolean
        Get
            Return _IsFirst
        End Get
    End Property

    Public ReadOnly Property IsLast As Boolean
        Get
            Return _IsLast
        End Get
    End Property

End Class

End Namespace
