' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects
    ''' <summary>
    ''' Reads an object's net index and property tags; a class with its own data reads the rest in
    ''' ReadClassData. Of the property values it keeps the names (NameProperty and ByteProperty
    ''' holding an enum value).
    ''' </summary>
    Friend Class ObjectAdapter
        Implements IObjectAdapter

        Private ReadOnly _nameValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(exportObject As IObjectExportAdapter)
            If exportObject Is Nothing Then Throw New ArgumentNullException(NameOf(exportObject))
            Me.ExportObject = exportObject
        End Sub

        Public ReadOnly Property ExportObject As IObjectExportAdapter Implements IObjectAdapter.ExportObject
        Public ReadOnly Property ExtraDataSize As Long Implements IObjectAdapter.ExtraDataSize
        Protected ReadOnly Property IsRead As Boolean

        Public ReadOnly Property ObjectId As ObjectId Implements IObjectAdapter.ObjectId
            Get
                Return ExportObject.ObjectId
            End Get
        End Property

        Public ReadOnly Property Id As String Implements IObjectAdapter.Id
            Get
                Return ExportObject.ObjectId.ToString()
            End Get
        End Property

        Public Sub Read(reader As PackageReader, profile As IPackageProfile) Implements IObjectAdapter.Read
            If reader Is Nothing Then Throw New ArgumentNullException(NameOf(reader))
            If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))

            Dim dataEnd = reader.BaseStream.Position + ExportObject.SerializedData.Size
            _nameValues.Clear()
            reader.ReadInt32() ' net index
            ReadProperties(reader, dataEnd)
            ReadClassData(reader, profile)

            Dim position = reader.BaseStream.Position
            If position > dataEnd Then Throw New InvalidDataException($"{Id}: reading went {position - dataEnd} bytes past the end of the object's data.")
            _ExtraDataSize = dataEnd - position
            _IsRead = True
        End Sub

        ''' <summary>Reads the data that the object's class adds after the properties.</summary>
        Protected Overridable Sub ReadClassData(reader As PackageReader, profile As IPackageProfile)
        End Sub

        ''' <summary>The value of a NameProperty or enum ByteProperty; Nothing when the object has none.</summary>
        Protected Function GetNameValue(propertyName As String) As String
            Dim value As String = Nothing
            _nameValues.TryGetValue(propertyName, value)
            Return value
        End Function

        Private Sub ReadProperties(reader As PackageReader, dataEnd As Long)
            Do
                If reader.BaseStream.Position >= dataEnd Then Throw New InvalidDataException($"{Id}: the properties do not end with None.")
                Dim name = reader.ReadName()
                If String.Equals(name, "None", StringComparison.OrdinalIgnoreCase) Then Exit Do

                Dim type = reader.ReadName()
                Dim size = reader.ReadInt32()
                reader.ReadInt32() ' array index
                If String.Equals(type, "StructProperty", StringComparison.OrdinalIgnoreCase) Then
                    reader.ReadName() ' struct name
                ElseIf String.Equals(type, "BoolProperty", StringComparison.OrdinalIgnoreCase) Then
                    reader.ReadByte()
                ElseIf String.Equals(type, "ByteProperty", StringComparison.OrdinalIgnoreCase) Then
                    reader.ReadName() ' enum name
                End If
                If size < 0 OrElse reader.BaseStream.Position + size > dataEnd Then
                    Throw New InvalidDataException($"{Id}: property {name} ({size} bytes) does not fit in the object's data.")
                End If

                Dim isName = size = 8 AndAlso (String.Equals(type, "NameProperty", StringComparison.OrdinalIgnoreCase) OrElse
                                               String.Equals(type, "ByteProperty", StringComparison.OrdinalIgnoreCase))
                If isName Then
                    _nameValues(name) = reader.ReadName()
                Else
                    reader.Skip(size)
                End If
            Loop
        End Sub

    End Class
End Namespace
