' Builds the entries a component-selection dialog shows and tracks the user's pick. When
' isGamesOnly is set, every component is wrapped with isGame True; known games come first, sorted
' by display name, followed by unknown games sorted the same way. Otherwise the first non-DLC
' component leads, followed by the DLC components in input order. The first entry is preselected,
' and Open stays enabled while a selection exists. Disposal disposes each wrapper.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.GameProfiles

Namespace Dialogs
Public Class SelectGameComponentViewModel
    Inherits CancellableDialogViewModelBase

    Private ReadOnly _components As New List(Of GameComponentViewModel)
    Private ReadOnly _isGamesOnly As Boolean
    Private _selectedComponent As GameComponentViewModel

    Public Sub New(components As IEnumerable(Of IGameComponent), isGamesOnly As Boolean)
        If components Is Nothing Then Throw New ArgumentNullException(NameOf(components))

        If isGamesOnly Then
            ' The input is enumerated once per query, so a lazily built sequence is evaluated
            ' again on each pass.
            Dim unknowns = components.Where(Function(x) x.Game.IsUnknownGame).Select(Function(x) New GameComponentViewModel(x, True)).ToArray()
            Dim games = components.Where(Function(x) Not x.Game.IsUnknownGame).Select(Function(x) New GameComponentViewModel(x, True)).ToArray()

            _components.AddRange(games.OrderBy(Function(x) x.DisplayName))
            _components.AddRange(unknowns.OrderBy(Function(x) x.DisplayName))
        Else
            ' When no component is non-DLC, FirstOrDefault yields Nothing and the wrapper still
            ' goes first, holding a null value.
            Dim vanillaComponent = New GameComponentViewModel(components.FirstOrDefault(Function(x) Not x.IsDLC), False)

            Dim dlcComponents = components.Where(Function(x) x.IsDLC).Select(Function(x) New GameComponentViewModel(x, False)).ToArray()

            _components.Add(vanillaComponent)
            _components.AddRange(dlcComponents)
        End If
        _selectedComponent = _components.FirstOrDefault()
        _isGamesOnly = isGamesOnly
    End Sub

    Public ReadOnly Property IsGamesOnly As Boolean
        Get
            Return _isGamesOnly
        End Get
    End Property

    Public ReadOnly Property Components As IEnumerable(Of GameComponentViewModel)
        Get
            Return _components
        End Get
    End Property

    Public Property SelectedComponent As GameComponentViewModel
        Get
            Return _selectedComponent
        End Get
        Set(value As GameComponentViewModel)
            ' Compares references, so only a different wrapper instance raises change
            ' notification.
            If ReferenceEquals(value, _selectedComponent) Then Return

            _selectedComponent = value
            OnPropertyChanged(NameOf(SelectedComponent))
        End Set
    End Property

    Protected Overrides Function OpenCommandCanExecute() As Boolean
        Return SelectedComponent IsNot Nothing
    End Function

    Protected Overrides Sub OnDispose()
        If _components IsNot Nothing Then
            ' Disposes each wrapper through a copy of the list.
            _components.ToList().ForEach(Sub(x) x.Dispose())
        End If
        MyBase.OnDispose()
    End Sub

End Class

End Namespace
