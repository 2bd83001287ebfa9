' Presents one texture mipmap for viewing: its image size, stored data size, storage name, support
' or error state and, in development mode, a checksum and data source. One constructor takes a mip
' read from a DDS file, the other a package mipmap together with its texture, image data and
' storage details. GetImage decodes the raw bytes into a bitmap, and GetDDSData wraps them as a
' DDS file. The full-resolution and alpha options are shared by every instance, so Load compares
' the shared full-resolution flag with the mode the last bitmap was built in.
Imports System.Windows.Media.Imaging
Imports UPK.Explorer.Images
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core

Namespace MipMaps
  Public Class MainViewModel
    Inherits MainViewModelBase

    ''' <summary>
    ''' Builds from a DDS file mip, whose nominal and data sizes are equal and which uses the
    ''' default PC encoding profile. StorageName is never set here, so HasStorage is False.
    ''' </summary>
    Public Sub New(mip As Global.UPK.Utils.Images.IDDSFileMip, pixelFormat As UPixelFormat, isSingleMipMap As Boolean, showMD5 As Boolean)
      If mip Is Nothing Then
        Throw New InvalidOperationException("mip")
      End If

      _sizeX = mip.SizeX
      _sizeY = mip.SizeY
      _lastMipSizeX = mip.SizeX
      _lastMipSizeY = mip.SizeY
      _subMipIndex = 0
      _dataSizeX = mip.SizeX
      _dataSizeY = mip.SizeY
      _imageData = mip.RawImageData
      If showMD5 AndAlso Utils.Workspace.Mode = Utils.Mode.Development Then
        _ShowMD5 = True
        _MD5 = Global.UPK.Utils.MD5.GetChecksumHexString(mip.RawImageData)
      End If
      _pixelFormat = pixelFormat
      _hasAlphaChannel = UPixelFormatUtils.GetHasAlphaChannel(_pixelFormat)
      _isSingleMipMap = isSingleMipMap
      _encodingProfile = Global.UPK.Utils.PackageProfiles.TextureEncodingProfile.CreateDefaultPC()
      IsSupported = True
      IsEmpty = False
    End Sub

    Public Sub New(texture As ITexture2DAdapter, tfcName As String, resolver As Global.UPK.Utils.ExternalStorages.IExternalStorageResolver, value As IMipmapAdapter, imageData As IMipmapImageData, isSingleMipMap As Boolean, showMD5 As Boolean)
      If texture Is Nothing Then
        Throw New ArgumentNullException("texture")
      End If
      If value Is Nothing Then
        Throw New ArgumentNullException("value")
      End If
      _sizeX = value.SizeX
      _sizeY = value.SizeY
      _lastMipSizeX = value.LastMipSizeX
      _lastMipSizeY = value.LastMipSizeY
      _subMipIndex = value.SubMipIndex
      _dataSizeX = _sizeX
      _dataSizeY = _sizeY
      ' Only in development mode, for PC textures with loaded data, is the data size taken from
      ' the pixel format's converter, so DataSizeX and DataSizeY can differ from SizeX and SizeY;
      ' in every other case they equal them.
      If Utils.Workspace.Mode = Utils.Mode.Development Then
        If imageData.Data IsNot Nothing AndAlso texture.EncodingProfile.Platform = Global.UPK.Utils.GameProfiles.Platforms.PC Then
          Dim dataSizeXy = Global.UPK.Utils.Images.Converters.PixelFormatInfo.Create(texture.PixelFormat).CreateConverter(texture.EncodingProfile).GetDataSizeXY(_sizeX, _sizeY, imageData.Data)
          _dataSizeX = dataSizeXy.X
          _dataSizeY = dataSizeXy.Y
          _ShowDataSizeXY = True
        End If
      Else
        ' Outside development mode, building a view model this way turns the shared
        ' full-resolution flag off for every instance.
        _showFullResData = False
      End If
      _imageData = imageData.Data
      _pixelFormat = texture.PixelFormat
      _hasAlphaChannel = UPixelFormatUtils.GetHasAlphaChannel(_pixelFormat)
      _isSingleMipMap = isSingleMipMap
      IsSupported = True
      ' The status checks are ordered, and only the first match applies. An empty mip that is not
      ' a submip is reported as empty with no message even if loading also failed. A cache-stored
      ' mip of a split texture stays supported before the size check can reject it.
      If value.IsEmpty AndAlso Not value.IsSubmip Then
        IsEmpty = True
        IsSupported = False
        ErrorMessage = Nothing
      ElseIf imageData.HasLoadingError Then
        IsSupported = False
        ErrorMessage = imageData.LoadingErrorMessage
      ElseIf value.StorageType = BulkDataStorageType.TextureFileCache AndAlso texture.StorageType = Global.UPK.Utils.Adapters.Objects.Textures.StorageType.SplitTextures Then
        ' Do not process this as Error
        '   Reason: 
        '     Unknown case or special case
        '     It can also be a bug of splitted textures from additional mods
        '     Better that the user sees what is there in the package file
        IsSupported = True
        IsEmpty = False
      ElseIf Not value.IsSupportedSize Then
        IsSupported = False
        IsEmpty = False
        ErrorMessage = String.Format("Unsupported mipmap size {0}x{1}. No further mipmaps loaded", value.SizeX, value.SizeY)
      End If
      ' Storage name steps: start with the local name, replace it with tfcName for cache storage,
      ' append the compression flag in parentheses, and finally replace all of it with the submip
      ' name, which drops that suffix.
      _storageName = Global.UPK.Utils.UConstants.LocalStorageName
      If value.StorageType = BulkDataStorageType.TextureFileCache Then _storageName = tfcName
      If value.CompressionFlag <> Global.UPK.Utils.Compressions.CompressionFlag.None Then _storageName &= $" ({value.CompressionFlag})"
      If value.IsSubmip Then _storageName = Global.UPK.Utils.UConstants.SubmipStorageName
      ' This runs after the status chain, so these two formats are unsupported whatever the chain
      ' decided, while ErrorMessage keeps the value set above.
      If texture.PixelFormat = UPixelFormat.R32_Float OrElse texture.PixelFormat = UPixelFormat.Unknown Then
        IsSupported = False
      End If
      If Utils.Workspace.Mode = Utils.Mode.Development Then
        If showMD5 Then
          _ShowMD5 = True
          _MD5 = value.GetImageDataChecksum(resolver, False)
        End If
        _ShowSource = True
        _Source = value.ByteBulkData.ToString()
      End If
      _encodingProfile = texture.EncodingProfile
    End Sub

    ''' <summary>
    ''' Shared by every instance, so toggling alpha display in one view model changes it for all of
    ''' them.
    ''' </summary>
    Private Shared _showAlphaChannel As Boolean = True
    Private ReadOnly _sizeX As UInteger
    Private ReadOnly _sizeY As UInteger
    Private ReadOnly _lastMipSizeX As UInteger
    Private ReadOnly _lastMipSizeY As UInteger
    Private ReadOnly _subMipIndex As Integer
    Private ReadOnly _dataSizeX As UInteger
    Private ReadOnly _dataSizeY As UInteger
    Private ReadOnly _pixelFormat As UPixelFormat
    Private ReadOnly _hasAlphaChannel As Boolean
    Private ReadOnly _encodingProfile As Global.UPK.Utils.PackageProfiles.ITextureEncodingProfile
    Private ReadOnly _hasCode As String
    Private ReadOnly _isSingleMipMap As Boolean
    Private ReadOnly _hasError As Boolean
    Private ReadOnly _storageName As String
    ''' <summary>
    ''' Also shared; each instance records in _isFullResDataLoaded which mode its own last bitmap
    ''' used.
    ''' </summary>
    Private Shared _showFullResData As Boolean
    Private _isFullResDataLoaded As Boolean
    Private _imageData As Byte()

    Public ReadOnly Property SizeX As UInteger
      Get
        Return _sizeX
      End Get
    End Property

    Public ReadOnly Property SizeY As UInteger
      Get
        Return _sizeY
      End Get
    End Property

    Public ReadOnly Property DataSizeX As UInteger
      Get
        Return _dataSizeX
      End Get
    End Property

    Public ReadOnly Property DataSizeY As UInteger
      Get
        Return _dataSizeY
      End Get
    End Property

    Public ReadOnly Property IsSingleMipMap As Boolean
      Get
        Return _isSingleMipMap
      End Get
    End Property

    Public ReadOnly Property StorageName As String
      Get
        Return _storageName
      End Get
    End Property

    Public ReadOnly Property HasStorage As Boolean
      Get
        Return Not String.IsNullOrEmpty(_storageName)
      End Get
    End Property
    Public ReadOnly Property ShowMD5 As Boolean

    Public ReadOnly Property MD5 As String
    Public ReadOnly Property ShowDataSizeXY As Boolean

    Public ReadOnly Property ShowSource As Boolean

    Public ReadOnly Property Source As String

    Public Property ShowFullResData As Boolean
      Get
        Return _showFullResData
      End Get
      Set(value As Boolean)
        If value <> _showFullResData Then
          _showFullResData = value
          Reload()

          OnPropertyChanged(NameOf(ShowFullResData))
        End If
      End Set
    End Property

    Public Property ShowAlphaChannel As Boolean
      Get
        Return MainViewModel._showAlphaChannel
      End Get
      Set(value As Boolean)
        If value <> MainViewModel._showAlphaChannel Then
          MainViewModel._showAlphaChannel = value
          Reload()

          OnPropertyChanged(NameOf(ShowAlphaChannel))
        End If
      End Set
    End Property

    Public ReadOnly Property HasAlphaChannel As Boolean
      Get
        Return _hasAlphaChannel
      End Get
    End Property

    ''' <summary>
    ''' Reloads when the bitmap was built in a different full-resolution mode from the one the
    ''' shared flag now asks for, for example after another instance turned the flag on; otherwise
    ''' it loads the image as it is.
    ''' </summary>
    Public Sub Load()
      If _isFullResDataLoaded <> _showFullResData Then
        Reload()
      Else
        LoadImage()
      End If
    End Sub

    ''' <summary>
    ''' Releasing the bytes first makes later GetImage and GetDDSData calls return Nothing.
    ''' </summary>
    Protected Overrides Sub OnDispose()
      _imageData = Nothing
      MyBase.OnDispose()
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no data; otherwise it decodes with the current shared options
    ''' and records the full-resolution mode used, which Load compares against.
    ''' </summary>
    Protected Overrides Function GetImage() As BitmapImage
      Dim mImage As BitmapImage = Nothing
      If _imageData IsNot Nothing Then
        mImage = Utils.TextureConverter.GetBitmap(_sizeX, _sizeY, _lastMipSizeX, _lastMipSizeY, _subMipIndex, _pixelFormat, _encodingProfile, _imageData, _showFullResData, _showAlphaChannel)
        _isFullResDataLoaded = _showFullResData
      End If
      Return mImage
    End Function

    ''' <summary>
    ''' R32_Float data is never wrapped as DDS; the result is Nothing then, and also when there is
    ''' no data.
    ''' </summary>
    Private Function GetDDSData() As Byte()
      Dim mData As Byte() = Nothing
      If _imageData IsNot Nothing AndAlso _pixelFormat <> UPixelFormat.R32_Float Then
        mData = Global.UPK.Utils.Images.DXT.CreateDDS(_sizeX, _sizeY, _pixelFormat, _encodingProfile, _imageData)
      End If
      Return mData
    End Function
  End Class
End Namespace
