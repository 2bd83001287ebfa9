' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects
    ''' <summary>
    ''' Reads an object's net index and property tags; a class with its own data reads the rest in
    ''' ReadClassData. The bytes after the properties are kept, so Write can write the object again.
    ''' </summary>
    Partial Friend Class ObjectAdapter
        Implements IObjectAdapter

        Private _netIndex As Integer
        Private _classData As Byte()

        Public Sub New(exportObject As IObjectExportAdapter)
            If exportObject Is Nothing Then Throw New ArgumentNullException(NameOf(exportObject))
            Me.ExportObject = exportObject
        End Sub

        Public ReadOnly Property ExportObject As IObjectExportAdapter Implements IObjectAdapter.ExportObject
        Public ReadOnly Property ExtraDataSize As Long Implements IObjectAdapter.ExtraDataSize
        Public ReadOnly Property Properties As ObjectPropertyCollection Implements IObjectAdapter.Properties
        ''' <summary>Set by the package adapter before Read; the properties' names and references need it.</summary>
        Friend Property Package As IPackageAdapter

        Public ReadOnly Property SerializedDataSize As Long Implements IObjectAdapter.SerializedDataSize
            Get
                Return If(_classData Is Nothing, 0, _classData.Length)
            End Get
        End Property

        Protected Property IsRead As Boolean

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
            Read(reader, profile, ExportObject.SerializedData.Size)
        End Sub

        ''' <summary>Reads the object from size bytes of data.</summary>
        Friend Sub Read(reader As PackageReader, profile As IPackageProfile, size As Long)
            If reader Is Nothing Then Throw New ArgumentNullException(NameOf(reader))
            If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))

            Dim dataEnd = reader.BaseStream.Position + size
            _netIndex = reader.ReadInt32()
            _Properties = ReadProperties(reader, dataEnd, Package, profile, Id)
            Dim propertiesEnd = reader.BaseStream.Position
            ClassDataOffset = propertiesEnd - (dataEnd - size)
            ReadClassData(reader, profile)

            Dim position = reader.BaseStream.Position
            If position > dataEnd Then Throw New InvalidDataException($"{Id}: reading went {position - dataEnd} bytes past the end of the object's data.")
            _ExtraDataSize = dataEnd - position
            reader.BaseStream.Position = propertiesEnd
            _classData = reader.ReadBytes(CInt(dataEnd - propertiesEnd))
            reader.BaseStream.Position = position
            _IsRead = True
        End Sub

        Public Sub Write(writer As BinaryWriter) Implements IObjectAdapter.Write
            If Not IsRead Then Throw New InvalidOperationException($"{Id} is not read.")
            writer.Write(_netIndex)
            Properties.Write(writer)
            WriteClassData(writer, _classData)
        End Sub

        ''' <summary>Writes the bytes after the properties as read; a class whose own data has edits writes them in.</summary>
        Protected Overridable Sub WriteClassData(writer As BinaryWriter, classData As Byte())
            writer.Write(classData)
        End Sub

        Public Function GetScannedExtraData() As IEnumerable(Of IScannedExtraData) Implements IObjectAdapter.GetScannedExtraData
            If Not IsRead Then Throw New InvalidOperationException($"{Id} is not read.")
            Dim start = _classData.Length - CInt(ExtraDataSize)
            Dim result As New List(Of IScannedExtraData)
            For offset = start To _classData.Length - 4 Step 4
                result.Add(New ScannedExtraData(ExportObject.SerializedData.Size - _classData.Length + offset, _classData, offset, Package))
            Next
            Return result
        End Function

        ''' <summary>Reads the data that the object's class adds after the properties.</summary>
        Protected Overridable Sub ReadClassData(reader As PackageReader, profile As IPackageProfile)
        End Sub

        ''' <summary>The value of a NameProperty or a ByteProperty holding a name; Nothing when the object has none.</summary>
        Protected Function GetNameValue(propertyName As String) As String
            Dim value = Properties?.Values.FirstOrDefault(Function(x) String.Equals(x.Name, propertyName, StringComparison.OrdinalIgnoreCase))
            Return If(TypeOf value Is FObjectNamePropertyAdapter, value.ValueString, Nothing)
        End Function

        ''' <summary>The items of the array properties whose name ends with nameEnd and whose items are T.</summary>
        Protected Function GetArrayItems(Of T As FileDataBase)(nameEnd As String) As IEnumerable(Of T)
            Return Properties.Values.OfType(Of FObjectArrayPropertyAdapterBase(Of T)).
                Where(Function(x) x.Name.EndsWith(nameEnd, StringComparison.OrdinalIgnoreCase)).
                SelectMany(Function(x) x.Items).ToList()
        End Function

    End Class
End Namespace
