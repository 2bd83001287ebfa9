' Stands in for the maker's UPK.Utils library.
Imports System.IO
Imports System.Text
Imports UPK.Utils.Core

Namespace Adapters.Objects.Properties
    ''' <summary>An IntProperty.</summary>
    Public Class FObjectIntPropertyAdapter
        Inherits FObjectPropertyAdapter(Of Integer)

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, value As Integer)
            MyBase.New(tag, package, value, Sub(w, x) w.Write(x))
        End Sub

        Public Sub UpdateIntValue(value As Integer)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>A FloatProperty.</summary>
    Public Class FObjectFloatPropertyAdapter
        Inherits FObjectPropertyAdapter(Of Single)

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, value As Single)
            MyBase.New(tag, package, value, Sub(w, x) w.Write(x))
        End Sub

        Public Sub UpdateFloatValue(value As Single)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>A BoolProperty whose value is one byte in the tag (file version 673 and later); its size is 0.</summary>
    Public Class FObjectBoolAsBytePropertyAdapter
        Inherits FObjectPropertyAdapter(Of Byte)

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, value As Byte)
            MyBase.New(tag, package, value, Sub(w, x)
                                            End Sub)
        End Sub

        Public Sub UpdateValue(value As Byte)
            Me.Value = value
        End Sub

        Friend Overrides Sub WriteTagExtra(writer As BinaryWriter)
            writer.Write(Value)
        End Sub
    End Class

    ''' <summary>A BoolProperty whose value is an Int32 in the tag (file versions before 673); its size is 0.</summary>
    Public Class FObjectBoolAsInt32PropertyAdapter
        Inherits FObjectPropertyAdapter(Of Integer)

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, value As Integer)
            MyBase.New(tag, package, value, Sub(w, x)
                                            End Sub)
        End Sub

        Public Sub UpdateValue(value As Integer)
            Me.Value = value
        End Sub

        Friend Overrides Sub WriteTagExtra(writer As BinaryWriter)
            writer.Write(Value)
        End Sub
    End Class

    ''' <summary>A ByteProperty of no enum (enum name None) holding one byte.</summary>
    Public Class FObjectBytePropertyAdapter
        Inherits FObjectPropertyAdapter(Of Byte)

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, value As Byte)
            MyBase.New(tag, package, value, Sub(w, x) w.Write(x))
        End Sub

        Public Sub UpdateByteValue(value As Byte)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>A ByteProperty of an enum holding the value as one byte; EnumType is the tag's enum name.</summary>
    Public Class FObjectByteAsEnumPropertyAdapter1
        Inherits FObjectPropertyAdapter(Of Byte)

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, value As Byte)
            MyBase.New(tag, package, value, Sub(w, x) w.Write(x))
        End Sub

        Public ReadOnly Property EnumType As INameAdapter
            Get
                Return Tag.Extra
            End Get
        End Property

        Public Sub UpdateByteValue(value As Byte)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' A NameProperty; also the base of the ByteProperty forms that hold their value as a name.
    ''' </summary>
    Public Class FObjectNamePropertyAdapter
        Inherits FObjectPropertyAdapter(Of INameAdapter)

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, value As INameAdapter)
            MyBase.New(tag, package, value, Sub(w, x) WriteName(w, x.NameIndex))
        End Sub
    End Class

    ''' <summary>A ByteProperty of no enum (enum name None) holding a name (size 8).</summary>
    Public Class FObjectByteAsNamePropertyAdapter
        Inherits FObjectNamePropertyAdapter

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, value As INameAdapter)
            MyBase.New(tag, package, value)
        End Sub
    End Class

    ''' <summary>A ByteProperty of an enum holding the value as a name (size 8); EnumType is the tag's enum name.</summary>
    Public Class FObjectByteAsEnumPropertyAdapter8
        Inherits FObjectNamePropertyAdapter

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, value As INameAdapter)
            MyBase.New(tag, package, value)
        End Sub

        Public ReadOnly Property EnumType As INameAdapter
            Get
                Return Tag.Extra
            End Get
        End Property
    End Class

    ''' <summary>An ObjectProperty (also ClassProperty, ComponentProperty): an object index.</summary>
    Public Class FObjectReferencePropertyAdapter
        Inherits FObjectPropertyAdapter(Of IObjectReferenceAdapter)

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, value As IObjectReferenceAdapter)
            MyBase.New(tag, package, value, Sub(w, x) w.Write(x.Value.Index))
        End Sub
    End Class

    ''' <summary>
    ''' A StrProperty: an FString, one byte per character (Ansi) or UTF-16 (UniCode, negative length).
    ''' </summary>
    Public Class FObjectStrPropertyAdapter
        Inherits FObjectPropertyAdapter(Of String)

        Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

        Friend Sub New(tag As PropertyTag, package As IPackageAdapter, value As String, format As FStringFormat)
            MyBase.New(tag, package, value, Sub(w, x) WriteFString(w, x, format))
            Me.Format = format
        End Sub

        Public ReadOnly Property Format As FStringFormat

        ''' <summary>The text keeps the property's format; an empty text is stored with length 0.</summary>
        Public Sub UpdateStringValue(value As String)
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            Me.Value = value
        End Sub

        Private Shared Sub WriteFString(writer As BinaryWriter, value As String, format As FStringFormat)
            If value.Length = 0 Then
                writer.Write(0)
            ElseIf format = FStringFormat.UniCode Then
                writer.Write(-(value.Length + 1))
                writer.Write(Encoding.Unicode.GetBytes(value & ChrW(0)))
            Else
                writer.Write(value.Length + 1)
                writer.Write(Latin1.GetBytes(value & ChrW(0)))
            End If
        End Sub
    End Class
End Namespace
