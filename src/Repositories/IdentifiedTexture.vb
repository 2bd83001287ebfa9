Namespace Repositories
    ''' <summary>
    ''' One texture id and its definitions: the instances that the duplicate-id check finds to be
    ''' the same texture share a definition, in the order they were added.
    ''' </summary>
    Public Class IdentifiedTexture

        Private ReadOnly _definitions As New Dictionary(Of String, TextureDefinition)

        Friend Sub New(id As String)
            If id Is Nothing Then Throw New ArgumentNullException(NameOf(id))
            Me.Id = id
        End Sub

        Public ReadOnly Property Id As String

        Public ReadOnly Property Definitions As IEnumerable(Of ITextureDefinition)
            Get
                Return _definitions.Values
            End Get
        End Property

        ''' <summary>Adds the instance to the definition of its key, or to a new one.</summary>
        Friend Sub AddInstance(instance As TextureInstance, key As String)
            Dim definition As TextureDefinition = Nothing
            If _definitions.TryGetValue(key, definition) Then
                definition.AddInstance(instance)
            Else
                _definitions.Add(key, New TextureDefinition(instance))
            End If
        End Sub

    End Class
End Namespace
