' Stands in for the maker's UPK.Utils library.
Imports UPK.Utils.Compressions

Namespace Packages
    ''' <summary>
    ''' What the start of a file tells about a package: its versions. The layout has no fully
    ''' compressed form, so an id always shows CompressionFlag None and IsFullyCompressed False;
    ''' compressed chunks show up only when the header is read.
    ''' </summary>
    Public Class PackageId

        Friend Sub New(fileVersion As UShort, licenseeVersion As UShort, Optional platform As GameProfiles.Platforms = GameProfiles.Platforms.Unknown)
            Me.FileVersion = fileVersion
            Me.LicenseeVersion = licenseeVersion
            Me.Platform = platform
        End Sub

        Public ReadOnly Property FileVersion As UShort
        Public ReadOnly Property LicenseeVersion As UShort
        ''' <summary>The platform the header was read for; Unknown when only the file's start was read.</summary>
        Public ReadOnly Property Platform As GameProfiles.Platforms

        Public ReadOnly Property CompressionFlag As CompressionFlag
            Get
                Return CompressionFlag.None
            End Get
        End Property

        Public ReadOnly Property IsFullyCompressed As Boolean
            Get
                Return False
            End Get
        End Property

    End Class
End Namespace
