' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Materials
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages
Imports UPK.Utils.PackageProfiles

Namespace Adapters
    ''' <summary>
    ''' The adapter of a package whose header is read. Objects are made by the kind the object
    ''' descriptors give their class, read at first use and cached.
    ''' </summary>
    Public Class PackageAdapter
        Implements IPackageAdapter

        Private ReadOnly _package As UPKPackage
        Private ReadOnly _objectDescriptors As ObjectDescriptorTable
        Private ReadOnly _objects As New Dictionary(Of IObjectExportAdapter, IObjectAdapter)

        ''' <param name="game">May be Nothing; when the package has no folder, the game's default folder is used.</param>
        Public Sub New(package As UPKPackage, objectDescriptors As ObjectDescriptorTable, game As IGame)
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
            If objectDescriptors Is Nothing Then Throw New ArgumentNullException(NameOf(objectDescriptors))
            If package.Profile Is Nothing Then Throw New ArgumentException("The package header is not read.", NameOf(package))

            _package = package
            _objectDescriptors = objectDescriptors
            PackageFolder = If(package.PackageFolder, game?.CreateDefaultPackageFolder())
        End Sub

        Public ReadOnly Property PackageFolder As IPackageFolder Implements IPackageAdapter.PackageFolder
        Public ReadOnly Property Names As NameTable Implements IPackageAdapter.Names
            Get
                Return _package.NameTable
            End Get
        End Property

        Public ReadOnly Property FileInfo As FileInfo Implements IPackageAdapter.FileInfo
            Get
                Return _package.File
            End Get
        End Property

        Public ReadOnly Property PackageNameWithoutExtension As String Implements IPackageAdapter.PackageNameWithoutExtension
            Get
                Return Path.GetFileNameWithoutExtension(FileInfo.Name)
            End Get
        End Property

        Public ReadOnly Property RelativePathFileName As String Implements IPackageAdapter.RelativePathFileName
            Get
                Dim folder = PackageFolder?.Directory
                If folder IsNot Nothing Then
                    Dim root = folder.FullName.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                    If FileInfo.FullName.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Return FileInfo.FullName.Substring(root.Length)
                End If
                Return FileInfo.Name
            End Get
        End Property

        Public ReadOnly Property Profile As IPackageProfile Implements IPackageAdapter.Profile
            Get
                Return _package.Profile
            End Get
        End Property

        Public ReadOnly Property ObjectImports As IReadOnlyList(Of IObjectImportAdapter) Implements IPackageAdapter.ObjectImports
            Get
                Return _package.ObjectImports
            End Get
        End Property

        Public ReadOnly Property ObjectExports As IReadOnlyList(Of IObjectExportAdapter) Implements IPackageAdapter.ObjectExports
            Get
                Return _package.ObjectExports
            End Get
        End Property

        Public Function GetObject(export As IObjectExportAdapter) As IObjectAdapter Implements IPackageAdapter.GetObject
            If export Is Nothing Then Throw New ArgumentNullException(NameOf(export))

            Dim result As IObjectAdapter = Nothing
            If _objects.TryGetValue(export, result) Then Return result
            If Not _package.ObjectExports.Contains(TryCast(export, ObjectExport)) Then Throw New ArgumentException("The export is not one of this package's.", NameOf(export))

            Dim adapter = DirectCast(CreateObjectAdapter(export), ObjectAdapter)
            Using reader = _package.CreateDataReader(export.SerializedData.Offset)
                adapter.Read(reader, _package.Profile)
            End Using
            _objects.Add(export, adapter)
            Return adapter
        End Function

        ''' <summary>The adapter of the export's class, not read yet.</summary>
        Public Function CreateObjectAdapter(export As IObjectExportAdapter) As IObjectAdapter Implements IPackageAdapter.CreateObjectAdapter
            If export Is Nothing Then Throw New ArgumentNullException(NameOf(export))
            Dim adapter As ObjectAdapter
            Select Case _objectDescriptors.GetKind(export.ClassName)
                Case ObjectKind.Texture2D
                    adapter = New Texture2DAdapter(export, _package.File)
                Case ObjectKind.Material
                    adapter = New MaterialAdapter(export)
                Case ObjectKind.MaterialInstanceConstant
                    adapter = New MaterialInstanceConstantAdapter(export)
                Case ObjectKind.Other
                    adapter = New ObjectAdapter(export)
                Case ObjectKind.StaticMesh
                    adapter = New StaticMeshAdapter(export)
                Case Else ' ObjectKind.SkeletalMesh
                    adapter = New SkeletalMeshAdapter(export)
            End Select
            adapter.Package = Me
            Return adapter
        End Function

        Public Function GetTextures() As IEnumerable(Of ITexture2DAdapter) Implements IPackageAdapter.GetTextures
            Return GetExports(ObjectKind.Texture2D).Select(Function(x) CType(GetObject(x), ITexture2DAdapter)).ToList()
        End Function

        Public Function GetTextures(ids As String()) As IEnumerable(Of ITexture2DAdapter) Implements IPackageAdapter.GetTextures
            If ids Is Nothing Then Throw New ArgumentNullException(NameOf(ids))
            Return GetExports(ObjectKind.Texture2D).
                Where(Function(x) ids.Contains(x.ObjectId.ToString())).
                Select(Function(x) CType(GetObject(x), ITexture2DAdapter)).ToList()
        End Function

        Public Function GetMaterials() As IEnumerable(Of IMaterialAdapter) Implements IPackageAdapter.GetMaterials
            Return GetExports(ObjectKind.Material).Select(Function(x) CType(GetObject(x), IMaterialAdapter)).ToList()
        End Function

        Public Function GetMaterialInstanceConstants() As IEnumerable(Of IMaterialInstanceConstantAdapter) Implements IPackageAdapter.GetMaterialInstanceConstants
            Return GetExports(ObjectKind.MaterialInstanceConstant).Select(Function(x) CType(GetObject(x), IMaterialInstanceConstantAdapter)).ToList()
        End Function

        Public Function GetStaticMeshes() As IEnumerable(Of IStaticMeshAdapter) Implements IPackageAdapter.GetStaticMeshes
            Return GetStaticMeshObjectExports().Select(Function(x) CType(GetObject(x), IStaticMeshAdapter)).ToList()
        End Function

        Public Function GetSkeletalMeshes() As IEnumerable(Of ISkeletalMeshAdapter) Implements IPackageAdapter.GetSkeletalMeshes
            Return GetSkeletalMeshObjectExports().Select(Function(x) CType(GetObject(x), ISkeletalMeshAdapter)).ToList()
        End Function

        Public Function GetStaticMeshObjectExports() As IEnumerable(Of IObjectExportAdapter) Implements IPackageAdapter.GetStaticMeshObjectExports
            Return GetExports(ObjectKind.StaticMesh)
        End Function

        Public Function GetSkeletalMeshObjectExports() As IEnumerable(Of IObjectExportAdapter) Implements IPackageAdapter.GetSkeletalMeshObjectExports
            Return GetExports(ObjectKind.SkeletalMesh)
        End Function

        Public Sub ClearCache() Implements IPackageAdapter.ClearCache
            _objects.Clear()
        End Sub

        Public Function GetObjectReferenceString(index As Integer) As String Implements IPackageAdapter.GetObjectReferenceString
            Return _package.GetObjectReferenceString(index)
        End Function

        ''' <summary>The exports of a kind that have an object: not those without data (deleted), unless new.</summary>
        Private Function GetExports(kind As ObjectKind) As IEnumerable(Of IObjectExportAdapter)
            Return _package.ObjectExports.Where(Function(x) _objectDescriptors.GetKind(x.ClassName) = kind AndAlso (x.SerializedData.Size > 0 OrElse _objects.ContainsKey(x)))
        End Function

    End Class
End Namespace
