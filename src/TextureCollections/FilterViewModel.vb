Imports UPK.Explorer.Textures
Imports UPK.Presentation

Namespace TextureCollections
    ''' <summary>
    ''' One check box of a filter panel: while it is checked, the textures its predicate accepts
    ''' pass it. Count is of all textures, FilteredCount of those last given to UpdateFilteredCount.
    ''' </summary>
    Public Class FilterViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' The same predicate gives both counts and decides IsFiltered.
        ''' </summary>
        Private ReadOnly _filter As Func(Of IFilteredTexture, Boolean)
        Private _isChecked As Boolean
        Private _filteredCount As Integer

        Public Sub New(name As String, textures As IEnumerable(Of IFilteredTexture), filter As Func(Of IFilteredTexture, Boolean), isDefaultChecked As Boolean, filterType As FilterType)
            If name Is Nothing Then Throw New ArgumentNullException(NameOf(name))
            If textures Is Nothing Then Throw New ArgumentNullException(NameOf(textures))
            If filter Is Nothing Then Throw New ArgumentNullException(NameOf(filter))

            Me.Name = name
            _filter = filter
            _isChecked = isDefaultChecked
            Me.FilterType = filterType
            ' Count ignores IsChecked: it is the number of textures the predicate accepts, fixed
            ' at construction.
            Count = textures.Count(filter)
            ' FilteredCount equals Count until the first UpdateFilteredCount.
            _filteredCount = Count
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property FilterType As FilterType
        Public ReadOnly Property Count As Integer

        Public ReadOnly Property FilteredCount As Integer
            Get
                Return _filteredCount
            End Get
        End Property

        Public Property IsChecked As Boolean
            Get
                Return _isChecked
            End Get
            Set(value As Boolean)
                ' Setting the current value again raises no PropertyChanged.
                If value <> _isChecked Then
                    _isChecked = value
                    OnPropertyChanged(NameOf(IsChecked))
                End If
            End Set
        End Property

        Public Function IsFiltered(texture As IFilteredTexture) As Boolean
            ' An unchecked filter returns False for every texture, and AndAlso then skips the
            ' predicate.
            Return _isChecked AndAlso _filter(texture)
        End Function

        Public Sub UpdateFilteredCount(textures As IEnumerable(Of IFilteredTexture))
            ' Like Count, this ignores IsChecked, so an unchecked box still shows how many of the
            ' given textures it would accept.
            _filteredCount = textures.Count(_filter)
            OnPropertyChanged(NameOf(FilteredCount))
        End Sub

    End Class
End Namespace
