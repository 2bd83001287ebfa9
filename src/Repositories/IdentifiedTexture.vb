Namespace Repositories
    ''' <summary>
    ''' One texture id and its definitions: the instances that the duplicate-id check finds to be
    ''' the same texture share a definition, whose reference is the first of them added.
    ''' </summary>
    Public Class IdentifiedTexture

        Private ReadOnly _definitions As New Dictionary(Of String, TextureDefinition)

        Friend Sub New(id As String)
            If id Is Nothing Then Throw New ArgumentNullException(NameOf(id))
            Me.Id = id
        End Sub

        Public ReadOnly Property Id As String

        Public ReadOnly Property Definitions As IEnumerable(Of IReadOnlyTextureDefinition)
            Get
                Return _definitions.Values
            End Get
        End Property

        ''' <summary>Makes the instance the reference of a new definition when no definition has its key yet.</summary>
        Friend Sub AddInstance(instance As TextureInstance, key As String)
            If Not _definitions.ContainsKey(key) Then _definitions.Add(key, New TextureDefinition(instance))
        End Sub

    End Class
End Namespace
