Imports UPK.Presentation

Namespace Textures
    ''' <summary>
    ''' A list of mips; the selected mip loads its image.
    ''' </summary>
    Public MustInherit Class MipmapListViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Subclasses fill this list; Items returns the same list and raises nothing when it
        ''' changes.
        ''' </summary>
        Protected ReadOnly _items As New List(Of MipMaps.MainViewModel)
        Private _selectedItem As MipMaps.MainViewModel

        Public ReadOnly Property Items As IEnumerable(Of MipMaps.MainViewModel)
            Get
                Return _items
            End Get
        End Property

        Public Property SelectedItem As MipMaps.MainViewModel
            Get
                Return _selectedItem
            End Get
            Set(value As MipMaps.MainViewModel)
                ' Compared by reference, so assigning the selected mip again does not reload it.
                If Not ReferenceEquals(value, _selectedItem) Then
                    _selectedItem = value
                    ' The new mip loads before the change is announced; Nothing clears the
                    ' selection without loading anything.
                    _selectedItem?.Load()
                    OnPropertyChanged(NameOf(SelectedItem))
                End If
            End Set
        End Property

        Protected Overrides Sub OnDispose()
            ' Each mip is disposed, and the selection is cleared without a change notification.
            _items.ForEach(Sub(x) x.Dispose())
            _items.Clear()
            _selectedItem = Nothing
            MyBase.OnDispose()
        End Sub

    End Class
End Namespace
