' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Core
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    ''' <summary>
    ''' A list of properties ended by None: an object's properties, or the value of a struct or of
    ''' an array item that holds properties.
    ''' </summary>
    Public NotInheritable Class ObjectPropertyCollection

        Private ReadOnly _none As UNameIndex

        Friend Sub New(values As IReadOnlyList(Of FObjectPropertyAdapterBase), none As UNameIndex)
            If values Is Nothing Then Throw New ArgumentNullException(NameOf(values))
            If none Is Nothing Then Throw New ArgumentNullException(NameOf(none))
            Me.Values = values
            _none = none
        End Sub

        Public ReadOnly Property Values As IReadOnlyList(Of FObjectPropertyAdapterBase)

        ''' <summary>Leaves out the properties of those names.</summary>
        Friend Sub Remove(names As IEnumerable(Of String))
            _Values = Values.Where(Function(x) Not names.Contains(x.Name)).ToList()
        End Sub

        Friend Sub Add(values As IEnumerable(Of FObjectPropertyAdapterBase))
            _Values = Me.Values.Concat(values).ToList()
        End Sub

        Friend Sub Write(writer As BinaryWriter)
            For Each value In Values
                value.Write(writer)
            Next
            FObjectPropertyAdapterBase.WriteName(writer, _none)
        End Sub

    End Class

    ''' <summary>A StructProperty of a struct the stand-in does not read, kept as its bytes.</summary>
    Public Class FObjectStructPropertyAdapter
        Inherits FObjectPropertyAdapter

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, bytes As Byte())
            MyBase.New(tag, package, bytes)
        End Sub
    End Class

    ''' <summary>
    ''' A StructProperty whose value is a list of properties. It writes the value it was read with
    ''' until UpdateSize writes its properties again.
    ''' </summary>
    Public Class FObjectObjectPropertyAdapter
        Inherits FObjectPropertyAdapter

        Private _bytes As Byte()

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, value As ObjectPropertyCollection, bytes As Byte())
            MyBase.New(tag, package)
            Me.Value = value
            _bytes = bytes
        End Sub

        Public ReadOnly Property Value As ObjectPropertyCollection

        Public Overrides ReadOnly Property ValueString As String
            Get
                Return $"{Value.Values.Count} properties"
            End Get
        End Property

        ''' <summary>Writes the properties again, after they were edited, so the size follows them.</summary>
        Public Sub UpdateSize(profile As IPackageProfile)
            If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))
            _bytes = ToBytes(AddressOf Value.Write)
        End Sub

        Friend Overrides Sub WriteValue(writer As BinaryWriter)
            writer.Write(_bytes)
        End Sub
    End Class

    ''' <summary>
    ''' An ArrayProperty: Int32 count, then the items. It writes the value it was read with until
    ''' UpdateSize writes its items again.
    ''' </summary>
    Public Class FObjectArrayPropertyAdapterBase(Of T As FileDataBase)
        Inherits FObjectPropertyAdapter

        Private _bytes As Byte()

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, items As IReadOnlyList(Of T), bytes As Byte())
            MyBase.New(tag, package)
            If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))
            Me.Items = items
            _bytes = bytes
        End Sub

        Public ReadOnly Property Items As IReadOnlyList(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property ValueString As String
            Get
                Return $"{Count} items"
            End Get
        End Property

        ''' <summary>Writes the items again, after they were edited, so the size follows them.</summary>
        Public Sub UpdateSize(profile As IPackageProfile)
            If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))
            _bytes = ToBytes(Sub(writer)
                                                              writer.Write(Count)
                                                              For Each item In Items
                                                                  item.Write(writer)
                                                              Next
                                                          End Sub)
        End Sub

        Friend Overrides Sub WriteValue(writer As BinaryWriter)
            writer.Write(_bytes)
        End Sub
    End Class

    ''' <summary>An ArrayProperty whose items all have the same size and are read as bytes.</summary>
    Public Class FObjectFixedSizeArrayPropertyAdapter(Of T As FileDataBase)
        Inherits FObjectArrayPropertyAdapterBase(Of T)

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, items As IReadOnlyList(Of T), bytes As Byte())
            MyBase.New(tag, package, items, bytes)
        End Sub

        Public Overrides ReadOnly Property IsSupported As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An ArrayProperty whose items the stand-in does not tell apart (one-byte items, or sizes that
    ''' do not divide), kept as its bytes: the count, then the items.
    ''' </summary>
    Public Class FObjectArrayPropertyAdapter
        Inherits FObjectPropertyAdapter

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, bytes As Byte())
            MyBase.New(tag, package, bytes)
            Count = If(bytes.Length >= 4, BitConverter.ToInt32(bytes, 0), 0)
        End Sub

        Public ReadOnly Property Count As Integer
    End Class

    ''' <summary>An item of an array property; Write writes it as the array holds it.</summary>
    Public MustInherit Class FileDataBase
        Friend MustOverride Sub Write(writer As BinaryWriter)
    End Class
End Namespace

Namespace Adapters.Objects.Properties.Arrays
    ''' <summary>An array item that is a list of properties.</summary>
    Public Class ObjectItem
        Inherits FileDataBase

        Friend Sub New(properties As ObjectPropertyCollection)
            Me.Properties = properties
        End Sub

        Public ReadOnly Property Properties As ObjectPropertyCollection

        Friend Overrides Sub Write(writer As BinaryWriter)
            Properties.Write(writer)
        End Sub
    End Class

    ''' <summary>An array item that is an object index.</summary>
    Public Class ObjectReference
        Inherits FileDataBase

        Friend Sub New(adapter As IObjectReferenceAdapter)
            Me.Adapter = adapter
        End Sub

        Public ReadOnly Property Adapter As IObjectReferenceAdapter

        Friend Overrides Sub Write(writer As BinaryWriter)
            writer.Write(Adapter.Value.Index)
        End Sub
    End Class

    ''' <summary>An array item that is a name.</summary>
    Public Class NameReference
        Inherits FileDataBase

        Friend Sub New(adapter As INameAdapter)
            Me.Adapter = adapter
        End Sub

        Public ReadOnly Property Adapter As INameAdapter

        Public ReadOnly Property ValueString As String
            Get
                Return Adapter.ToString()
            End Get
        End Property

        Friend Overrides Sub Write(writer As BinaryWriter)
            FObjectPropertyAdapterBase.WriteName(writer, Adapter.NameIndex)
        End Sub
    End Class

    ''' <summary>An array item of a fixed-size array, kept as its bytes.</summary>
    Public Class ByteArray
        Inherits FileDataBase

        Friend Sub New(bytes As Byte())
            ValueAsBytes = bytes
        End Sub

        Public ReadOnly Property ValueAsBytes As Byte()

        Friend Overrides Sub Write(writer As BinaryWriter)
            writer.Write(ValueAsBytes)
        End Sub
    End Class
End Namespace
