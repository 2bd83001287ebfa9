' Stands in for the maker's UPK.Utils library.
Namespace Core
    ''' <summary>
    ''' A name as a package stores it: an index in the name table and a number; a number above 0
    ''' shows as the suffix _(number - 1).
    ''' </summary>
    Public Class UNameIndex
        Public Property NameIndex As Integer
        Public Property Suffix As Integer
    End Class

    ''' <summary>
    ''' An object index: above 0 export index - 1, below 0 import index -index - 1, 0 none.
    ''' </summary>
    Public NotInheritable Class UObjectReference

        Public Sub New(index As Integer)
            Me.Index = index
        End Sub

        Public ReadOnly Property Index As Integer

        Public Shared Function Create(index As Integer) As UObjectReference
            Return New UObjectReference(index)
        End Function
    End Class

    ''' <summary>
    ''' How a string property is stored: one byte per character, or UTF-16.
    ''' </summary>
    Public Enum FStringFormat
        Ansi
        UniCode
    End Enum
End Namespace
