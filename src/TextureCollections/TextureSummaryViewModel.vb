Imports System
Imports UPK.Explorer.Repositories
Imports UPK.Explorer.Textures
Imports UPK.Explorer.Utils
Imports UPK.Presentation
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace TextureCollections
    ''' <summary>
    ''' Summary row for one texture definition, exposing the values used for filtering plus a DDS
    ''' export.
    ''' </summary>
    Public Class TextureSummaryViewModel
        Inherits ViewModelBase
        Implements IFilteredTexture

        ''' <summary>
        ''' Id, TFC and GameComponent read ReadOnly fields that OnDispose never clears, so these
        ''' three keep returning their values after the row is disposed.
        ''' </summary>
        Private ReadOnly _id As String
        ''' <summary>
        ''' Definition, texture and texture data are left writable only so OnDispose can clear them.
        ''' </summary>
        Private _definition As IReadOnlyTextureDefinition
        Private ReadOnly _gameComponent As IGameComponent
        ''' <summary>
        ''' _texture and _textureData are taken from definition.Reference once in the constructor,
        ''' and the properties below read these captured objects rather than going back through the
        ''' definition.
        ''' </summary>
        Private _texture As ITexture2DAdapter
        Private _textureData As ITextureData
        Private ReadOnly _tfc As String
        Private _exporter As TextureExporter

        ''' <summary>
        ''' Both arguments are required, and a null one throws ArgumentNullException before any
        ''' field is assigned.
        ''' </summary>
        Public Sub New(definition As IReadOnlyTextureDefinition, gameComponent As IGameComponent)
            If (definition Is Nothing) Then
                Throw New ArgumentNullException(NameOf(definition))
            End If

            If (gameComponent Is Nothing) Then
                Throw New ArgumentNullException(NameOf(gameComponent))
            End If

            _id = definition.Id
            _definition = definition
            _texture = definition.Reference.Texture
            _gameComponent = gameComponent
            _textureData = definition.Reference.Data
            ' GetStorageName runs once here; TFC returns this stored result.
            _tfc = definition.GetStorageName()
            ' The exporter is built from the same Reference and game component as this row, and
            ' this row subscribes to it and detaches from it in OnDispose.
            _exporter = New TextureExporter(definition.Reference, gameComponent)

            ' CanExport changes after an export, so the Exported event drives its change
            ' notification. OnDispose removes this handler.
            AddHandler _exporter.Exported, AddressOf OnExported
        End Sub

        Public ReadOnly Property Id As String Implements IFilteredTexture.Id
            Get
                Return _id
            End Get
        End Property

        ''' <summary>
        ''' This property and the filter properties up to TextureType are not cached: each read asks
        ''' the captured texture data or texture again, while Id and TFC return strings fixed at
        ''' construction.
        ''' </summary>
        Public ReadOnly Property IsMissingStorage As Boolean Implements IFilteredTexture.IsMissingStorage
            Get
                Return _textureData.IsMissingTFC
            End Get
        End Property

        Public ReadOnly Property IsMainGame As Boolean Implements IFilteredTexture.IsMainGame
            Get
                Return _textureData.IsMainGame
            End Get
        End Property

        Public ReadOnly Property PixelFormat As UPixelFormat Implements IFilteredTexture.PixelFormat
            Get
                Return _texture.PixelFormat
            End Get
        End Property

        Public ReadOnly Property PixelFormatName As String Implements IFilteredTexture.PixelFormatName
            Get
                Return _texture.PixelFormatName
            End Get
        End Property

        Public ReadOnly Property TextureType As TextureType Implements IFilteredTexture.TextureType
            Get
                Return _textureData.TextureType
            End Get
        End Property

        Public ReadOnly Property TFC As String Implements IFilteredTexture.TFC
            Get
                Return _tfc
            End Get
        End Property

        ''' <summary>
        ''' CanExport is read live from the exporter on each get, and the only change notification
        ''' for it is the one raised by OnExported.
        ''' </summary>
        Public ReadOnly Property CanExport As Boolean
            Get
                Return _exporter.CanExport
            End Get
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                Return _textureData.HasError
            End Get
        End Property

        Public ReadOnly Property HasWarning As Boolean
            Get
                Return _textureData.HasWarning
            End Get
        End Property

        Public ReadOnly Property IsSupported As Boolean
            Get
                Return _textureData.IsSupported
            End Get
        End Property

        ''' <summary>
        ''' Definition, GameComponent and Exporter return the same objects held by this row, so
        ''' Definition and Exporter give Nothing after disposal while GameComponent still returns
        ''' its object.
        ''' </summary>
        Public ReadOnly Property Definition As IReadOnlyTextureDefinition
            Get
                Return _definition
            End Get
        End Property

        Public ReadOnly Property GameComponent As IGameComponent
            Get
                Return _gameComponent
            End Get
        End Property

        Public ReadOnly Property Exporter As TextureExporter
            Get
                Return _exporter
            End Get
        End Property

        ''' <summary>
        ''' Must not be called after disposal, which sets _exporter to Nothing.
        ''' </summary>
        Public Sub ExportDDS(resolver As IExternalStorageResolver)
            _exporter.ExportDDS(resolver)
        End Sub

        Protected Overrides Sub OnDispose()
            ' The check makes a second dispose skip RemoveHandler, since _exporter is already
            ' Nothing by then, and the later Nothing assignments simply repeat.
            If (_exporter IsNot Nothing) Then
                ' Unsubscribing stops the exporter from holding this row or raising notifications
                ' on it after disposal.
                RemoveHandler _exporter.Exported, AddressOf OnExported

                _exporter = Nothing
            End If

            ' Releasing these references means every property that reads them fails once the row
            ' is disposed.
            _textureData = Nothing
            _texture = Nothing
            _definition = Nothing

            ' The base disposal runs only after this row's own references have been released.
            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' Sender and event arguments are ignored, and only CanExport is announced as changed after
        ''' an export.
        ''' </summary>
        Private Sub OnExported(sender As Object, e As EventArgs)
            OnPropertyChanged(NameOf(CanExport))
        End Sub
    End Class
End Namespace
