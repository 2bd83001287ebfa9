Imports UPK.Explorer.Repositories

Namespace Services
''' <summary>
''' Loads a texture repository once, on first need.
''' </summary>
Public Interface ITextureRepositoryProvider
    ReadOnly Property IsLoaded As Boolean
    ''' <summary>Nothing until Load.</summary>
    ReadOnly Property TextureRepository As ITextureRepository
    ''' <summary>Loads the repository; the result maps each package that could not be read to its error.</summary>
    Function Load() As IDictionary(Of String, String)
End Interface
End Namespace
