Imports UPK.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes

Namespace Meshes.UVs

    ''' <summary>
    ''' One material of a mesh with the UV sets of the first LOD's sections that use it, one wireframe
    ''' per set. The sets are built on the first InitializeAsync.
    ''' </summary>
    Public Class MaterialViewModel
        Inherits ViewModelBase

        Private ReadOnly _materialReference As IObjectReferenceAdapter
        Private ReadOnly _mesh As IMeshAdapter
        Private _UVSets As IEnumerable(Of UVSetViewModel)
        Private _selectedUVSet As UVSetViewModel
        Private _ErrorMessage As String

        Sub New(materialReference As IObjectReferenceAdapter, mesh As IMeshAdapter)
            If materialReference Is Nothing Then
                Throw New ArgumentNullException(NameOf(materialReference))
            End If
            If mesh Is Nothing Then
                Throw New ArgumentNullException(NameOf(mesh))
            End If

            _materialReference = materialReference
            _mesh = mesh
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _materialReference.ToString()
            End Get
        End Property

        Public ReadOnly Property UVSets As IEnumerable(Of UVSetViewModel)
            Get
                Return _UVSets
            End Get
        End Property

        Public Property SelectedUVSet As UVSetViewModel
            Get
                Return _selectedUVSet
            End Get
            Set(value As UVSetViewModel)
                If Not ReferenceEquals(value, _selectedUVSet) Then
                    _selectedUVSet = value
                    OnPropertyChanged(NameOf(SelectedUVSet))
                End If
            End Set
        End Property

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

        ''' <summary>
        ''' The sections are looked up off the calling thread; the UV set view models, which build
        ''' WPF geometry, are created after the Await on the calling context. A failure is kept as
        ''' ErrorMessage.
        ''' </summary>
        Public Async Function InitializeAsync() As Task
            If _UVSets IsNot Nothing Then Return

            Try
                Dim lod = Await Task.Run(Function() _mesh.GetLODs().FirstOrDefault())
                Dim sections = If(lod Is Nothing, Array.Empty(Of IMeshSectionAdapter)(),
                                  lod.GetMeshSections().Where(Function(x) x.MaterialReference.Value.Index = _materialReference.Value.Index).ToArray())
                _UVSets = Enumerable.Range(0, If(lod?.UVSetCount, 0)).Select(Function(x) New UVSetViewModel(x, sections)).ToArray()
                _selectedUVSet = _UVSets.FirstOrDefault()
            Catch ex As Exception
                _ErrorMessage = ex.Message
            End Try

            OnPropertyChanged(NameOf(UVSets))
            OnPropertyChanged(NameOf(SelectedUVSet))
            OnPropertyChanged(NameOf(ErrorMessage))
            OnPropertyChanged(NameOf(HasError))
        End Function

        Protected Overrides Sub OnDispose()
            If _UVSets IsNot Nothing Then
                _UVSets.ToList().ForEach(Sub(x) x.Dispose())
            End If

            MyBase.OnDispose()
        End Sub

    End Class

End Namespace
