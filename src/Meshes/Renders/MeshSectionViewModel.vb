' Holds one mesh section's geometry and diffuse texture as WPF 3D collections and exposes them to
' bindings, with display toggles that hide or rebuild parts of them. After construction,
' InitVertices and InitTextures fill the collections on a worker thread and store factory
' delegates. Each toggle setter re-invokes the matching factory, which reads the current flag or
' index field, and raises change notifications for every property derived from it. Y is negated
' for both positions and normals so the two stay consistent.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Media3D
Imports UPK.Explorer.Meshes.Renders
Imports UPK.Explorer.Utils
Imports UPK.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.Images
Imports UPK.Utils.ExternalStorages

Namespace Meshes.Renders

    Public Class MeshSectionViewModel
        Inherits ViewModelBase


#Region "Struct and used object"
        Private ReadOnly _meshSection As IMeshSectionAdapter
        ''' <summary>
        ''' Fixed at construction: True only when the section has a material reference and that
        ''' reference reports IsNull; a missing reference counts as not null.
        ''' </summary>
        Private ReadOnly _isNullMaterial As Boolean
        Private _positions As Point3DCollection
        Private _triangleIndices As Int32Collection
        Private _textureCoordinates As PointCollection
        ''' <summary>
        ''' The three factories are set by InitVertices and InitTextures and are Nothing until then,
        ''' so a toggle setter called earlier only records its new value without rebuilding or
        ''' notifying the dependent collection.
        ''' </summary>
        Private _textureCoordinatesFactory As Func(Of PointCollection)
        Private _normalsFactory As Func(Of Vector3DCollection)
        Private _normals As Vector3DCollection
        Private _texture As BitmapImage
        Private _showTextures As Boolean
        Private _showAlphaChannel As Boolean
        Private _showNormals As Boolean
        Private _showNullMaterials As Boolean
        Private _uvIndex As Integer
        Private _textureFactory As Func(Of BitmapImage)
        ''' <summary>
        ''' Applied to Y of both positions and normals, flipping the vertical axis of the source
        ''' data.
        ''' </summary>
        Private Shared ReadOnly _yMultiplier As Integer = -1

#End Region

        Sub New(meshSection As IMeshSectionAdapter, externalStorageResolver As IExternalStorageResolver, center As Point3D, scale As Single)
            MyBase.New()

            If meshSection Is Nothing Then
                Throw New ArgumentNullException(NameOf(meshSection))
            End If

            _meshSection = meshSection
            _isNullMaterial = meshSection.MaterialReference IsNot Nothing AndAlso meshSection.MaterialReference.IsNull
        End Sub

        Public ReadOnly Property Positions As Point3DCollection
            Get
                ' A null-material section returns Nothing here unless ShowNullMaterials is on, so
                ' its bound geometry renders empty.
                Return If(_showNullMaterials OrElse Not _isNullMaterial, _positions, Nothing)
            End Get
        End Property

        Public ReadOnly Property TriangleIndices As Int32Collection
            Get
                Return If(_showNullMaterials OrElse Not _isNullMaterial, _triangleIndices, Nothing)
            End Get
        End Property

        Public ReadOnly Property Normals As Vector3DCollection
            Get
                ' Nothing whenever ShowNormals was off at the last factory call, because the
                ' factory itself checks the flag.
                Return _normals
            End Get
        End Property

        Public ReadOnly Property TextureCoordinates As PointCollection
            Get
                ' Coordinates are withheld whenever the texture is, so hiding the texture drops
                ' both.
                Return If(Me.Texture Is Nothing, Nothing, _textureCoordinates)
            End Get
        End Property

        Public ReadOnly Property Texture As BitmapImage
            Get
                Return If(Me.ShowTextures, _texture, Nothing)
            End Get
        End Property

        Public ReadOnly Property SolidBrush As Color
            Get
                ' White fills untextured geometry; while a texture is shown the solid colour
                ' becomes transparent so it doesn't cover the image.
                Return If(Me.Texture Is Nothing, Colors.White, Colors.Transparent)
            End Get
        End Property

        Public Property ShowTextures As Boolean
            Get
                Return _showTextures
            End Get
            Set(ByVal value As Boolean)
                If value <> _showTextures Then
                    _showTextures = value

                    OnPropertyChanged(NameOf(Me.ShowTextures))
                    ' Texture, TextureCoordinates and SolidBrush are all derived from this flag,
                    ' so each needs its own notification; the stored texture is kept, not rebuilt.
                    OnPropertyChanged(NameOf(Me.Texture))
                    OnPropertyChanged(NameOf(Me.TextureCoordinates))
                    OnPropertyChanged(NameOf(Me.SolidBrush))
                End If
            End Set
        End Property

        Public Property ShowNullMaterials As Boolean
            Get
                Return _showNullMaterials
            End Get
            Set(ByVal value As Boolean)
                If value <> _showNullMaterials Then
                    _showNullMaterials = value

                    OnPropertyChanged(NameOf(Me.ShowNullMaterials))
                    ' Positions and TriangleIndices are computed from this flag on each read, so
                    ' bindings must be told to re-read them.
                    OnPropertyChanged(NameOf(Me.Positions))
                    OnPropertyChanged(NameOf(Me.TriangleIndices))
                End If
            End Set
        End Property

        Public Property ShowAlphaChannel As Boolean
            Get
                Return _showAlphaChannel
            End Get
            Set(ByVal value As Boolean)
                If value <> _showAlphaChannel Then
                    _showAlphaChannel = value

                    If _textureFactory IsNot Nothing Then
                        ' The factory reads _showAlphaChannel, so the field is assigned before
                        ' this call; fallback resource images ignore the flag but are still
                        ' reloaded.
                        _texture = _textureFactory.Invoke()

                        OnPropertyChanged(NameOf(Me.Texture))
                    End If

                    OnPropertyChanged(NameOf(Me.ShowAlphaChannel))
                End If
            End Set
        End Property

        Public Property ShowNormals As Boolean
            Get
                Return _showNormals
            End Get
            Set(ByVal value As Boolean)
                If value <> _showNormals Then
                    _showNormals = value

                    If _normalsFactory IsNot Nothing Then
                        ' The factory returns Nothing when the flag is now off, which clears the
                        ' displayed normals.
                        _normals = _normalsFactory.Invoke()

                        OnPropertyChanged(NameOf(Me.Normals))
                    End If

                    OnPropertyChanged(NameOf(Me.ShowNormals))
                End If
            End Set
        End Property

        Public Property UVIndex As Integer
            Get
                Return _uvIndex
            End Get
            Set(ByVal value As Integer)
                If value <> _uvIndex Then
                    _uvIndex = value

                    If _textureCoordinatesFactory IsNot Nothing Then
                        ' The factory reads the new _uvIndex, which is why the field is assigned
                        ' first.
                        _textureCoordinates = _textureCoordinatesFactory.Invoke()

                        OnPropertyChanged(NameOf(Me.TextureCoordinates))
                    End If

                    OnPropertyChanged(NameOf(Me.UVIndex))
                End If
            End Set
        End Property

        Public ReadOnly Property IsNullMaterial As Boolean
            Get
                Return _isNullMaterial
            End Get
        End Property

        Private Shared Function CreatePos(pos As FVector, center As Point3D, scale As Single) As Point3D
            ' Scales first, then subtracts the center, so the center must already be in scaled
            ' units; e.g. pos (2, 3, 4), scale 0.5, center (1, 0, 1) gives (0, -1.5, 1).
            Dim x As Double = pos.X * scale - center.X
            Dim y As Double = _yMultiplier * pos.Y * scale - center.Y
            Dim z As Double = pos.Z * scale - center.Z

            Return New Point3D(x, y, z)
        End Function

        Public Async Function InitVertices(center As Point3D, scale As Single) As Task
            Dim vertexPositions As IEnumerable(Of Point3D) = Nothing
            Dim indices As IEnumerable(Of Integer) = Nothing

            ' Reading the section and converting vertices runs off the calling thread; the WPF
            ' collections themselves are built only after the await returns.
            Await Task.Run(Sub()
                               vertexPositions = _meshSection.Positions.Select(Function(x) CreatePos(x, center, scale)).ToArray()
                               indices = _meshSection.TriangleIndices.ToArray()

                               ' Stored rather than run here so ShowNormals can rebuild later;
                               ' unlike positions, normals are not scaled or offset, only
                               ' Y-flipped.
                               _normalsFactory =
                                    Function() As Vector3DCollection
                                        Return If(_showNormals, New Vector3DCollection(_meshSection.Normals.Select(Function(x) New Vector3D(CType(x.X, Double), CType(_yMultiplier * x.Y, Double), CType(x.Z, Double))).ToArray()), Nothing)
                                    End Function
                           End Sub)

            _positions = New Point3DCollection(vertexPositions)
            _triangleIndices = New Int32Collection(indices)
            ' Uses the current _showNormals, so normals stay Nothing unless the flag was already
            ' on.
            _normals = _normalsFactory.Invoke()

            OnPropertyChanged(NameOf(Me.Positions))
            OnPropertyChanged(NameOf(Me.TriangleIndices))
            OnPropertyChanged(NameOf(Me.Normals))
        End Function

        Public Async Function InitTextures(externalStorageResolver As IExternalStorageResolver) As Task
            'get the image
            Dim mipmap As IMipmapAdapter = Nothing
            Dim imageData As Byte() = Nothing

            Await Task.Run(Sub()
                               'uvs are not UV sections, uvs are definible to Mesh.
                               _textureCoordinatesFactory =
                                    Function() As PointCollection
                                        ' UVs come from the set chosen by the current _uvIndex and
                                        ' are copied as is, without the Y flip applied to
                                        ' positions.
                                        Return New PointCollection(_meshSection.GetUVs(_uvIndex).Select(Function(x) New Point(CType(x.U, Double), CType(x.V, Double))).ToArray())
                                    End Function

                               If _meshSection.DiffuseMaterial IsNot Nothing Then
                                   ' Only the first resolved mip is read; if none resolves,
                                   ' imageData stays Nothing and a fallback image is chosen below.
                                   mipmap = _meshSection.DiffuseMaterial.GetFirstResolvedMip(externalStorageResolver)

                                   If mipmap IsNot Nothing Then
                                       imageData = mipmap.GetImageData(externalStorageResolver, False).Data
                                   End If
                               End If
                           End Sub)

            _textureCoordinates = _textureCoordinatesFactory.Invoke()

            If imageData Is Nothing Then
                ' With no image data, in Development mode a missing material reference or an
                ' undefined diffuse reference gives the error image and an External reference
                ' gives the import image; every other case, including any case outside Development
                ' mode, gives the default image.
                If (_meshSection.MaterialReference Is Nothing OrElse _meshSection.DiffuseReferenceType = ReferenceType.NotDefine) AndAlso Workspace.Mode = Mode.Development Then
                    _textureFactory =
                        Function() As BitmapImage
                            Return New BitmapImage(New Uri("pack://application:,,,/Ressources/ErrorTexture.png"))
                        End Function

                ElseIf _meshSection.DiffuseReferenceType = ReferenceType.External AndAlso Workspace.Mode = Mode.Development Then
                    _textureFactory =
                        Function() As BitmapImage
                            Return New BitmapImage(New Uri("pack://application:,,,/Ressources/ImportTexture.png"))
                        End Function

                Else
                    _textureFactory =
                        Function() As BitmapImage
                            Return New BitmapImage(New Uri("pack://application:,,,/Ressources/DefaultTexture.png"))
                        End Function

                End If

            Else
                _textureFactory =
                    Function() As BitmapImage
                        ' Decodes the raw mip bytes using the material's pixel format and encoding
                        ' profile; the closure reads _showAlphaChannel at each call, which is how
                        ' the ShowAlphaChannel setter changes the result.
                        Return TextureConverter.GetBitmap(
                                            CType(mipmap, IMipmap).SizeX, CType(mipmap, IMipmap).SizeY,
                                            mipmap.LastMipSizeX, mipmap.LastMipSizeY,
                                            mipmap.SubMipIndex,
                                            _meshSection.DiffuseMaterial.PixelFormat,
                                            _meshSection.DiffuseMaterial.EncodingProfile,
                                            imageData, False, _showAlphaChannel)
                    End Function
            End If

            ' The notifications cover everything derived from the texture, though Texture still
            ' returns Nothing while ShowTextures is off.
            _texture = _textureFactory.Invoke()

            OnPropertyChanged(NameOf(Me.Texture))
            OnPropertyChanged(NameOf(Me.TextureCoordinates))
            OnPropertyChanged(NameOf(Me.SolidBrush))
        End Function

    End Class

End Namespace
