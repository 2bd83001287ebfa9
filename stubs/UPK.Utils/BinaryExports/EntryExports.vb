' Stands in for the maker's UPK.Utils library.
Namespace BinaryExports
    ''' <summary>A name of the package an object's data was exported from: its index there and its text.</summary>
    Public NotInheritable Class NameEntryExport

        Public Sub New(index As Integer, value As String)
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            Me.Index = index
            Me.Value = value
        End Sub

        Public ReadOnly Property Index As Integer
        Public ReadOnly Property Value As String
    End Class

    ''' <summary>
    ''' An object of the package an object's data was exported from: its object index there, its
    ''' path name and class name.
    ''' </summary>
    Public NotInheritable Class ObjectReferenceEntryExport

        Public Sub New(index As Integer, name As String, className As String)
            If name Is Nothing Then Throw New ArgumentNullException(NameOf(name))
            Me.Index = index
            Me.Name = name
            Me.ClassName = className
        End Sub

        Public ReadOnly Property Index As Integer
        Public ReadOnly Property Name As String
        Public ReadOnly Property ClassName As String
    End Class

    ''' <summary>Where an index of the exported data goes in the package it is imported into.</summary>
    Public MustInherit Class EntryRemapping

        Protected Sub New(sourceIndex As Integer, targetIndex As Integer)
            Me.SourceIndex = sourceIndex
            Me.TargetIndex = targetIndex
        End Sub

        Public ReadOnly Property SourceIndex As Integer
        Public ReadOnly Property TargetIndex As Integer
    End Class

    ''' <summary>Where a name index of the exported data goes.</summary>
    Public NotInheritable Class NameEntryRemapping
        Inherits EntryRemapping

        Public Sub New(sourceIndex As Integer, targetIndex As Integer)
            MyBase.New(sourceIndex, targetIndex)
        End Sub
    End Class

    ''' <summary>Where an object index of the exported data goes.</summary>
    Public NotInheritable Class ObjectReferenceEntryRemapping
        Inherits EntryRemapping

        Public Sub New(sourceIndex As Integer, targetIndex As Integer)
            MyBase.New(sourceIndex, targetIndex)
        End Sub
    End Class
End Namespace
