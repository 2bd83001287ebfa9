' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic

Namespace GamePatches
    ''' <summary>
    ''' The changes of a package table in a game patch: how many entries the table had, then the
    ''' entries that are new or changed.
    ''' </summary>
    Public Class TableUpdate(Of T)

        Public Sub New(removedEntryCount As Integer, entries As TableEntryUpdate(Of T)())
            If entries Is Nothing Then Throw New ArgumentNullException(NameOf(entries))
            Me.RemovedEntryCount = removedEntryCount
            Me.Entries = entries
        End Sub

        Public ReadOnly Property RemovedEntryCount As Integer
        Public ReadOnly Property Entries As IEnumerable(Of TableEntryUpdate(Of T))
    End Class

    ''' <summary>One entry of a table update: its index in the table, its value, whether it is new.</summary>
    Public Class TableEntryUpdate(Of T)

        Public Sub New(index As Integer, value As T, isNew As Boolean)
            Me.Index = index
            Me.Value = value
            Me.IsNew = isNew
        End Sub

        Public ReadOnly Property Index As Integer
        Public ReadOnly Property Value As T
        Public ReadOnly Property IsNew As Boolean
    End Class
End Namespace
