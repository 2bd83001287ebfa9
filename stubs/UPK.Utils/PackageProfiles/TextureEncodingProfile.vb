' Stands in for the maker's UPK.Utils library.
Imports UPK.Utils.GameProfiles

Namespace PackageProfiles
    ''' <summary>
    ''' How a platform lays out texture data. The plain layout stores every platform's data as on
    ''' PC, so only the platform itself is known.
    ''' </summary>
    Public Interface ITextureEncodingProfile
        ReadOnly Property Platform As Platforms
    End Interface

    Public NotInheritable Class TextureEncodingProfile
        Implements ITextureEncodingProfile

        Public Sub New(platform As Platforms)
            Me.Platform = platform
        End Sub

        Public ReadOnly Property Platform As Platforms Implements ITextureEncodingProfile.Platform

        ''' <summary>The profile of data that comes from a DDS file.</summary>
        Public Shared Function CreateDefaultPC() As ITextureEncodingProfile
            Return New TextureEncodingProfile(Platforms.PC)
        End Function
    End Class
End Namespace
