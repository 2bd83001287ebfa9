Imports UPK.Presentation

Namespace Materials
    ''' <summary>
    ''' A tab of a material or material instance constant listing what it references, as text.
    ''' </summary>
    Public MustInherit Class ItemListViewModelBase
        Inherits ViewModelBase

        Protected Sub New(items As IEnumerable(Of Object))
            If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))
            _Items = items.Select(Function(x) x.ToString()).ToList()
        End Sub

        Public ReadOnly Property Items As IEnumerable(Of String)
    End Class
End Namespace
