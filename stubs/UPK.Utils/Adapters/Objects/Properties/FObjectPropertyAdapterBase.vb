' Stands in for the maker's UPK.Utils library.
Imports System.IO
Imports UPK.Utils.Core

Namespace Adapters.Objects.Properties
    ''' <summary>
    ''' The tag of a property as read: name, type, array index and, for StructProperty and
    ''' ByteProperty, the struct or enum name.
    ''' </summary>
    Friend NotInheritable Class PropertyTag
        Public Property Name As UNameIndex
        Public Property NameText As String
        Public Property IsUnknownName As Boolean
        Public Property Type As INameAdapter
        Public Property ArrayIndex As Integer
        ''' <summary>The struct name (StructProperty) or the enum name (ByteProperty); else Nothing.</summary>
        Public Property Extra As INameAdapter
    End Class

    ''' <summary>
    ''' One property of an object. Write writes its tag with the size of its value as it is now.
    ''' </summary>
    Public MustInherit Class FObjectPropertyAdapterBase

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter)
            If tag Is Nothing Then Throw New ArgumentNullException(NameOf(tag))
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
            Me.Tag = tag
            Me.Package = package
        End Sub

        Friend ReadOnly Property Tag As PropertyTag
        Public ReadOnly Property Package As IPackageAdapter

        Public ReadOnly Property Name As String
            Get
                Return Tag.NameText
            End Get
        End Property

        ''' <summary>True when the property's name index is outside the name table.</summary>
        Public ReadOnly Property IsUnknownName As Boolean
            Get
                Return Tag.IsUnknownName
            End Get
        End Property

        ''' <summary>The struct or enum name when the tag has one (other than None), else the type name.</summary>
        Public ReadOnly Property TagType As String
            Get
                Dim extra = Tag.Extra?.ToString()
                Return If(extra Is Nothing OrElse String.Equals(extra, "None", StringComparison.OrdinalIgnoreCase), Tag.Type.ToString(), extra)
            End Get
        End Property

        ''' <summary>False when the stand-in keeps the value only as bytes.</summary>
        Public Overridable ReadOnly Property IsSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Public MustOverride ReadOnly Property ValueString As String

        Friend MustOverride Sub WriteValue(writer As BinaryWriter)

        ''' <summary>What the tag holds after the array index: the struct or enum name.</summary>
        Friend Overridable Sub WriteTagExtra(writer As BinaryWriter)
            If Tag.Extra IsNot Nothing Then WriteName(writer, Tag.Extra.NameIndex)
        End Sub

        Friend Function GetValueBytes() As Byte()
            Return ToBytes(AddressOf WriteValue)
        End Function

        Friend Shared Function ToBytes(write As Action(Of BinaryWriter)) As Byte()
            Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
                write(writer)
                writer.Flush()
                Return stream.ToArray()
            End Using
        End Function

        Friend Sub Write(writer As BinaryWriter)
            Dim value = GetValueBytes()
            WriteName(writer, Tag.Name)
            WriteName(writer, Tag.Type.NameIndex)
            writer.Write(value.Length)
            writer.Write(Tag.ArrayIndex)
            WriteTagExtra(writer)
            writer.Write(value)
        End Sub

        Friend Shared Sub WriteName(writer As BinaryWriter, name As UNameIndex)
            writer.Write(name.NameIndex)
            writer.Write(name.Suffix)
        End Sub

    End Class

    ''' <summary>
    ''' A property with a value. Made with bytes, it is a property of a type the stand-in does not
    ''' read, kept as those bytes.
    ''' </summary>
    Public Class FObjectPropertyAdapter
        Inherits FObjectPropertyAdapterBase

        Private ReadOnly _bytes As Byte()

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, Optional bytes As Byte() = Nothing)
            MyBase.New(tag, package)
            _bytes = bytes
        End Sub

        ''' <summary>The value as it is written.</summary>
        Public ReadOnly Property ValueAsBytes As Byte()
            Get
                Return GetValueBytes()
            End Get
        End Property

        Public Overrides ReadOnly Property IsSupported As Boolean
            Get
                Return _bytes Is Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property ValueString As String
            Get
                Return BitConverter.ToString(ValueAsBytes).Replace("-", " ")
            End Get
        End Property

        Friend Overrides Sub WriteValue(writer As BinaryWriter)
            writer.Write(_bytes)
        End Sub

    End Class

    ''' <summary>
    ''' A property whose value the stand-in reads as a T; write gives the value's bytes.
    ''' </summary>
    Public Class FObjectPropertyAdapter(Of T)
        Inherits FObjectPropertyAdapter

        Private ReadOnly _write As Action(Of BinaryWriter, T)
        Private _value As T

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, value As T, write As Action(Of BinaryWriter, T))
            MyBase.New(tag, package)
            If write Is Nothing Then Throw New ArgumentNullException(NameOf(write))
            _value = value
            _write = write
        End Sub

        Public Property Value As T
            Get
                Return _value
            End Get
            Protected Set(value As T)
                _value = value
            End Set
        End Property

        Public Overrides ReadOnly Property ValueString As String
            Get
                Return Value?.ToString()
            End Get
        End Property

        Friend Overrides Sub WriteValue(writer As BinaryWriter)
            _write(writer, Value)
        End Sub

    End Class
End Namespace
