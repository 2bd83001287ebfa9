' Dialog state for picking one name from a list, with a text filter over the list and a preview
' that joins the chosen name to a numeric suffix. The constructor wraps each name with its
' position, selects the current name, then builds the preview and the filtered list. Editing
' SearchFilter reruns UpdateFilter. That may move SelectedItem to the first visible item, which in
' turn reruns UpdatePreview. Open is enabled only for a name other than the starting one, and
' IsCancelled records which command closed the dialog.
Imports System.Windows.Input
Imports UPK.Presentation

Namespace Packages.Dialogs
  Public Class SelectNameViewModel
    Inherits Presentation.Dialogs.DialogViewModelBase

    Private _nameIndex As Integer
    Private _preview As String
    Private _selectedItem As NameViewModel
    Private _items As IEnumerable(Of NameViewModel)
    Private _filteredItems As IEnumerable(Of NameViewModel)
    Private _suffix As Integer
    Private _searchFilter As String

    Public Sub New(names As IEnumerable(Of String), nameIndex As Integer, suffix As Integer)
      _nameIndex = nameIndex
      _suffix = suffix
      Dim nameViewModels = New List(Of NameViewModel)

      ' Each wrapper keeps its position x as Index, which OpenCommandCanExecute compares against
      ' nameIndex.
      For x As Integer = 0 To names.Count - 1
        nameViewModels.Add(New NameViewModel(x, names(x)))
      Next

      ' A nameIndex outside 0 to names.Count - 1 (-1: no name picked yet) selects nothing. It is
      ' set before UpdatePreview and UpdateFilter so both start from the current name.
      _selectedItem = nameViewModels.ElementAtOrDefault(nameIndex)
      _items = nameViewModels
      UpdatePreview()
      UpdateFilter()
      Me.OpenCommand = New RelayCommand(AddressOf OpenCommandExecute, AddressOf OpenCommandCanExecute)
    End Sub

    Public Property SearchFilter As String
      Get
        Return _searchFilter
      End Get
      Set(value As String)
        ' VB string equality treats Nothing and "" as equal, so switching between them neither
        ' notifies nor refilters.
        If value = _searchFilter Then : Return : End If
        _searchFilter = value
        OnPropertyChanged(NameOf(SearchFilter))
        UpdateFilter()
      End Set
    End Property

    Public ReadOnly Property NameIndex() As Integer
      Get
        Return _nameIndex
      End Get
    End Property

    Public Property Suffix() As Integer
      Get
        Return _suffix
      End Get
      Set(value As Integer)
        If value = _suffix Then : Return : End If
        _suffix = value
        ' The preview is rebuilt before the Suffix notification, so Preview raises its own change
        ' first.
        UpdatePreview()
        OnPropertyChanged(NameOf(Suffix))
      End Set
    End Property

    Public Property Preview() As String
      Get
        Return _preview
      End Get
      Set(value As String)
        If value = _preview Then : Return : End If
        _preview = value
        OnPropertyChanged(NameOf(Preview))
      End Set
    End Property

    Public ReadOnly Property Items As IEnumerable(Of NameViewModel)
      Get
        Return _filteredItems
      End Get
    End Property

    Public Property SelectedItem() As NameViewModel
      Get
        Return _selectedItem
      End Get
      Set(value As NameViewModel)
        If ReferenceEquals(_selectedItem, value) Then : Return : End If
        _selectedItem = value
        UpdatePreview()
        OnPropertyChanged(NameOf(SelectedItem))
      End Set
    End Property

    Public Property OpenCommand As ICommand

    Public Property IsCancelled As Boolean

    Protected Overrides Sub OnDispose()
      If Items IsNot Nothing Then
        Items.ToList().ForEach(Sub(x)
                                 x.Dispose()
                               End Sub)
      End If
      MyBase.OnDispose()
    End Sub

    Protected Overrides Sub CloseCommandExecute()
      ' Closing through the close command counts as a cancel; only OpenCommandExecute clears the
      ' flag.
      IsCancelled = True
      MyBase.Close()
    End Sub

    Private Sub UpdateFilter()
      If String.IsNullOrEmpty(_searchFilter) Then
        ' ToArray takes a snapshot, so Items stays fixed until the next UpdateFilter.
        _filteredItems = _items.ToArray()
      Else
        ' Both sides are lowered, so matching ignores case: the filter "mesh" matches
        ' "StaticMesh".
        _filteredItems =
          (From item In _items
           Where item.Value.ToLower().Contains(_searchFilter.ToLower())).
          ToArray()
      End If

      ' A selection hidden by the filter is replaced by the first visible item. With no matches,
      ' FirstOrDefault gives Nothing, which clears Preview and disables Open.
      If SelectedItem Is Nothing OrElse
         Not Items.Contains(SelectedItem) Then
        SelectedItem = Items.FirstOrDefault()
      End If

      OnPropertyChanged(NameOf(Items))
    End Sub

    Private Function OpenCommandCanExecute() As Boolean
      ' Reselecting the name the dialog opened with keeps Open disabled. With nameIndex 3, the
      ' item with Index 3 cannot be confirmed.
      Return _selectedItem IsNot Nothing AndAlso
             _selectedItem.Index <> _nameIndex
    End Function

    Private Sub OpenCommandExecute()
      IsCancelled = False
      Close()
    End Sub

    Private Sub UpdatePreview()
      If _selectedItem Is Nothing Then
        Preview = Nothing
      ElseIf Suffix = 0 Then
        Preview = _selectedItem.Value
      Else
        ' Suffix is one above the printed number: 0 adds nothing, 1 gives "Name_0" and 5 gives
        ' "Name_4".
        Preview = $"{_selectedItem.Value}_{Suffix - 1}"
      End If
    End Sub
  End Class
End Namespace
