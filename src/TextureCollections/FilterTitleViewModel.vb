Imports UPK.Presentation

Namespace TextureCollections
    ''' <summary>
    ''' The title above a group of filters, with the number of textures in the group.
    ''' </summary>
    Public Class FilterTitleViewModel
        Inherits ViewModelBase

        ''' <param name="isFirst">True for the first title of a panel, which no title precedes: the view leaves out the space above it.</param>
        Public Sub New(name As String, filters As IEnumerable(Of FilterViewModel), isFirst As Boolean)
            If name Is Nothing Then Throw New ArgumentNullException(NameOf(name))
            If filters Is Nothing Then Throw New ArgumentNullException(NameOf(filters))

            Me.Name = name
            Count = filters.Sum(Function(x) x.Count)
            Me.IsFirst = isFirst
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Count As Integer
        Public ReadOnly Property IsFirst As Boolean

    End Class
End Namespace
