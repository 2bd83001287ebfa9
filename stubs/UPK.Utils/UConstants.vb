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

    Private Sub New()
    End Sub

End Class
