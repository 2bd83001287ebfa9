Namespace Repositories
    ''' <summary>
    ''' One definition of a texture id: its instances, the first of which is the reference.
    ''' </summary>
    Friend NotInheritable Class TextureDefinition
        Implements ITextureDefinition

        Private ReadOnly _reference As TextureInstance
        Private ReadOnly _instances As New List(Of IReadOnlyTextureInstance)

        Public Sub New(reference As TextureInstance)
            _reference = reference
            _instances.Add(reference)
        End Sub

        Public ReadOnly Property Id As String Implements IReadOnlyTextureDefinition.Id
            Get
                Return _reference.Id
            End Get
        End Property

        Public ReadOnly Property Reference As IReadOnlyTextureInstance Implements IReadOnlyTextureDefinition.Reference
            Get
                Return _reference
            End Get
        End Property

        Public ReadOnly Property Instances As IEnumerable(Of IReadOnlyTextureInstance) Implements ITextureDefinition.Instances
            Get
                Return _instances
            End Get
        End Property

        Public Function GetStorageName() As String Implements IReadOnlyTextureDefinition.GetStorageName
            Return _reference.StorageName
        End Function

        Public Sub AddInstance(instance As TextureInstance)
            _instances.Add(instance)
        End Sub

    End Class
End Namespace
