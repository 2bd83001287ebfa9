Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Repositories
    ''' <summary>
    ''' A texture as one package holds it, with what the repository found out about its data.
    ''' </summary>
    Friend NotInheritable Class TextureInstance
        Implements IReadOnlyTextureInstance

        ''' <summary>
        ''' The concrete TextureData is kept because StorageName is not part of ITextureData.
        ''' </summary>
        Private ReadOnly _data As TextureData

        ''' <summary>
        ''' The repository builds the data from this same texture, so Data always describes Texture.
        ''' </summary>
        Public Sub New(package As IPackageAdapter, texture As ITexture2DAdapter, data As TextureData)
            Me.Package = package
            Me.Texture = texture
            _data = data
        End Sub

        Public ReadOnly Property Package As IPackageAdapter Implements IReadOnlyTextureInstance.Package
        Public ReadOnly Property Texture As ITexture2DAdapter Implements IReadOnlyTextureInstance.Texture

        Public ReadOnly Property Id As String Implements IReadOnlyTextureInstance.Id
            Get
                ' The id is read from the texture, and the repository groups instances by it
                ' without regard to case.
                Return Texture.Id
            End Get
        End Property

        Public ReadOnly Property Data As ITextureData Implements IReadOnlyTextureInstance.Data
            Get
                Return _data
            End Get
        End Property

        Public ReadOnly Property StorageName As String
            Get
                ' TextureDefinition.GetStorageName reads this for the reference instance of a
                ' definition.
                Return _data.StorageName
            End Get
        End Property

    End Class
End Namespace
