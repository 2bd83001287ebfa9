' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports UPK.Utils.Adapters.Objects.Properties.Arrays
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    ''' <summary>
    ''' Reads property tags into adapters. The value's type comes from the tag; a StructProperty of a
    ''' known struct gets its typed value, another struct is read as a list of properties when its
    ''' bytes are one, and an ArrayProperty's items are told apart from their sizes (see README).
    ''' What the stand-in cannot read is kept as bytes.
    ''' </summary>
    Friend Module PropertyReader

        ''' <summary>File versions before this one store a BoolProperty's value as an Int32, later ones as one byte.</summary>
        Private Const BoolAsByteVersion As Integer = 673

        Private ReadOnly Structs As New Dictionary(Of String, Func(Of PropertyTag, IPackageAdapter, PackageReader, FObjectPropertyAdapterBase))(StringComparer.OrdinalIgnoreCase) From {
            {"Vector", Function(t, p, r) New FObjectPropertyAdapter(Of FVector)(t, p, ReadVector(r), AddressOf WriteVector)},
            {"Vector2D", Function(t, p, r) New FObjectPropertyAdapter(Of FVector2D)(t, p, New FVector2D(r.ReadSingle(), r.ReadSingle()), Sub(w, v) WriteSingles(w, v.X, v.Y))},
            {"Rotator", Function(t, p, r) New FObjectPropertyAdapter(Of FRotator)(t, p, New FRotator(r.ReadInt32(), r.ReadInt32(), r.ReadInt32()), Sub(w, v) WriteIntegers(w, v.Pitch, v.Yaw, v.Roll))},
            {"Quat", Function(t, p, r) New FObjectPropertyAdapter(Of FQuat)(t, p, ReadQuat(r), AddressOf WriteQuat)},
            {"Color", Function(t, p, r) New FObjectPropertyAdapter(Of FColor)(t, p, New FColor(r.ReadByte(), r.ReadByte(), r.ReadByte(), r.ReadByte()), Sub(w, v) w.Write(New Byte() {v.B, v.G, v.R, v.A}))},
            {"LinearColor", Function(t, p, r) New FObjectPropertyAdapter(Of FLinearColor)(t, p, New FLinearColor(r.ReadSingle(), r.ReadSingle(), r.ReadSingle(), r.ReadSingle()), Sub(w, v) WriteSingles(w, v.R, v.G, v.B, v.A))},
            {"IntPoint", Function(t, p, r) New FObjectPropertyAdapter(Of FIntPoint)(t, p, New FIntPoint(r.ReadInt32(), r.ReadInt32()), Sub(w, v) WriteIntegers(w, v.X, v.Y))},
            {"Box", Function(t, p, r) New FObjectPropertyAdapter(Of FBox)(t, p, New FBox(ReadVector(r), ReadVector(r), r.ReadByte()), Sub(w, v)
                                                                                                                                        WriteVector(w, v.Min)
                                                                                                                                        WriteVector(w, v.Max)
                                                                                                                                        w.Write(v.IsValid)
                                                                                                                                    End Sub)},
            {"Matrix", Function(t, p, r) New FObjectPropertyAdapter(Of FMatrix)(t, p, New FMatrix(ReadQuat(r), ReadQuat(r), ReadQuat(r), ReadQuat(r)), Sub(w, v)
                                                                                                                                                    For Each plane In {v.X, v.Y, v.Z, v.W}
                                                                                                                                                        WriteQuat(w, plane)
                                                                                                                                                    Next
                                                                                                                                                End Sub)}
        }

        ''' <summary>
        ''' Reads tags up to None, within dataEnd. A name index outside the name table gives a
        ''' property of unknown name; every other fault throws InvalidDataException.
        ''' </summary>
        Public Function ReadProperties(reader As PackageReader, dataEnd As Long, package As IPackageAdapter, profile As IPackageProfile, owner As String) As ObjectPropertyCollection
            Dim names = package.Names
            Dim values As New List(Of FObjectPropertyAdapterBase)
            Do
                If reader.BaseStream.Position >= dataEnd Then Throw New InvalidDataException($"{owner}: the properties do not end with None.")
                Dim tag As New PropertyTag With {.Name = reader.ReadNameIndex()}
                tag.IsUnknownName = Not names.HasIndex(tag.Name.NameIndex)
                tag.NameText = If(tag.IsUnknownName, $"Unknown name {tag.Name.NameIndex}", New NameAdapter(names, tag.Name).ToString())
                If String.Equals(tag.NameText, "None", StringComparison.OrdinalIgnoreCase) Then Return New ObjectPropertyCollection(values, tag.Name)

                tag.Type = ReadName(reader, names)
                Dim size = reader.ReadInt32()
                tag.ArrayIndex = reader.ReadInt32()
                Dim type = tag.Type.ToString().ToLowerInvariant()
                Dim boolValue As Integer
                If type = "structproperty" OrElse type = "byteproperty" Then
                    tag.Extra = ReadName(reader, names)
                ElseIf type = "boolproperty" Then
                    boolValue = If(profile.Summary.FileVersion < BoolAsByteVersion, reader.ReadInt32(), reader.ReadByte())
                End If
                If size < 0 OrElse reader.BaseStream.Position + size > dataEnd Then
                    Throw New InvalidDataException($"{owner}: property {tag.NameText} ({size} bytes) does not fit in the object's data.")
                End If
                values.Add(CreateProperty(tag, type, reader.ReadBytes(size), boolValue, package, profile, reader))
            Loop
        End Function

        Private Function CreateProperty(tag As PropertyTag, type As String, bytes As Byte(), boolValue As Integer, package As IPackageAdapter, profile As IPackageProfile, reader As PackageReader) As FObjectPropertyAdapterBase
            Select Case type
                Case "intproperty"
                    If bytes.Length = 4 Then Return New FObjectIntPropertyAdapter(tag, package, BitConverter.ToInt32(bytes, 0))
                Case "floatproperty"
                    If bytes.Length = 4 Then Return New FObjectFloatPropertyAdapter(tag, package, BitConverter.ToSingle(bytes, 0))
                Case "boolproperty"
                    If bytes.Length = 0 AndAlso profile.Summary.FileVersion < BoolAsByteVersion Then Return New FObjectBoolAsInt32PropertyAdapter(tag, package, boolValue)
                    If bytes.Length = 0 Then Return New FObjectBoolAsBytePropertyAdapter(tag, package, CByte(boolValue))
                Case "byteproperty"
                    Dim isEnum = tag.Extra.ToString() <> "None"
                    If bytes.Length = 1 AndAlso isEnum Then Return New FObjectByteAsEnumPropertyAdapter1(tag, package, bytes(0))
                    If bytes.Length = 1 Then Return New FObjectBytePropertyAdapter(tag, package, bytes(0))
                    Dim name = If(bytes.Length = 8, TryRead(bytes, reader, Function(r) ReadName(r, package.Names)), Nothing)
                    If name IsNot Nothing AndAlso isEnum Then Return New FObjectByteAsEnumPropertyAdapter8(tag, package, name)
                    If name IsNot Nothing Then Return New FObjectByteAsNamePropertyAdapter(tag, package, name)
                Case "nameproperty"
                    Dim name = If(bytes.Length = 8, TryRead(bytes, reader, Function(r) ReadName(r, package.Names)), Nothing)
                    If name IsNot Nothing Then Return New FObjectNamePropertyAdapter(tag, package, name)
                Case "strproperty"
                    Dim text = TryRead(bytes, reader, Function(r) r.ReadFString())
                    Dim format = If(bytes.Length >= 4 AndAlso BitConverter.ToInt32(bytes, 0) < 0, FStringFormat.UniCode, FStringFormat.Ansi)
                    If text IsNot Nothing Then Return New FObjectStrPropertyAdapter(tag, package, text, format)
                Case "objectproperty", "classproperty", "componentproperty"
                    Dim reference = If(bytes.Length = 4, TryRead(bytes, reader, Function(r) ReadObjectReference(r, package)), Nothing)
                    If reference IsNot Nothing Then Return New FObjectReferencePropertyAdapter(tag, package, reference)
                Case "structproperty"
                    Return CreateStruct(tag, bytes, package, profile, reader)
                Case "arrayproperty"
                    Return CreateArray(tag, bytes, package, profile, reader)
            End Select
            Return New FObjectPropertyAdapter(tag, package, bytes)
        End Function

        ''' <summary>A known struct, else a list of properties, else the bytes.</summary>
        Private Function CreateStruct(tag As PropertyTag, bytes As Byte(), package As IPackageAdapter, profile As IPackageProfile, reader As PackageReader) As FObjectPropertyAdapterBase
            Dim create As Func(Of PropertyTag, IPackageAdapter, PackageReader, FObjectPropertyAdapterBase) = Nothing
            Dim value = If(Structs.TryGetValue(tag.Extra.ToString(), create), TryRead(bytes, reader, Function(r) create(tag, package, r)), Nothing)
            If value IsNot Nothing Then Return value

            Dim properties = TryRead(bytes, reader, Function(r) ReadProperties(r, bytes.Length, package, profile, tag.NameText))
            If properties IsNot Nothing Then Return New FObjectObjectPropertyAdapter(tag, package, properties, bytes)
            Return New FObjectStructPropertyAdapter(tag, package, bytes)
        End Function

        ''' <summary>
        ''' Int32 count, then the items, tried in this order: names (8 bytes each, in the name table),
        ''' object references (4 bytes each, in the tables), lists of properties, items of one size
        ''' above one byte; else the bytes.
        ''' </summary>
        Private Function CreateArray(tag As PropertyTag, bytes As Byte(), package As IPackageAdapter, profile As IPackageProfile, reader As PackageReader) As FObjectPropertyAdapterBase
            Dim count = If(bytes.Length >= 4, BitConverter.ToInt32(bytes, 0), 0)
            Dim size = bytes.Length - 4
            If count > 0 Then
                Dim names = If(size = 8 * count, TryRead(bytes, reader, Function(r) ReadItems(r, Function() New NameReference(ReadName(r, package.Names)))), Nothing)
                If names IsNot Nothing Then Return New FObjectArrayPropertyAdapterBase(Of NameReference)(tag, package, names, bytes)

                Dim references = If(size = 4 * count, TryRead(bytes, reader, Function(r) ReadItems(r, Function() New ObjectReference(ReadObjectReference(r, package)))), Nothing)
                If references IsNot Nothing Then Return New FObjectArrayPropertyAdapterBase(Of ObjectReference)(tag, package, references, bytes)

                Dim items = TryRead(bytes, reader, Function(r) ReadItems(r, Function() New ObjectItem(ReadProperties(r, bytes.Length, package, profile, tag.NameText))))
                If items IsNot Nothing Then Return New FObjectArrayPropertyAdapterBase(Of ObjectItem)(tag, package, items, bytes)

                If size Mod count = 0 AndAlso size \ count > 1 Then
                    Dim data = TryRead(bytes, reader, Function(r) ReadItems(r, Function() New ByteArray(r.ReadBytes(size \ count))))
                    Return New FObjectFixedSizeArrayPropertyAdapter(Of ByteArray)(tag, package, data, bytes)
                End If
            End If
            Return New FObjectArrayPropertyAdapter(tag, package, bytes)
        End Function

        ''' <summary>
        ''' Reads bytes with read, through a reader of the same kind as parent; Nothing unless read
        ''' takes them all without a fault.
        ''' </summary>
        Private Function TryRead(Of T As Class)(bytes As Byte(), parent As PackageReader, read As Func(Of PackageReader, T)) As T
            Using reader = parent.CreateReader(bytes)
                Try
                    Dim value = read(reader)
                    If reader.BaseStream.Position = bytes.Length Then Return value
                Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is EndOfStreamException
                End Try
            End Using
            Return Nothing
        End Function

        Private Function ReadItems(Of T)(reader As PackageReader, read As Func(Of T)) As IReadOnlyList(Of T)
            Dim result As New List(Of T)
            For i = 1 To reader.ReadInt32()
                result.Add(read())
            Next
            Return result
        End Function

        Private Function ReadName(reader As PackageReader, names As NameTable) As INameAdapter
            Dim value = reader.ReadNameIndex()
            If Not names.HasIndex(value.NameIndex) Then Throw New InvalidDataException($"Name index {value.NameIndex} at offset {reader.BaseStream.Position - 8} is outside the name table.")
            Return New NameAdapter(names, value)
        End Function

        Private Function ReadObjectReference(reader As PackageReader, package As IPackageAdapter) As IObjectReferenceAdapter
            Dim index = reader.ReadObjectIndex()
            If package.GetObjectReferenceString(index) Is Nothing Then Throw New InvalidDataException($"Object index {index} is outside the import and export tables.")
            Return New ObjectReferenceAdapter(package, index)
        End Function

        Friend Function ReadVector(reader As PackageReader) As FVector
            Return New FVector(reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle())
        End Function

        Private Function ReadQuat(reader As PackageReader) As FQuat
            Return New FQuat(reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle())
        End Function

        Private Sub WriteVector(writer As BinaryWriter, value As FVector)
            WriteSingles(writer, value.X, value.Y, value.Z)
        End Sub

        Private Sub WriteQuat(writer As BinaryWriter, value As FQuat)
            WriteSingles(writer, value.X, value.Y, value.Z, value.W)
        End Sub

        Private Sub WriteSingles(writer As BinaryWriter, ParamArray values As Single())
            For Each value In values
                writer.Write(value)
            Next
        End Sub

        Private Sub WriteIntegers(writer As BinaryWriter, ParamArray values As Integer())
            For Each value In values
                writer.Write(value)
            Next
        End Sub

    End Module
End Namespace
