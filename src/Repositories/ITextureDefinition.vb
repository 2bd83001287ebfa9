Namespace Repositories
    ''' <summary>
    ''' A definition with every instance of it, one per package.
    ''' </summary>
    Public Interface ITextureDefinition
        Inherits IReadOnlyTextureDefinition

        ReadOnly Property Instances As IEnumerable(Of IReadOnlyTextureInstance)
    End Interface
End Namespace
