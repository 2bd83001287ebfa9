Namespace Reports
''' <summary>
''' Outcome of one package scan; every value but OK and Ignored names the phase that failed.
''' </summary>
Public Enum ParsingStatus
    OK
    Ignored
    NotSupported
    ApplicationError
    PackageHeaderParsingError
    TextureParsingError
    MaterialParsingError
    MaterialInstanceConstantParsingError
    StaticMeshParsingError
    SkeletalMeshParsingError
End Enum
End Namespace
