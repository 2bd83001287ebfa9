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
        ReadOnly Property Material As ObjectProfile
        ReadOnly Property MaterialInstanceConstant As ObjectProfile
        ''' <summary>The versions and the platform.</summary>
        ReadOnly Property Id As PackageId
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
        Public ReadOnly Property Material As New ObjectProfile(True) Implements IPackageProfile.Material
        Public ReadOnly Property MaterialInstanceConstant As New ObjectProfile(True) Implements IPackageProfile.MaterialInstanceConstant

        Public ReadOnly Property Id As PackageId Implements IPackageProfile.Id
            Get
                Return New PackageId(Summary.FileVersion, Summary.LicenseeVersion, Platform)
            End Get
        End Property
    End Class
End Namespace
