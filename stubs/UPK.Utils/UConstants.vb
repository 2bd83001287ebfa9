' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic

''' <summary>
''' Shared texts and engine class names.
''' </summary>
Public NotInheritable Class UConstants

    Public Const ExcludedFileMessage As String = "The game profile excludes this file."

    Public Const Texture2D As String = "Texture2D"
    Public Const Material As String = "Material"
    Public Const MaterialInstanceConstant As String = "MaterialInstanceConstant"
    Public Const StaticMesh As String = "StaticMesh"
    Public Shared ReadOnly Property SkeletalMeshClasses As IReadOnlyCollection(Of String) = {"SkeletalMesh"}

    ' The classes' default objects (Default__ and the class name), which have no data of their own to show.
    Public Const DefaultTexture2DGroupPath As String = "Default__Texture2D"
    Public Const DefaultStaticMeshGroupPath As String = "Default__StaticMesh"
    Public Shared ReadOnly Property DefaultSkeletalMeshGroupPaths As IReadOnlyCollection(Of String) = {"Default__SkeletalMesh"}
    Public Const DefaultMaterialGroupPath As String = "Default__Material"
    Public Const DefaultMaterialInstanceConstantGroupPath As String = "Default__MaterialInstanceConstant"

    ' Where a texture's data lies, shown in place of a TFC name.
    Public Const LocalStorageName As String = "Local"
    Public Const LocalSeparateDataStorageName As String = "Local (separate data)"
    Public Const LocalCompressedStorageName As String = "Local (compressed)"
    Public Const LocalStorageAsExternalPackageName As String = "Local (external package)"
    Public Const NoMipmapStorageName As String = "No mipmap"
    Public Const EmptyMipmapStorageName As String = "Empty mipmaps"
    Public Const MipmapErrorStorageName As String = "Mipmap error"
    Public Const SubmipStorageName As String = "Submip"

    ' Texture packs: the TFC files and the mapping file.
    Public Const TFCExtension As String = ".tfc"
    Public Const TFCMappingExtension As String = ".tpf"

    Private Sub New()
    End Sub

End Class
