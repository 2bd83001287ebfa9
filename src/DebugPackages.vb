' Scans one package file and reports, as a PackageScanResult, whether its header and one chosen
' kind of object can be read. The first ScanPackage identifies the package and its game, then
' reads the header and builds an adapter, then passes a per-kind getter to GetObjects and a
' per-kind loader and support test to LoadObjects. Each stage turns a caught exception into a
' result and returns early, so later stages run only after earlier ones succeed. In those stages a
' NotSupportedException maps to NotSupported status and any other exception to a stage-specific
' error status. A second ScanPackage overload reads every texture of a package and registers the
' adapter with stats, showing any failure in a message box.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports UPK.Explorer.Reports
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Materials
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.Packages

Public Class DebugPackages

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns at the first stage that produces a result; only when every stage succeeds does the
    ''' answer come from LoadObjects with status OK. scanType selects the getter, loader, support
    ''' rule, error status and label, and any other value throws InvalidOperationException outside
    ''' every Try, so it reaches the caller.
    ''' </summary>
    Public Shared Function ScanPackage(
            rootDirectory As DirectoryInfo,
            upkFile As FileInfo,
            scanType As ScanPackageType,
            platform As GameProfiles.Platforms) As PackageScanResult

        ' Staying Nothing means the current stage succeeded; it is tested after each Try block to
        ' decide whether to return early.
        Dim result As PackageScanResult = Nothing

        ' Declared outside the Try so catch handlers and later stages can use them; signature is
        ' still Nothing if ReadPackageId itself threw, which is why the NotSupported handler uses
        ' the ?. operator.
        Dim signature As PackageId = Nothing
        Dim packageFolder As IPackageFolder = Nothing
        Dim game As IGame = Nothing

        Try
            signature = UPKPackage.ReadPackageId(upkFile)

            Dim isDevelopment As Boolean = Utils.Workspace.Mode = Utils.Mode.Development

            ' Only the first matching game is used; when none matches, game and packageFolder stay
            ' Nothing and the scan still continues, passing Nothing to GetPackage and to
            ' PackageAdapter.
            game = UPK.Utils.GameProfiles.GetGames(upkFile, upkFile.Directory, False, isDevelopment).FirstOrDefault()

            If game IsNot Nothing Then
                packageFolder = game.CreateDefaultPackageFolder()

                ' Throwing inside the Try routes an excluded file into the handler below that
                ' marks it Ignored with this message.
                If game.IsExcludedFile(upkFile) Then Throw New UPK.Utils.GameProfiles.ExcludedFileException(UConstants.ExcludedFileMessage)
            End If

        Catch ex As UPK.Utils.GameProfiles.ExcludedFileException
            ' Excluded files report no signature or compression details, even though the signature
            ' was already read at this point.
            result = New PackageScanResult(
                upkFile,
                rootDirectory,
                Nothing,
                Nothing,
                Nothing,
                ParsingStatus.Ignored,
                ex.Message)

        Catch ex As InvalidPackageSignatureException
            ' A bad signature is treated as "not a package" and marked Ignored rather than as an
            ' error.
            result = New PackageScanResult(
                upkFile,
                rootDirectory,
                Nothing,
                Nothing,
                Nothing,
                ParsingStatus.Ignored,
                $"Not a UE3 package file: {ex.Message}")

        Catch ex As NotSupportedException
            ' This handler must precede the general Exception handler; otherwise that handler
            ' would catch NotSupportedException first and it would be reported as
            ' ApplicationError.
            result = New PackageScanResult(
                upkFile,
                rootDirectory,
                signature, signature?.CompressionFlag,
                signature?.IsFullyCompressed,
                ParsingStatus.NotSupported,
                $"{ex.Message}")
        Catch ex As Exception
            ' Any other failure while identifying the package or its game is reported as
            ' ApplicationError with no package details.
            result = New PackageScanResult(
                upkFile,
                rootDirectory,
                Nothing,
                Nothing,
                Nothing,
                ParsingStatus.ApplicationError,
                $"Unexpected error while trying to identify package: {ex.Message}")
        End Try

        If result IsNot Nothing Then Return result

        Dim package As UPKPackage = UPKPackage.GetPackage(upkFile, packageFolder)
        Dim adapter As IPackageAdapter = Nothing

        Try
            ' The header is read for the requested platform, with LZO passed as the compression
            ' flag argument.
            package.ReadHeader(platform, CompressionFlag.LZO)
            adapter = New PackageAdapter(package, UPK.Utils.GameProfiles.ObjectDescriptors, game)
        Catch ex As NotSupportedException
            ' From here on, compression details come from the package object rather than the
            ' signature, since the package now exists.
            result = New PackageScanResult(
                upkFile,
                rootDirectory,
                signature,
                package.CompressionFlag,
                package.IsFullyCompressed,
                ParsingStatus.NotSupported,
                $"{ex.Message}")
        Catch ex As Exception
            result = New PackageScanResult(
                upkFile,
                rootDirectory,
                signature,
                package.CompressionFlag,
                package.IsFullyCompressed,
                ParsingStatus.PackageHeaderParsingError,
                $"{ex.Message}")
        End Try

        If result IsNot Nothing Then Return result

        ' Every branch follows the same two steps: fetch the objects, return early on failure,
        ' then load each one and count the supported ones.
        If scanType = ScanPackageType.Textures Then
            Dim getTexturesResult = GetObjects(
                rootDirectory,
                upkFile,
                adapter,
                package,
                signature,
                Function(x) x.GetTextures(),
                ParsingStatus.TextureParsingError)

            ' A non-Nothing Result means the getter threw; Values is then Nothing, so returning
            ' here keeps LoadObjects from enumerating it.
            If getTexturesResult.Result IsNot Nothing Then Return getTexturesResult.Result

            Dim textures = getTexturesResult.Values

            ' Textures load their smallest mipmaps; a texture counts as supported when its storage
            ' type is in SupportedStorageType and its pixel format is neither FMT_UNKNOWN nor
            ' Unknown.
            Return LoadObjects(
                rootDirectory,
                upkFile,
                adapter,
                package,
                signature,
                textures,
                Sub(x) x.GetMipmaps(MipLoadMode.Smallest, AccessMode.Default, True),
                Function(x) StorageTypes.SupportedStorageType.Contains(x.StorageType) AndAlso x.PixelFormat <> UPixelFormat.FMT_UNKNOWN AndAlso x.PixelFormat <> UPixelFormat.Unknown,
                ParsingStatus.TextureParsingError,
                "textures")

        ElseIf scanType = ScanPackageType.Materials Then
            Dim getValuesResult = GetObjects(
                rootDirectory,
                upkFile,
                adapter,
                package,
                signature,
                Function(x) x.GetMaterials(),
                ParsingStatus.MaterialParsingError)

            If getValuesResult.Result IsNot Nothing Then Return getValuesResult.Result

            Dim values = getValuesResult.Values

            Return LoadObjects(
                rootDirectory,
                upkFile,
                adapter,
                package,
                signature,
                values,
                Sub(x)
                    ' Calling these inside LoadObjects' Try makes a parse failure report
                    ' MaterialParsingError; the support test calls them again afterwards.
                    x.GetObjectReferenceMap()
                    x.GetTextureReferences()
                End Sub,
                Function(x) x.GetObjectReferenceMap().Count > 0 OrElse x.GetTextureReferences().Count > 0,
                ParsingStatus.MaterialParsingError,
                "materials")
        ElseIf scanType = ScanPackageType.MaterialInstanceConstants Then
            Dim getValuesResult = GetObjects(
                rootDirectory,
                upkFile,
                adapter,
                package,
                signature,
                Function(x) x.GetMaterialInstanceConstants(),
                ParsingStatus.MaterialInstanceConstantParsingError)

            If getValuesResult.Result IsNot Nothing Then Return getValuesResult.Result

            Dim values = getValuesResult.Values

            Return LoadObjects(
                rootDirectory,
                upkFile,
                adapter,
                package,
                signature,
                values,
                Sub(x)
                    ' A material instance constant counts as supported when it has texture
                    ' references or name adapters, or when its ExtraDataSize is zero.
                    x.GetTextureReferences()
                    x.GetNameAdapters()
                End Sub,
                Function(x) x.GetTextureReferences().Count > 0 OrElse x.GetNameAdapters().Count > 0 OrElse x.ExtraDataSize = 0,
                ParsingStatus.MaterialInstanceConstantParsingError,
                "material instance constants")
        ElseIf scanType = ScanPackageType.StaticMeshes Then
            Dim getValuesResult = GetObjects(
                rootDirectory,
                upkFile,
                adapter,
                package,
                signature,
                Function(x) x.GetStaticMeshes(),
                ParsingStatus.StaticMeshParsingError)

            If getValuesResult.Result IsNot Nothing Then Return getValuesResult.Result

            Dim values = getValuesResult.Values

            ' A static mesh counts as supported when it has at least one LOD; skeletal meshes
            ' below use the same rule.
            Return LoadObjects(
                rootDirectory,
                upkFile,
                adapter,
                package,
                signature,
                values,
                Sub(x) x.GetLODs(),
                Function(x) x.GetLODs().Count > 0,
                ParsingStatus.StaticMeshParsingError,
                "static meshes")
        ElseIf scanType = ScanPackageType.SkeletalMeshes Then
            Dim getValuesResult = GetObjects(
                rootDirectory,
                upkFile,
                adapter,
                package,
                signature,
                Function(x) x.GetSkeletalMeshes(),
                ParsingStatus.SkeletalMeshParsingError)

            If getValuesResult.Result IsNot Nothing Then Return getValuesResult.Result

            Dim values = getValuesResult.Values

            Return LoadObjects(
                rootDirectory,
                upkFile,
                adapter,
                package,
                signature,
                values,
                Sub(x) x.GetLODs(),
                Function(x) x.GetLODs().Count > 0,
                ParsingStatus.SkeletalMeshParsingError,
                "skeletal meshes")
        Else
            Throw New InvalidOperationException($"unknown package scan type {scanType}")
        End If

    End Function

    ''' <summary>
    ''' Carries either the fetched objects or a failure result; after a caught exception Result is
    ''' set and Values stays Nothing.
    ''' </summary>
    Private Class GetObjectResult(Of TObjectAdapter)

        Public Property Values As IEnumerable(Of TObjectAdapter)

        Public Property Result As PackageScanResult

    End Class

    Private Shared Function GetObjects(Of TObjectAdapter)(
            rootDirectory As DirectoryInfo,
            upkFile As FileInfo,
            adapter As IPackageAdapter,
            package As UPKPackage,
            signature As PackageId,
            getValues As Func(Of IPackageAdapter, IEnumerable(Of TObjectAdapter)),
            parsingError As ParsingStatus) As GetObjectResult(Of TObjectAdapter)

        Dim values As IEnumerable(Of TObjectAdapter) = Nothing
        Dim result As PackageScanResult = Nothing

        Try
            ' Only the getter call is guarded here; if it returns a lazy sequence, errors raised
            ' while enumerating surface later inside LoadObjects' Try instead.
            values = getValues(adapter)
        Catch ex As NotSupportedException
            result = New PackageScanResult(
                    upkFile,
                    rootDirectory,
                    signature,
                    package.CompressionFlag,
                    package.IsFullyCompressed,
                    ParsingStatus.NotSupported,
                    $"{ex.Message}")
        Catch ex As Exception
            result = New PackageScanResult(
                    upkFile,
                    rootDirectory,
                    signature,
                    package.CompressionFlag,
                    package.IsFullyCompressed,
                    parsingError,
                    $"{ex.Message}")
        End Try

        Return New GetObjectResult(Of TObjectAdapter) With {
            .Values = values,
            .Result = result
        }
    End Function

    ''' <summary>
    ''' Loads every object, then counts how many pass isSupported; failures are reported with
    ''' NotSupported or parsingError status, as in the other stages.
    ''' </summary>
    Private Shared Function LoadObjects(Of TObjectAdapter)(
            rootDirectory As DirectoryInfo,
            upkFile As FileInfo,
            adapter As IPackageAdapter,
            package As UPKPackage,
            signature As PackageId,
            values As IEnumerable(Of TObjectAdapter),
            loadValue As Action(Of TObjectAdapter),
            isSupported As Func(Of TObjectAdapter, Boolean),
            parsingError As ParsingStatus,
            objectName As String) As PackageScanResult

        Dim supportedObjectsCount As Integer = 0
        Dim totalObjectsCount As Integer = 0
        Dim result As PackageScanResult = Nothing

        Try
            ' Loading every item before counting ensures that any parse exception is raised inside
            ' this Try and gets the right status.
            For Each item In values
                loadValue(item)
            Next

            ' The sequence is enumerated again for each count; for example, 5 textures of which 3
            ' pass isSupported yield the message "3/5 supported textures".
            supportedObjectsCount = values.Count(isSupported)
            totalObjectsCount = values.Count()
        Catch ex As NotSupportedException
            result = New PackageScanResult(
                upkFile,
                rootDirectory,
                signature,
                package.CompressionFlag,
                package.IsFullyCompressed,
                ParsingStatus.NotSupported,
                $"{ex.Message}")
        Catch ex As Exception
            result = New PackageScanResult(
                upkFile,
                rootDirectory,
                signature,
                package.CompressionFlag,
                package.IsFullyCompressed,
                parsingError,
                $"{ex.Message}")
        End Try

        ' OK is returned even when no objects exist, giving a message such as "0/0 supported
        ' materials".
        If result Is Nothing Then
            result = New PackageScanResult(
                upkFile,
                rootDirectory,
                signature,
                package.CompressionFlag,
                package.IsFullyCompressed,
                ParsingStatus.OK,
                $"{supportedObjectsCount}/{totalObjectsCount} supported {objectName}")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads the header, builds an adapter for the folder's game, deserialises every texture and
    ''' optionally registers the adapter with stats; nothing is returned.
    ''' </summary>
    Public Shared Sub ScanPackage(fileInfo As FileInfo, stats As Utils.Stats, packageFolder As IPackageFolder, externalStorageResolver As IExternalStorageResolver, platform As GameProfiles.Platforms)

        Try
            Dim package = UPKPackage.GetPackage(fileInfo, packageFolder)
            Dim adapter As IPackageAdapter = Nothing

            package.ReadHeader(platform, CompressionFlag.LZO)
            ' The game comes from packageFolder.GameComponent, so packageFolder must not be
            ' Nothing; if it is, the resulting exception is shown by the handler below.
            adapter = New PackageAdapter(package, UPK.Utils.GameProfiles.ObjectDescriptors, packageFolder.GameComponent.Game)

            If adapter.GetTextures().Any() AndAlso package.IsCompressed Then

            End If

            ' GetTextures is called again for the bound and on each pass, and each texture is
            ' picked by index with ElementAtOrDefault.
            For i = 0 To adapter.GetTextures().Count - 1
                Dim texture = adapter.GetTextures().ElementAtOrDefault(i)

                ' Each texture is read from a reader positioned at its export's serialized data
                ' offset, and the Using block disposes that reader before the next texture.
                Using reader = package.CreateDataReader(texture.ExportObject.SerializedData.Offset)
                    texture.Read(reader, package.Profile)
                End Using
            Next

            ' stats is optional; when it is Nothing, the textures are still read but nothing is
            ' registered.
            If stats IsNot Nothing Then
                stats.RegisterPackage(adapter, externalStorageResolver)
            End If

        Catch ex As Exception
            ' Any failure is shown to the user with its message and stack trace and not rethrown,
            ' so the caller cannot tell that the scan failed.
            MessageBox.Show(String.Concat(ex.Message, Environment.NewLine, ex.StackTrace), "Error",
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
