Namespace TextureCollections
    ''' <summary>
    ''' How a filter is shown: plain, as textures in error, or as textures that cannot be exported.
    ''' </summary>
    Public Enum FilterType
        [Default]
        Errors
        NotSupported
    End Enum
End Namespace
