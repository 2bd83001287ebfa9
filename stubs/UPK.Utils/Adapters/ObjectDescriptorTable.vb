' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic

Namespace Adapters
    ''' <summary>
    ''' The kind of adapter a package adapter makes for an object of some class.
    ''' </summary>
    Public Enum ObjectKind
        Other
        Texture2D
        Material
        MaterialInstanceConstant
        StaticMesh
        SkeletalMesh
    End Enum

    ''' <summary>
    ''' Maps an object's class name to the kind of adapter that reads it.
    ''' </summary>
    Public Class ObjectDescriptorTable

        Private ReadOnly _kinds As New Dictionary(Of String, ObjectKind)(StringComparer.OrdinalIgnoreCase) From {
            {UConstants.Texture2D, ObjectKind.Texture2D},
            {UConstants.Material, ObjectKind.Material},
            {UConstants.MaterialInstanceConstant, ObjectKind.MaterialInstanceConstant},
            {UConstants.StaticMesh, ObjectKind.StaticMesh}
        }

        Public Sub New()
            For Each className In UConstants.SkeletalMeshClasses
                _kinds.Add(className, ObjectKind.SkeletalMesh)
            Next
        End Sub

        ''' <summary>Other for a class the table does not know.</summary>
        Public Function GetKind(className As String) As ObjectKind
            If className Is Nothing Then Throw New ArgumentNullException(NameOf(className))
            Dim kind As ObjectKind
            If _kinds.TryGetValue(className, kind) Then Return kind
            Return ObjectKind.Other
        End Function

    End Class
End Namespace
