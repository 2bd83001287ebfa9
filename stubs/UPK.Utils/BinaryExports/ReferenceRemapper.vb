' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers

Namespace BinaryExports
    ''' <summary>
    ''' Maps the name and object indexes of object data read from one package to those of the
    ''' package that reads it.
    ''' </summary>
    Public Interface IReferenceRemapper
        Function RemapName(index As Integer) As Integer
        Function RemapObject(index As Integer) As Integer
    End Interface

    ''' <summary>Keeps every index: the data comes from the package that reads it.</summary>
    Public Class NullReferenceRemapper
        Implements IReferenceRemapper

        Public Function RemapName(index As Integer) As Integer Implements IReferenceRemapper.RemapName
            Return index
        End Function

        Public Function RemapObject(index As Integer) As Integer Implements IReferenceRemapper.RemapObject
            Return index
        End Function
    End Class

    ''' <summary>
    ''' Maps the indexes that have a remapping; any other index is kept (object index 0, none,
    ''' among them).
    ''' </summary>
    Public Class ReferenceRemapper
        Implements IReferenceRemapper

        Private ReadOnly _names As Dictionary(Of Integer, Integer)
        Private ReadOnly _objects As Dictionary(Of Integer, Integer)

        Public Sub New(names As IEnumerable(Of NameEntryRemapping), objects As IEnumerable(Of ObjectReferenceEntryRemapping))
            If names Is Nothing Then Throw New ArgumentNullException(NameOf(names))
            If objects Is Nothing Then Throw New ArgumentNullException(NameOf(objects))
            _names = names.ToDictionary(Function(x) x.SourceIndex, Function(x) x.TargetIndex)
            _objects = objects.ToDictionary(Function(x) x.SourceIndex, Function(x) x.TargetIndex)
        End Sub

        Public Function RemapName(index As Integer) As Integer Implements IReferenceRemapper.RemapName
            Dim result As Integer
            Return If(_names.TryGetValue(index, result), result, index)
        End Function

        Public Function RemapObject(index As Integer) As Integer Implements IReferenceRemapper.RemapObject
            Dim result As Integer
            Return If(_objects.TryGetValue(index, result), result, index)
        End Function
    End Class

    ''' <summary>
    ''' Reads object data with its name and object indexes remapped, the values of its properties
    ''' too; it keeps the indexes it read before remapping.
    ''' </summary>
    Friend Class RemappingReader
        Inherits PackageReader

        Private ReadOnly _remapper As IReferenceRemapper
        Private ReadOnly _names As IReadOnlyList(Of String)

        Public Sub New(stream As Stream, names As IReadOnlyList(Of String), remapper As IReferenceRemapper, Optional parent As RemappingReader = Nothing)
            MyBase.New(stream, names)
            If remapper Is Nothing Then Throw New ArgumentNullException(NameOf(remapper))
            _remapper = remapper
            _names = names
            NameIndexes = If(parent?.NameIndexes, New HashSet(Of Integer))
            ObjectIndexes = If(parent?.ObjectIndexes, New HashSet(Of Integer))
        End Sub

        Public ReadOnly Property NameIndexes As HashSet(Of Integer)
        Public ReadOnly Property ObjectIndexes As HashSet(Of Integer)

        Public Overrides Function ReadNameIndex() As UNameIndex
            Dim value = MyBase.ReadNameIndex()
            NameIndexes.Add(value.NameIndex)
            value.NameIndex = _remapper.RemapName(value.NameIndex)
            Return value
        End Function

        Public Overrides Function ReadObjectIndex() As Integer
            Dim value = MyBase.ReadObjectIndex()
            If value <> 0 Then ObjectIndexes.Add(value)
            Return _remapper.RemapObject(value)
        End Function

        Friend Overrides Function CreateReader(bytes As Byte()) As PackageReader
            Return New RemappingReader(New MemoryStream(bytes), _names, _remapper, Me)
        End Function
    End Class
End Namespace
