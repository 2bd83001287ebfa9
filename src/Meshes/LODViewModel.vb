' Presents one level of detail of a mesh in a WPF 3D viewer, with statistics, display toggles,
' camera state and FBX export. The constructor reads the LOD's positions, normalizes them so the
' largest extent is 1 around a computed center, and wraps each mesh section in a
' MeshSectionViewModel. InitializeAsync must then be awaited to load section vertices and
' textures; it sets IsLoaded, which drives the lighting colors and enables export. Display flags,
' the up-axis choice and the axis geometry are Shared, so they carry over between instances.
' UpdateAxes derives camera, light and transform from the orientation and the normalized range,
' and ZoomView and RotateView adjust that state afterwards.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Media3D
Imports UPK.Explorer.Meshes.Renders
Imports UPK.Explorer.Utils
Imports UPK.Explorer.Services
Imports UPK.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Objects.Meshes.DiffuseMaterialResolvers
Imports UPK.Utils.Adapters.Objects.Meshes.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.FBX
Imports System.Linq
Imports System.Threading.Tasks
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports UPK.Utils.GameProfiles

Namespace Meshes
    Public Class LODViewModel
        Inherits ViewModelBase

#Region "Constructor(s)"

        ''' <summary>
        ''' Argument checks cover mesh, value, externalStorageResolver and materials; gameComponent
        ''' may be Nothing.
        ''' </summary>
        Public Sub New(ByVal mesh As IMeshAdapter, ByVal value As IMeshLODAdapter, ByVal materials As IEnumerable(Of ResolvingResult), ByVal externalStorageResolver As IExternalStorageResolver, ByVal gameComponent As IGameComponent)
            If mesh Is Nothing Then
                Throw New ArgumentNullException(NameOf(mesh))
            End If
            If value Is Nothing Then
                Throw New ArgumentNullException(NameOf(value))
            End If
            If externalStorageResolver Is Nothing Then
                Throw New ArgumentNullException(NameOf(externalStorageResolver))
            End If
            If materials Is Nothing Then
                Throw New ArgumentNullException(NameOf(materials))
            End If
            _externalStorageResolver = externalStorageResolver
            _gameComponent = gameComponent
            _value = value
            _mesh = mesh
            ' Casting -1 gives VertexType a value no real type has, and it keeps that value if the
            ' LOD is empty or reading fails.
            _VertexType = CType(-1, VertexType)
            ' A failure while reading the LOD is not rethrown. It lands in ErrorMessage, and every
            ' field after the failing step keeps its default, _meshSections included.
            Try
                Dim vertices As IEnumerable(Of FVector) = value.GetPositions()
                ' With no vertices, this whole block is skipped: _meshSections stays Nothing and
                ' _range stays 0, so UpdateAxes places the camera at the origin with a far plane
                ' of 0.
                If vertices.Any() Then
                    Dim xBounds As Boundaries = GetBoundaries(vertices, Function(x As FVector) x.X)
                    ' Y is negated, so the Y bounds and the Y coordinate of Center are computed in
                    ' flipped-Y space.
                    Dim yBounds As Boundaries = GetBoundaries(vertices, Function(x As FVector) -1 * x.Y)
                    Dim zBounds As Boundaries = GetBoundaries(vertices, Function(x As FVector) x.Z)
                    ' The scale makes the largest extent 1; extents of 200, 50 and 100 give
                    ' maxSize 200 and _scale 0.005. If every vertex coincides, maxSize is 0, and
                    ' Single division gives infinity rather than an exception.
                    Dim maxSize As Single = GetMaxSize(xBounds, yBounds, zBounds)
                    _scale = 1 / maxSize
                    xBounds.Rescale(_scale)
                    yBounds.Rescale(_scale)
                    zBounds.Rescale(_scale)
                    ' After rescaling by 1/maxSize, the largest extent is 1 by construction.
                    maxSize = 1
                    ' Center is in scaled units, and each section receives it together with
                    ' _scale.
                    _Center = New Point3D(xBounds.Center, yBounds.Center, zBounds.Center)
                    ' The sections start from the current Shared flags and UV index. ToArray
                    ' evaluates the Select once, so later setters change these same instances
                    ' instead of ones re-created on each enumeration.
                    _meshSections = value.GetMeshSections().[Select](Of MeshSectionViewModel)(Function(x As IMeshSectionAdapter) New MeshSectionViewModel(x, externalStorageResolver, _Center, _scale) With {
                        .ShowTextures = _showTextures,
                        .ShowAlphaChannel = _showAlphaChannel,
                        .ShowNormals = _showNormals,
                        .ShowNullMaterials = _showNullMaterials,
                        .UVIndex = _uvIndex
                    }).ToArray()
                    ' A range of three times the unit extent places the camera 3 units from the
                    ' origin; UpdateAxes doubles it to a far plane of 6.
                    _range = maxSize * 3
                    _VertexCount = vertices.Count()
                    ' Triangle indices come in threes, so 36 indices give 12 faces.
                    _FaceCount = value.GetTriangleIndices().Count() \ 3
                    _VertexType = value.VertexType
                    _UVType = value.UVType
                    _NormalType = value.NormalType
                    _MeshSectionsCount = _meshSections.Count()
                    _HasNullMaterials = _meshSections.Any(Function(x) x.IsNullMaterial)
                    Dim uvSetList As List(Of LODUVIndexViewModel) = New List(Of LODUVIndexViewModel)()
                    ' Each UV set gets a selector with a getter and a setter. When the LOD has no
                    ' UV sets, the list is empty.
                    For uvSetIndex As Integer = 0 To value.UVSetCount - 1
                        uvSetList.Add(New LODUVIndexViewModel(uvSetIndex,
                                                            Function() _uvIndex,
                                                            Sub(index As Integer)
                                                                ' Selecting a set updates the instance index, pushes
                                                                ' it to every section, and then refreshes all
                                                                ' selectors, because the selected index changed for
                                                                ' each of them.
                                                                _uvIndex = index
                                                                If _meshSections IsNot Nothing Then
                                                                    _meshSections.ToList().ForEach(Sub(x) x.UVIndex = index)
                                                                End If
                                                                ' UVSets is assigned only after this loop, but the
                                                                ' callback runs later, when the property is already
                                                                ' set.
                                                                UVSets.ToList().ForEach(Sub(x) x.Refresh())
                                                            End Sub))
                    Next
                    _UVSets = uvSetList
                    _HasBinormals = value.HasBinormals
                    _UVSetCount = value.UVSetCount
                    _HasVertexColor = value.HasVertexColors
                    _HasEdges = value.HasEdges
                    _EdgeCount = value.EdgeCount

                End If

            Catch ex As Exception
                ' The private setter also raises HasError, and that disables the export command.
                ErrorMessage = ex.Message
            End Try
            ' Detail information is shown only when the workspace runs in development mode.
            _ShowDetailInfo = Workspace.Mode = Mode.Development
            ' The command is created outside the Try, so it exists even when reading failed; its
            ' CanExecute keeps it disabled in that case.
            ExportFBXCommand = New AsyncRelayCommand(AddressOf ExportFBXCommandExecuteAsync, AddressOf ExportFBXCommandCanExectute)
            ' On a new instance _currentIsYUpValue is Nothing, so this call always applies the
            ' orientation, using the _range computed above.
            UpdateAxes()
        End Sub

#End Region

#Region "Properties"

        Public Property ExportFBXCommand As ICommand
        Public ReadOnly Property VertexType As VertexType
        Public ReadOnly Property UVType As UVType
        Public ReadOnly Property NormalType As NormalType
        Public ReadOnly Property ShowDetailInfo As Boolean

        ' Private member(s)

        Private ReadOnly _gameComponent As IGameComponent
        ''' <summary>
        ''' New Integer is 0, so the first UV set starts selected in every instance.
        ''' </summary>
        Private _uvIndex As Integer = New Integer
        Private ReadOnly _value As IMeshLODAdapter
        Private ReadOnly _mesh As IMeshAdapter
        Public ReadOnly Property UVSets As IEnumerable(Of LODUVIndexViewModel)
        Public ReadOnly Property UVSetCount As Integer
        Public ReadOnly Property HasBinormals As Boolean
        Public ReadOnly Property MeshSectionsCount As Integer
        Public ReadOnly Property HasEdges As Boolean
        Public ReadOnly Property EdgeCount As Integer
        Public ReadOnly Property HasVertexColor As Boolean
        Public ReadOnly Property HasNullMaterials As Boolean
        ''' <summary>
        ''' Z-up is the inverse of the Shared _isYUp, so setting it changes the orientation stored
        ''' for every instance. Only this instance recomputes at once; any other instance recomputes
        ''' on its next UpdateAxes call, because its remembered orientation then differs.
        ''' </summary>
        Public Property IsZUp As Boolean
            Get
                Return Not _isYUp
            End Get
            Set
                If IsZUp <> Value Then
                    _isYUp = Not Value
                    OnPropertyChanged("IsZUp")
                    OnPropertyChanged("IsYUp")
                    UpdateAxes()
                End If
            End Set
        End Property

        Public Property IsYUp As Boolean
            Get
                Return _isYUp
            End Get
            Set
                If Value <> _isYUp Then
                    _isYUp = Value
                    OnPropertyChanged("IsYUp")
                    OnPropertyChanged("IsZUp")
                    UpdateAxes()
                End If
            End Set
        End Property

        ''' <summary>
        ''' UpdateAxes replaces the group, and that discards every rotation RotateView added to it.
        ''' </summary>
        Public Property Transform As Transform3DGroup
            Get
                Return _transformGroup
            End Get
            Private Set
                If Not ReferenceEquals(Value, _transformGroup) Then
                    _transformGroup = Value
                    OnPropertyChanged("Transform")
                End If
            End Set
        End Property

        Public Property UpDirection As Vector3D
            Get
                Return _upDirection
            End Get
            Private Set
                ' Vector3D is a structure, so each side is boxed separately and ReferenceEquals
                ' returns False; the notification is raised on every assignment.
                If Not ReferenceEquals(Value, _upDirection) Then
                    _upDirection = Value
                    OnPropertyChanged("UpDirection")
                End If
            End Set
        End Property

        Public Property LightDirection As Vector3D
            Get
                Return _lightDirection
            End Get
            Private Set
                If Not ReferenceEquals(Value, _lightDirection) Then
                    _lightDirection = Value
                    OnPropertyChanged("LightDirection")
                End If
            End Set
        End Property


        ''' <summary>
        ''' The flag is Shared and is pushed to all sections. Both lighting colors depend on it, so
        ''' their notifications are raised too.
        ''' </summary>
        Public Property ShowTextures As Boolean
            Get
                Return _showTextures
            End Get
            Set
                If Value <> _showTextures Then
                    _showTextures = Value
                    If _meshSections IsNot Nothing Then
                        _meshSections.ToList().ForEach(Sub(x) x.ShowTextures = Value)
                    End If
                    OnPropertyChanged("ShowTextures")
                    OnPropertyChanged("AddtionalDirectionLightColor")
                    OnPropertyChanged("AmbiantLight")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The Shared flag is pushed to every existing section on change.
        ''' </summary>
        Public Property ShowAlphaChannel As Boolean
            Get
                Return _showAlphaChannel
            End Get
            Set
                If Value <> _showAlphaChannel Then
                    _showAlphaChannel = Value
                    If _meshSections IsNot Nothing Then
                        _meshSections.ToList().ForEach(Sub(x) x.ShowAlphaChannel = Value)
                    End If
                    OnPropertyChanged("ShowAlphaChannel")
                End If
            End Set
        End Property

        Public Property ShowNormals As Boolean
            Get
                Return _showNormals
            End Get
            Set
                If Value <> _showNormals Then
                    _showNormals = Value
                    If _meshSections IsNot Nothing Then
                        ' At this point _showNormals already equals Value.
                        _meshSections.ToList().ForEach(Sub(x) x.ShowNormals = _showNormals)
                    End If
                End If
                ' This notification sits outside the If, so it is raised on every set, even when
                ' the value is unchanged.
                OnPropertyChanged("ShowNormals")
            End Set
        End Property

        ''' <summary>
        ''' The Shared flag is pushed to every existing section on change.
        ''' </summary>
        Public Property ShowNullMaterials As Boolean
            Get
                Return _showNullMaterials
            End Get
            Set
                If Value <> _showNullMaterials Then
                    _showNullMaterials = Value
                    If _meshSections IsNot Nothing Then
                        _meshSections.ToList().ForEach(Sub(x) x.ShowNullMaterials = Value)
                    End If
                    OnPropertyChanged("ShowNullMaterials")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The axis position collections return Nothing while axes are hidden, so toggling this
        ''' flag must re-raise all of them.
        ''' </summary>
        Public Property ShowAxes As Boolean
            Get
                Return _showAxes
            End Get
            Set
                If Value <> _showAxes Then
                    _showAxes = Value
                    OnPropertyChanged("ShowAxes")
                    OnPropertyChanged("XAxisPositions")
                    OnPropertyChanged("YAxisPositions")
                    OnPropertyChanged("ZAxisPositions")
                    OnPropertyChanged("AxisTriangleIndices")
                End If
            End Set
        End Property

        Public ReadOnly Property MeshSections As IEnumerable(Of MeshSectionViewModel)
            Get
                Return _meshSections
            End Get
        End Property

        Public ReadOnly Property Center As Point3D

        Public Property CameraPosition As Point3D
            Get
                Return _cameraPosition
            End Get
            Set
                ' Point3D is a structure, so ReferenceEquals on the boxed values is False and
                ' every assignment notifies.
                If Not ReferenceEquals(_cameraPosition, Value) Then
                    _cameraPosition = Value
                    OnPropertyChanged("CameraPosition")
                End If
            End Set
        End Property

        Public Property LookDirection As Vector3D
            Get
                Return _lookDirection
            End Get
            Set
                If Not ReferenceEquals(_lookDirection, Value) Then
                    _lookDirection = Value
                    OnPropertyChanged("LookDirection")
                End If
            End Set
        End Property


        ''' <summary>
        ''' The far plane is set to twice the range by UpdateAxes and scaled by ZoomView.
        ''' </summary>
        Public Property FarPlaneDistance As Double
            Get
                Return _farPlaneDistance
            End Get
            Private Set
                If _farPlaneDistance <> Value Then
                    _farPlaneDistance = Value
                    OnPropertyChanged("FarPlaneDistance")
                End If
            End Set
        End Property


        Public ReadOnly Property VertexCount As Integer
        Public ReadOnly Property FaceCount As Integer

        Public Property ErrorMessage As String
            Get
                Return _errorMessage
            End Get
            Private Set
                ' VB string comparison treats Nothing and "" as equal, so changing between them
                ' raises no notification.
                If Value <> _errorMessage Then
                    _errorMessage = Value
                    OnPropertyChanged("ErrorMessage")
                    OnPropertyChanged("HasError")
                End If
            End Set
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                ' Any non-empty message counts as an error, whether it came from the constructor
                ' or from InitializeAsync.
                Return Not String.IsNullOrEmpty(ErrorMessage)
            End Get
        End Property

        Private ReadOnly Property Busyness As IBusynessService
            Get
                ' The busyness service is looked up through the locator on every access rather
                ' than cached.
                Return ServiceLocator.Instance.GetService(Of IBusynessService)()
            End Get
        End Property

        ' Private member(s)

        Private ReadOnly _externalStorageResolver As IExternalStorageResolver

        ''' <summary>
        ''' Guards the one-time loading in InitializeAsync; it is set even when loading fails, so a
        ''' failed load is not retried.
        ''' </summary>
        Private _isInitialized As Boolean
        ''' <summary>
        ''' Shared, so all instances read and write the same orientation.
        ''' </summary>
        Private Shared _isYUp As Boolean
        ''' <summary>
        ''' The orientation this instance last applied in UpdateAxes; Nothing until the first call.
        ''' </summary>
        Private _currentIsYUpValue As Boolean?
        Private _farPlaneDistance As Double
        Private _transformGroup As Transform3DGroup
        Private _upDirection As Vector3D
        Private _lightDirection As Vector3D
        Private ReadOnly _meshSections As IEnumerable(Of MeshSectionViewModel)
        Private ReadOnly _scale As Single
        Private _cameraPosition As Point3D
        Private _lookDirection As Vector3D
        Private _range As Double
        Private _errorMessage As String
        Private _isLoaded As Boolean

        ''' <summary>
        ''' Axis geometry is built lazily, at most once per process, and reused by every instance.
        ''' </summary>
        Private Shared _xAxisPositions As Point3DCollection
        Private Shared _yAxisPositions As Point3DCollection
        Private Shared _zAxisPositions As Point3DCollection
        Private Shared _axisTriangleIndices As Int32Collection

        ''' <summary>
        ''' These Shared flags start at these defaults; each new instance inherits whatever value
        ''' was last set.
        ''' </summary>
        Private Shared _showTextures As Boolean = True
        Private Shared _showAlphaChannel As Boolean = False
        Private Shared _showNormals As Boolean = True
        Private Shared _showNullMaterials As Boolean = False
        Private Shared _showAxes As Boolean = False

#End Region


#Region "Public method(s)"

        ''' <summary>
        ''' The shared display flags are copied to the sections on every call, even after
        ''' initialization, because another instance may have changed them meanwhile. A LOD with no
        ''' vertices, or whose reading failed, has no sections and nothing to initialize.
        ''' </summary>
        Public Async Function InitializeAsync() As Task
            If _meshSections Is Nothing Then Return
            For Each section As MeshSectionViewModel In _meshSections
                section.ShowAlphaChannel = _showAlphaChannel
                section.ShowTextures = _showTextures
                section.ShowNormals = _showNormals
                section.ShowNullMaterials = _showNullMaterials
            Next
            If _isInitialized Then
                Return
            End If
            ' Vertices for all sections are loaded before any textures. An exception from any
            ' section stops the rest, records ErrorMessage and leaves IsLoaded False.
            Try
                For Each section As MeshSectionViewModel In _meshSections
                    Await section.InitVertices(Center, _scale)
                Next
                For Each section As MeshSectionViewModel In _meshSections
                    Await section.InitTextures(_externalStorageResolver)
                Next
                IsLoaded = True
            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try
            _isInitialized = True
        End Function

        ''' <summary>
        ''' The camera is scaled about the origin by 1 + ratio. A ratio of 0.1 moves (0,0,3) to
        ''' (0,0,3.3) and the far plane from 6 to 6.6; a negative ratio moves closer, and -1 puts
        ''' the camera at the origin.
        ''' </summary>
        Public Sub ZoomView(ByVal ratio As Decimal)
            CameraPosition = New Point3D(CameraPosition.X + CameraPosition.X * CDbl(ratio), CameraPosition.Y + CameraPosition.Y * CDbl(ratio), CameraPosition.Z + CameraPosition.Z * CDbl(ratio))
            FarPlaneDistance += FarPlaneDistance * CDbl(ratio)
            OnPropertyChanged("FarPlaneDistance")
        End Sub

        ''' <summary>
        ''' Angles are in radians. The rotation axis lies in the plane of X and the current up axis,
        ''' and axisAngle 0 gives the X axis.
        ''' </summary>
        Public Sub RotateView(ByVal axisAngle As Double, ByVal rotationAngle As Double)
            Dim rotationAxis As Vector3D = New Vector3D()
            Dim rotation As QuaternionRotation3D
            If IsZUp Then
                ' The factor 4 only lengthens the axis vector; the Quaternion constructor
                ' normalizes it, so the direction alone matters.
                rotationAxis = New Vector3D(System.Math.Cos(axisAngle) * 4, 0, System.Math.Sin(axisAngle) * 4)
            Else
                rotationAxis = New Vector3D(System.Math.Cos(axisAngle) * 4, System.Math.Sin(axisAngle) * 4, 0)
            End If
            ' Quaternion takes degrees, so a rotationAngle of π/2 becomes 90.
            rotation = New QuaternionRotation3D(New Quaternion(rotationAxis, rotationAngle * 180 / System.Math.PI))
            ' Rotations accumulate as children of the current group until UpdateAxes replaces it.
            Me._transformGroup.Children.Add(New RotateTransform3D(rotation))
        End Sub


#End Region

#Region "Protected method(s)"


        ''' <summary>
        ''' UV selectors and sections are disposed before the base class runs its own disposal.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            If UVSets IsNot Nothing Then
                UVSets.ToList().ForEach(Sub(x) x.Dispose())
            End If
            If _meshSections IsNot Nothing Then
                _meshSections.ToList().ForEach(Sub(x) x.Dispose())
            End If
            MyBase.OnDispose()
        End Sub

#End Region

#Region "Private method(s)"

        ''' <summary>
        ''' The points are enumerated twice, once for the minimum and once for the maximum. Min
        ''' throws on an empty sequence, which is why the constructor checks Any first.
        ''' </summary>
        Private Function GetBoundaries(ByVal points As IEnumerable(Of FVector), ByVal valueSelector As Func(Of FVector, Single)) As Boundaries
            Dim min As Single = points.Min(valueSelector)
            Dim max As Single = points.Max(valueSelector)
            Return New Boundaries(min, max)

        End Function


        ''' <summary>
        ''' Returns the largest of the three extents, the value the constructor normalizes to 1.
        ''' </summary>
        Private Function GetMaxSize(ByVal boundX As Boundaries, ByVal boundY As Boundaries, ByVal boundZ As Boundaries) As Single
            Dim maxSizeUV As Single = Math.Max(boundX.Size, boundY.Size)
            Return Math.Max(boundZ.Size, maxSizeUV)
        End Function


        ''' <summary>
        ''' Returns early when this instance already shows the current orientation, so zoom and
        ''' rotations survive redundant calls.
        ''' </summary>
        Public Sub UpdateAxes()
            If _currentIsYUpValue.HasValue AndAlso _currentIsYUpValue.Value = _isYUp Then
                Return
            End If
            ' With range 3 and Y up, the camera sits at (0,0,3) looking (0,0,-3) toward the
            ' origin. With Z up, it sits at (0,-3,0) looking along +Y.
            If _isYUp Then
                UpDirection = New Vector3D(0, 1, 0)
                LightDirection = New Vector3D(-1, -1, -1)
                CameraPosition = New Point3D(0, 0, _range)
                LookDirection = New Vector3D(0, 0, -1 * _range)
            Else
                UpDirection = New Vector3D(0, 0, 1)
                LightDirection = New Vector3D(1, 1, -1)
                CameraPosition = New Point3D(0, -1 * _range, 0)
                LookDirection = New Vector3D(0, 1 * _range, 0)

            End If
            ' A fresh group resets every accumulated rotation, and the far plane goes back to
            ' twice the range.
            Transform = New Transform3DGroup()
            FarPlaneDistance = _range * 2
            _currentIsYUpValue = _isYUp
        End Sub

        Private Function ExportFBXCommandCanExectute() As Boolean
            ' Export needs a completed load, an idle busyness service and no recorded error; all
            ' three are read on each query.
            Return _isLoaded AndAlso Not Busyness.IsBusy AndAlso String.IsNullOrEmpty(_errorMessage)
        End Function

        Private Async Function ExportFBXCommandExecuteAsync() As Task
            Try
                Dim extension As String = ".fbx"
                Dim dialog As CommonSaveFileDialog = New CommonSaveFileDialog()
                dialog.Title = "Save FBX"
                ' The default file name comes from the mesh's object id with the .fbx extension.
                dialog.DefaultFileName = _mesh.ObjectId.GetFileName(extension)
                dialog.Filters.Add(New CommonFileDialogFilter("FBX file", extension))
                dialog.DefaultExtension = extension
                ' A cancelled dialog does nothing and never marks the application busy.
                If dialog.ShowDialog() = CommonFileDialogResult.Ok Then
                    Busyness.SetBusyness("Exporting FBX...")
                    ' Writing runs on a thread-pool thread so the UI stays responsive, and the
                    ' texture writer saves bitmaps through TextureConverter.SaveBitmap.
                    Await Task.Run(Sub()
                                       Call New FBXFile().Write(New FileInfo(dialog.FileName), _mesh, _value, New TextureWriter(_value, _externalStorageResolver, AddressOf TextureConverter.SaveBitmap))
                                   End Sub)
                    Busyness.SetIdleness()
                End If
            Catch ex As Exception
                ' Any failure, from the dialog or the write, is shown with its stack trace; the
                ' Finally block still restores idleness.
                MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                Busyness.SetIdleness()
            End Try
        End Function

#End Region


        ''' <summary>
        ''' Both lighting colors depend on this flag, so their notifications are raised along with
        ''' it.
        ''' </summary>
        Public Property IsLoaded As Boolean
            Get
                Return _isLoaded
            End Get
            Set
                If Value <> _isLoaded Then
                    _isLoaded = Value
                    OnPropertyChanged("IsLoaded")
                    OnPropertyChanged("AddtionalDirectionLightColor")
                    OnPropertyChanged("AmbiantLight")

                End If
            End Set
        End Property

        ''' <summary>
        ''' The white directional light is on only while textures are shown and loading has
        ''' completed; otherwise it is black.
        ''' </summary>
        Public ReadOnly Property AddtionalDirectionLightColor As Color
            Get
                If ShowTextures AndAlso IsLoaded Then
                    Return Colors.White
                End If
                Return Colors.Black

            End Get
        End Property

        ''' <summary>
        ''' The dark gray ambient light follows the same rule as the directional light and is
        ''' otherwise black.
        ''' </summary>
        Public ReadOnly Property AmbiantLight As Color
            Get
                If ShowTextures AndAlso IsLoaded Then
                    Return Colors.DarkGray
                End If
                Return Colors.Black

            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing while axes are hidden, so nothing is drawn; the collection is created on
        ''' first use and kept.
        ''' </summary>
        Public ReadOnly Property XAxisPositions As Point3DCollection
            Get
                If Not ShowAxes Then
                    Return Nothing
                End If
                If _xAxisPositions Is Nothing Then
                    _xAxisPositions = AxesFactory.CreateAxisPositions(Axis.X)

                End If
                Return _xAxisPositions
            End Get
        End Property

        Public ReadOnly Property YAxisPositions As Point3DCollection
            Get
                If Not ShowAxes Then
                    Return Nothing
                End If
                If _yAxisPositions Is Nothing Then
                    _yAxisPositions = AxesFactory.CreateAxisPositions(Axis.Y)

                End If
                Return _yAxisPositions
            End Get
        End Property

        Public ReadOnly Property ZAxisPositions As Point3DCollection
            Get
                If Not ShowAxes Then
                    Return Nothing
                End If
                If _zAxisPositions Is Nothing Then
                    _zAxisPositions = AxesFactory.CreateAxisPositions(Axis.Z)

                End If
                Return _zAxisPositions
            End Get
        End Property

        ''' <summary>
        ''' Unlike the positions, the indices are returned whether or not axes are shown.
        ''' </summary>
        Public ReadOnly Property AxisTriangleIndices As Int32Collection
            Get
                If _axisTriangleIndices Is Nothing Then
                    _axisTriangleIndices = AxesFactory.CreateAxisTriangleIndices()

                End If
                Return _axisTriangleIndices
            End Get
        End Property

    End Class


End Namespace
