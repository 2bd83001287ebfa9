' Lists the mesh's unique material references as MaterialViewModel items, tracks which one is
' selected, and reports failures while building the list through ErrorMessage instead of throwing.
' Only selected materials are initialized, first the initial pick and then each new selection,
' while disposal passes on to every material.
Imports UPK.Explorer.Meshes.UVs
Imports UPK.Explorer.Utils
Imports UPK.Presentation
Imports UPK.Utils.Adapters.Objects.Meshes

Namespace Meshes.UVs

    Public Class MainViewModel
        Inherits ViewModelBase

        Private _selectedMaterial As MaterialViewModel
        Private _Materials As IEnumerable(Of MaterialViewModel)
        Private _ErrorMessage As String

        Sub New(value As IMeshAdapter)
            MyBase.New()

            If value Is Nothing Then
                Throw New ArgumentNullException(NameOf(value))
            End If

            ' Any exception from reading references or creating items is caught, leaving the
            ' message in ErrorMessage and possibly Materials as Nothing; only a null mesh throws.
            Try
                Dim materialList = New List(Of MaterialViewModel)()
                Dim refs = value.GetUniqueMaterialReferences()

                For Each x In refs
                    materialList.Add(New MaterialViewModel(x, value))
                Next

                _Materials = materialList
                _selectedMaterial = materialList.FirstOrDefault()

                If _selectedMaterial IsNot Nothing Then
                    ' Started without awaiting, so the constructor returns before initialization
                    ' finishes.
                    _selectedMaterial.InitializeAsync()
                End If

            Catch ex As Exception
                _ErrorMessage = ex.Message

            End Try
        End Sub

        Public ReadOnly Property Materials As IEnumerable(Of MaterialViewModel)
            Get
                Return _Materials
            End Get
        End Property

        Public Property SelectedMaterial As MaterialViewModel
            Get
                Return _selectedMaterial
            End Get
            Set(ByVal value As MaterialViewModel)
                ' Reselecting the same instance does nothing, so its initialization isn't started
                ' again.
                If Not ReferenceEquals(value, _selectedMaterial) Then
                    _selectedMaterial = value

                    If _selectedMaterial IsNot Nothing Then
                        _selectedMaterial.InitializeAsync()
                    End If

                    OnPropertyChanged(NameOf(Me.SelectedMaterial))
                End If
            End Set
        End Property

        Public ReadOnly Property IsSingleMaterial As Boolean
            Get
                ' Zero materials, or none read, also counts as single.
                Return If(Me.Materials?.Count(), 0) <= 1
            End Get
        End Property

        Public ReadOnly Property ErrorMessage As String
            Get
                Return _ErrorMessage
            End Get
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                ' True only when the constructor caught an exception carrying a non-empty message.
                Return Not String.IsNullOrEmpty(Me.ErrorMessage)
            End Get
        End Property

        Protected Overrides Sub OnDispose()
            If Me.Materials IsNot Nothing Then
                ' Disposes each material, not just the selected one, before the base cleanup runs.
                Me.Materials.ToList().ForEach(Sub(x) x.Dispose())
            End If

            MyBase.OnDispose()
        End Sub

    End Class

End Namespace
