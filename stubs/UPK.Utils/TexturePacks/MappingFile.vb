' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Xml.Linq
Imports UPK.Utils.Adapters.Updaters
Imports UPK.Utils.GameProfiles

Namespace TexturePacks
    ''' <summary>
    ''' One mip of a texture in a TFC of a texture pack.
    ''' </summary>
    Public Structure FTextureMipEntry

        Public Sub New(sizeX As UInteger, sizeY As UInteger, offset As Integer, size As Integer)
            Me.SizeX = sizeX
            Me.SizeY = sizeY
            Me.Offset = offset
            Me.Size = size
        End Sub

        Public ReadOnly Property SizeX As UInteger
        Public ReadOnly Property SizeY As UInteger
        Public ReadOnly Property Offset As Integer
        Public ReadOnly Property Size As Integer
    End Structure

    ''' <summary>
    ''' What a texture pack's mapping file gives for one texture: the TFC that holds its new mips.
    ''' </summary>
    Public NotInheritable Class FTextureEntry

        Public Sub New(textureId As String, tfcName As String, pixelFormatName As String, mipmaps As IReadOnlyList(Of FTextureMipEntry))
            If textureId Is Nothing Then Throw New ArgumentNullException(NameOf(textureId))
            If tfcName Is Nothing Then Throw New ArgumentNullException(NameOf(tfcName))
            If mipmaps Is Nothing Then Throw New ArgumentNullException(NameOf(mipmaps))
            Me.TextureId = textureId
            Me.TFCName = tfcName
            Me.PixelFormatName = pixelFormatName
            Me.Mipmaps = mipmaps
        End Sub

        Public ReadOnly Property TextureId As String
        Public ReadOnly Property TFCName As String
        ''' <summary>The texture's Format property, as PF_DXT1.</summary>
        Public ReadOnly Property PixelFormatName As String
        Public ReadOnly Property Mipmaps As IReadOnlyList(Of FTextureMipEntry)
    End Class

    ''' <summary>
    ''' The mapping file of a texture pack, in the layout of README.md ("Texture packs").
    ''' </summary>
    Public NotInheritable Class MappingFile

        Public Const CurrentVersion As Integer = 1

        Private ReadOnly _path As String
        Private ReadOnly _entries As List(Of FTextureEntry)

        Public Sub New(path As String, entries As List(Of FTextureEntry), version As Integer)
            If path Is Nothing Then Throw New ArgumentNullException(NameOf(path))
            If entries Is Nothing Then Throw New ArgumentNullException(NameOf(entries))
            CheckVersion(version)
            _path = path
            _entries = entries
        End Sub

        ''' <summary>NotSupportedException for a version other than CurrentVersion.</summary>
        Friend Shared Sub CheckVersion(version As Integer)
            If version <> CurrentVersion Then Throw New NotSupportedException($"Mapping file version {version} is not supported.")
        End Sub

        Public Sub Write()
            Using writer As New BinaryWriter(New FileStream(_path, FileMode.Create, FileAccess.Write))
                writer.Write(CurrentVersion)
                writer.Write(_entries.Count)
                For Each entry In _entries
                    PackageUpdater.WriteFString(writer, entry.TextureId)
                    PackageUpdater.WriteFString(writer, entry.TFCName)
                    PackageUpdater.WriteFString(writer, If(entry.PixelFormatName, ""))
                    writer.Write(entry.Mipmaps.Count)
                    For Each mip In entry.Mipmaps
                        writer.Write(CInt(mip.SizeX))
                        writer.Write(CInt(mip.SizeY))
                        writer.Write(mip.Offset)
                        writer.Write(mip.Size)
                    Next
                Next
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' Writes the game profile stub of a texture pack.
    ''' </summary>
    Public NotInheritable Class GamePatchFactory

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Writes a game profile (the form of README.md) into directory, which is created when
        ''' missing: the display name, platform and EnableCustomTFCs flag of the component's game, so
        ''' that the pack names the game it is made for.
        ''' </summary>
        Public Shared Sub CreateGamePatchStub(directory As DirectoryInfo, gameComponent As IGameComponent)
            If directory Is Nothing Then Throw New ArgumentNullException(NameOf(directory))
            If gameComponent Is Nothing Then Throw New ArgumentNullException(NameOf(gameComponent))

            directory.Create()
            Dim game = gameComponent.Game
            Dim profile As New XElement("GameProfile", New XAttribute("DisplayName", game.DisplayName), New XAttribute("Platform", game.Platform))
            If game.EnableCustomTFCs Then profile.Add(New XAttribute("Flags", "EnableCustomTFCs"))
            profile.Save(Path.Combine(directory.FullName, GameProfileReader.ProfileFileName))
        End Sub

    End Class
End Namespace
