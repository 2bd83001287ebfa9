' Builds one LODViewModel per level of detail of a mesh adapter, selects the first one and
' initializes it. It also tracks an error message and flags for whether any LODs exist and whether
' there is exactly one. The constructor starts ReloadAsync without awaiting it, so the properties
' can be empty until it finishes. Each new selection initializes the selected LOD, and disposing
' this object disposes every child.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading.Tasks
Imports UPK.Explorer.Utils
Imports UPK.Presentation
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.GameProfiles

Namespace Meshes
    Public Class LODsViewModel
        Inherits ViewModelBase

        Private ReadOnly _value As IMeshAdapter
        Private ReadOnly _externalStorageResolver As IExternalStorageResolver
        Private ReadOnly _gameComponent As IGameComponent
        Private _selectedLOD As LODViewModel

        ''' <summary>
        ''' gameComponent is not checked for Nothing and is passed to each LODViewModel exactly as
        ''' given.
        ''' </summary>
        Public Sub New(value As IMeshAdapter, externalStorageResolver As IExternalStorageResolver, gameComponent As IGameComponent)
            If (value Is Nothing) Then
                Throw New ArgumentNullException(NameOf(value))
            End If

            If (externalStorageResolver Is Nothing) Then
                Throw New ArgumentNullException(NameOf(externalStorageResolver))
            End If

            _value = value
            _externalStorageResolver = externalStorageResolver
            _gameComponent = gameComponent
            ' The returned task is discarded. Exceptions are caught inside ReloadAsync, and its
            ' results reach bindings only through the change notifications at its end.
            ReloadAsync()
        End Sub

        Private _LODs As IEnumerable(Of LODViewModel)
        Public ReadOnly Property LODs As IEnumerable(Of LODViewModel)
            Get
                Return _LODs
            End Get
        End Property

        Public Property SelectedLOD As LODViewModel
            Get
                Return _selectedLOD
            End Get
            Set(value As LODViewModel)
                ' Because this compares references, selecting the same item again neither
                ' re-initializes it nor raises a notification.
                If Not Object.ReferenceEquals(value, _selectedLOD) Then
                    _selectedLOD = value

                    If _selectedLOD IsNot Nothing Then
                        ' A property setter cannot await, so the task is not awaited and
                        ' initialization continues in the background after the selection.
                        _selectedLOD.InitializeAsync()
                    End If

                    OnPropertyChanged(NameOf(SelectedLOD))
                End If
            End Set
        End Property

        Private _ErrorMessage As String
        Public ReadOnly Property ErrorMessage As String
            Get
                Return _ErrorMessage
            End Get
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                Return Not String.IsNullOrEmpty(ErrorMessage)
            End Get
        End Property

        Private _HasLods As Boolean
        Public ReadOnly Property HasLods As Boolean
            Get
                Return _HasLods
            End Get
        End Property

        Private _IsSingleLODLoaded As Boolean
        Public ReadOnly Property IsSingleLODLoaded As Boolean
            Get
                Return _IsSingleLODLoaded
            End Get
        End Property

        Protected Overrides Sub OnDispose()
            If LODs IsNot Nothing Then
                LODs.ToList().ForEach(Sub(x) x.Dispose())
            End If

            MyBase.OnDispose()
        End Sub

        Public Async Function ReloadAsync() As Task
            ' This is set before the try block, so if GetLODs throws, the flag reads True next to
            ' the error.
            _IsSingleLODLoaded = True
            ' A reload starts without the error of an earlier one.
            _ErrorMessage = Nothing

            Try
                ' The old children are disposed and cleared, with immediate notifications, so
                ' bindings drop them before the new ones are built.
                If LODs IsNot Nothing Then
                    LODs.ToList().ForEach(Sub(x) x.Dispose())

                    _LODs = Nothing
                    _selectedLOD = Nothing

                    OnPropertyChanged(NameOf(LODs))
                    OnPropertyChanged(NameOf(SelectedLOD))
                End If

                Dim currentLODs = _value.GetLODs()

                ' With 3 LODs, IsSingleLODLoaded is False and HasLods is True. With none, both are
                ' False and SelectedLOD stays Nothing.
                _IsSingleLODLoaded = currentLODs.Count() = 1
                _HasLods = currentLODs.Count() > 0

                ' The diffuse materials are fetched once and shared by every LODViewModel built
                ' below.
                Dim diffuseMaterials = _value.GetDiffuseMaterials()

                _LODs = currentLODs.Select(Function(x) New LODViewModel(_value, x, diffuseMaterials, _externalStorageResolver, _gameComponent)).ToArray()
                _selectedLOD = LODs.FirstOrDefault()

                If _selectedLOD IsNot Nothing Then
                    ' Only the first LOD is initialized here. The others are initialized when they
                    ' are chosen through SelectedLOD.
                    Await _selectedLOD.InitializeAsync()
                End If
            Catch ex As Exception
                _ErrorMessage = ex.Message
            End Try

            ' These notifications sit after the try block, so bindings refresh after both success
            ' and failure.
            OnPropertyChanged(NameOf(LODs))
            OnPropertyChanged(NameOf(IsSingleLODLoaded))
            OnPropertyChanged(NameOf(HasLods))
            OnPropertyChanged(NameOf(SelectedLOD))
            OnPropertyChanged(NameOf(ErrorMessage))
            OnPropertyChanged(NameOf(HasError))
        End Function
    End Class
End Namespace
