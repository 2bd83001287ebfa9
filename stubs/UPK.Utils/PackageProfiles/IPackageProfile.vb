' Stands in for the maker's UPK.Utils library.
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Packages

Namespace PackageProfiles
    ''' <summary>
    ''' What object readers need to know about a package: its summary and the platform its header
    ''' was read for.
    ''' </summary>
    Public Interface IPackageProfile
        ReadOnly Property Summary As PackageSummary
        ReadOnly Property Platform As Platforms
        ReadOnly Property Mesh As MeshProfile
    End Interface

    Friend NotInheritable Class PackageProfile
        Implements IPackageProfile

        Public Sub New(summary As PackageSummary, platform As Platforms)
            If summary Is Nothing Then Throw New ArgumentNullException(NameOf(summary))
            Me.Summary = summary
            Me.Platform = platform
        End Sub

        Public ReadOnly Property Summary As PackageSummary Implements IPackageProfile.Summary
        Public ReadOnly Property Platform As Platforms Implements IPackageProfile.Platform
        Public ReadOnly Property Mesh As New MeshProfile(New ObjectProfile(True), New ObjectProfile(True)) Implements IPackageProfile.Mesh
    End Class
End Namespace
