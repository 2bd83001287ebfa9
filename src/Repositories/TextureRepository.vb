Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace Repositories
    ''' <summary>
    ''' The textures of a game component's packages: one IdentifiedTexture per texture id, its
    ''' instances (one per package) split into definitions by the duplicate-id check.
    ''' </summary>
    Public Class TextureRepository
        Implements ITextureRepository

        Private ReadOnly _textures As New Dictionary(Of String, IdentifiedTexture)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _gameComponent As IGameComponent
        Private ReadOnly _resolver As IExternalStorageResolver
        Private ReadOnly _checkMode As DuplicateIdCheckMode

        Public Sub New(gameComponent As IGameComponent, resolver As IExternalStorageResolver, checkMode As DuplicateIdCheckMode)
            If gameComponent Is Nothing Then Throw New ArgumentNullException(NameOf(gameComponent))
            If resolver Is Nothing Then Throw New ArgumentNullException(NameOf(resolver))

            _gameComponent = gameComponent
            _resolver = resolver
            _checkMode = checkMode
        End Sub

        Public ReadOnly Property IdentifiedTextures As IEnumerable(Of IdentifiedTexture) Implements ITextureRepository.IdentifiedTextures
            Get
                Return _textures.Values
            End Get
        End Property

        ''' <summary>
        ''' Adds an instance for each texture of the package. Every texture is read first, so a
        ''' package whose textures cannot be read throws and adds nothing.
        ''' </summary>
        Public Sub AddPackage(package As IPackageAdapter)
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))

            Dim instances = package.GetTextures().Select(Function(x) New TextureInstance(package, x, New TextureData(x, _resolver, _gameComponent))).ToArray()
            For Each instance In instances
                Dim texture As IdentifiedTexture = Nothing
                If Not _textures.TryGetValue(instance.Id, texture) Then
                    texture = New IdentifiedTexture(instance.Id)
                    _textures.Add(instance.Id, texture)
                End If
                texture.AddInstance(instance, GetDefinitionKey(instance))
            Next
        End Sub

        ''' <summary>
        ''' Instances of an id with the same key share a definition: None gives all the same key,
        ''' MipmapProperties the pixel format and the sizes of the used mips, ImageDataCheckSum the
        ''' checksum of the first used mip's data.
        ''' </summary>
        Private Function GetDefinitionKey(instance As TextureInstance) As String
            Select Case _checkMode
                Case DuplicateIdCheckMode.MipmapProperties
                    Dim sizes = instance.Texture.GetMipmaps(MipLoadMode.FromHighestQuality, AccessMode.Default, False).Select(Function(x) $"{x.SizeX}x{x.SizeY}")
                    Return $"{instance.Texture.PixelFormatName} {String.Join(" ", sizes)}"
                Case DuplicateIdCheckMode.ImageDataCheckSum
                    Return If(instance.Data.FirstUsedMipmap?.GetImageDataChecksum(_resolver, False), "")
                Case Else
                    Return ""
            End Select
        End Function

    End Class
End Namespace
