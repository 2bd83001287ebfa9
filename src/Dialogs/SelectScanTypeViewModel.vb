' Dialog model offering five package scan types as display labels and turning the chosen label
' into a ScanPackageType. The labels are kept in fields so that the bound list and GetValue
' compare against the same strings. SelectedScanType starts at "Textures" and raises change
' notification only when the value actually changes.
Imports System.Collections.Generic
Imports System.Linq
Imports UPK.Presentation.Dialogs

Namespace Dialogs
Public Class SelectScanTypeViewModel
    Inherits CancellableDialogViewModelBase

    Private ReadOnly _textures As String
    Private ReadOnly _materials As String
    Private ReadOnly _materialInstanceConstants As String
    Private ReadOnly _staticMeshes As String
    Private ReadOnly _skeletalMeshes As String
    Private ReadOnly _scanTypes As List(Of String)
    Private _selectedScanType As String
    Public Sub New()
        _textures = "Textures"
        _materials = "Materials"
        _materialInstanceConstants = "Material instance constants"
        _staticMeshes = "Static meshes"
        _skeletalMeshes = "Skeletal meshes"

        _scanTypes = New List(Of String)

        ' The order of these Add calls sets the order shown in the list; GetValue does not depend
        ' on it.
        _scanTypes.Add(_textures)
        _scanTypes.Add(_materials)
        _scanTypes.Add(_materialInstanceConstants)
        _scanTypes.Add(_staticMeshes)
        _scanTypes.Add(_skeletalMeshes)

        _selectedScanType = _scanTypes.First()
    End Sub

    Public ReadOnly Property ScanTypes As IEnumerable(Of String)
        Get
            Return _scanTypes
        End Get
    End Property

    Public Property SelectedScanType As String
        Get
            Return _selectedScanType
        End Get
        Set(value As String)
            If value = _selectedScanType Then Return

            _selectedScanType = value
            OnPropertyChanged(NameOf(SelectedScanType))
        End Set
    End Property

    ''' <summary>
    ''' Tests skeletal meshes, static meshes, materials and material instance constants in turn. Any
    ''' other selection, "Textures" included, maps to Textures. For example, "Static meshes" returns
    ''' StaticMeshes.
    ''' </summary>
    Public Function GetValue() As ScanPackageType
        If _selectedScanType = _skeletalMeshes Then
            Return ScanPackageType.SkeletalMeshes
        ElseIf _selectedScanType = _staticMeshes Then
            Return ScanPackageType.StaticMeshes
        ElseIf _selectedScanType = _materials Then
            Return ScanPackageType.Materials
        ElseIf _selectedScanType = _materialInstanceConstants Then
            Return ScanPackageType.MaterialInstanceConstants
        End If

        Return ScanPackageType.Textures
    End Function

    Protected Overrides Function OpenCommandCanExecute() As Boolean
        ' Open requires a non-null selection, which the default "Textures" already provides.
        Return _selectedScanType IsNot Nothing
    End Function
End Class

End Namespace
