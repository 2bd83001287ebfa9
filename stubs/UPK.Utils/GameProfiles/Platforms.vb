' Stands in for the maker's UPK.Utils library.
Namespace GameProfiles
    ''' <summary>
    ''' The platform a game or package is built for. All stands for every platform at once and is
    ''' never the platform of one game.
    ''' </summary>
    Public Enum Platforms
        Unknown
        PC
        Xbox360
        PS3
        WiiU
        All
    End Enum
End Namespace
