Namespace Repositories
    ''' <summary>
    ''' One definition of a texture id: the first instance of it found, its reference.
    ''' </summary>
    Friend NotInheritable Class TextureDefinition
        Implements IReadOnlyTextureDefinition

        ''' <summary>
        ''' This is the first instance that IdentifiedTexture.AddInstance adds for its key, and
        ''' later instances with the same key are not kept.
        ''' </summary>
        Private ReadOnly _reference As TextureInstance

        Public Sub New(reference As TextureInstance)
            _reference = reference
        End Sub

        Public ReadOnly Property Id As String Implements IReadOnlyTextureDefinition.Id
            Get
                ' The id, storage name and reference all come from this one instance.
                Return _reference.Id
            End Get
        End Property

        Public ReadOnly Property Reference As IReadOnlyTextureInstance Implements IReadOnlyTextureDefinition.Reference
            Get
                Return _reference
            End Get
        End Property

        Public Function GetStorageName() As String Implements IReadOnlyTextureDefinition.GetStorageName
            ' This is the reference's storage only, and other instances that share this definition
            ' may store their data elsewhere.
            Return _reference.StorageName
        End Function

    End Class
End Namespace
