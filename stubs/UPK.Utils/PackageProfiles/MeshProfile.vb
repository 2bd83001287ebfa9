' Stands in for the maker's UPK.Utils library.
Namespace PackageProfiles
    ''' <summary>
    ''' Which mesh classes can be read in a package. The stand-in reads both in its one plain
    ''' layout, the same for every package version.
    ''' </summary>
    Public NotInheritable Class MeshProfile

        Friend Sub New(staticMesh As ObjectProfile, skeletalMesh As ObjectProfile)
            Me.StaticMesh = staticMesh
            Me.SkeletalMesh = skeletalMesh
        End Sub

        Public ReadOnly Property StaticMesh As ObjectProfile
        Public ReadOnly Property SkeletalMesh As ObjectProfile
    End Class

    ''' <summary>Whether objects of a class can be read in a package.</summary>
    Public NotInheritable Class ObjectProfile

        Friend Sub New(isSupported As Boolean)
            Me.IsSupported = isSupported
        End Sub

        Public ReadOnly Property IsSupported As Boolean
    End Class
End Namespace
