Namespace Repositories
    ''' <summary>
    ''' One texture of an id as a list shows it: through its reference instance, the first found.
    ''' </summary>
    Public Interface IReadOnlyTextureDefinition
        ReadOnly Property Id As String
        ReadOnly Property Reference As IReadOnlyTextureInstance
        ''' <summary>Where the reference's data lies: a TFC name or one of the UConstants storage names.</summary>
        Function GetStorageName() As String
    End Interface
End Namespace
