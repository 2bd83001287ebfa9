Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters

Namespace Packages.Dialogs.ImportObjects
    ''' <summary>
    ''' The entries of one kind (names or objects) that imported data uses, each mapped to an entry
    ''' of the target package. It is resolved when every entry is.
    ''' </summary>
    Public MustInherit Class ReferenceCollectionViewModelBase(Of TEntry, TItem As ReferenceViewModelBase)
        Inherits ViewModelBase

        Private ReadOnly _items As IEnumerable(Of TItem)
        Private _isResolved As Boolean

        Public Sub New(package As IPackageAdapter, entries As IEnumerable(Of TEntry), parentPackageName As String, dialogDisplayer As IDialogDisplayer)
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
            If entries Is Nothing Then Throw New ArgumentNullException(NameOf(entries))

            ' ToArray makes CreateItemViewModel run once per entry, and SortItems' result is kept
            ' as the items. The call runs inside the base constructor, before a derived class's
            ' own fields are set, so an override gets what it needs only through its parameters.
            _items = SortItems(entries.Select(Function(x) CreateItemViewModel(package, x, parentPackageName, dialogDisplayer)).ToArray())
            For Each item In _items
                ' Each item's IsResolved change makes the collection recompute its own.
                AddHandler item.PropertyChanged, AddressOf Item_PropertyChanged
            Next
            ' An empty collection starts resolved, since All over no items is True.
            UpdateIsResolved()
        End Sub

        Public ReadOnly Property Items As IEnumerable(Of TItem)
            Get
                Return _items
            End Get
        End Property

        Public Property IsResolved As Boolean
            Get
                Return _isResolved
            End Get
            Private Set(value As Boolean)
                ' Raises the change only when the value actually flips.
                If value <> _isResolved Then
                    _isResolved = value
                    OnPropertyChanged(NameOf(IsResolved))
                End If
            End Set
        End Property

        Protected MustOverride Function CreateItemViewModel(package As IPackageAdapter, value As TEntry, parentPackageName As String, dialogDisplayer As IDialogDisplayer) As TItem

        ''' <summary>
        ''' By default the items keep the order of the entries.
        ''' </summary>
        Protected Overridable Function SortItems(items As IEnumerable(Of TItem)) As IEnumerable(Of TItem)
            Return items
        End Function

        Protected Overrides Sub OnDispose()
            ' The collection owns its items: it detaches from each one and then disposes it.
            For Each item In _items
                RemoveHandler item.PropertyChanged, AddressOf Item_PropertyChanged
                item.Dispose()
            Next
            MyBase.OnDispose()
        End Sub

        Private Sub Item_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = NameOf(ReferenceViewModelBase.IsResolved) Then UpdateIsResolved()
        End Sub

        Private Sub UpdateIsResolved()
            ' Every item is checked again on each change, so the result never depends on which
            ' item changed.
            IsResolved = _items.All(Function(x) x.IsResolved)
        End Sub
    End Class

    ''' <summary>
    ''' One entry of imported data (SourceValue) and the entry of the target package it maps to
    ''' (TargetValue, Nothing while unresolved), picked with EditCommand.
    ''' </summary>
    Public MustInherit Class ReferenceViewModelBase
        Inherits ViewModelBase

        Protected ReadOnly _package As IPackageAdapter
        Protected ReadOnly _dialogDisplayer As IDialogDisplayer
        ''' <summary>
        ''' Nothing means unresolved; IsResolved is derived only from this field.
        ''' </summary>
        Private _targetValue As String

        Protected Sub New(package As IPackageAdapter, sourceValue As String, dialogDisplayer As IDialogDisplayer)
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
            If dialogDisplayer Is Nothing Then Throw New ArgumentNullException(NameOf(dialogDisplayer))

            _package = package
            _dialogDisplayer = dialogDisplayer
            ' May be Nothing: the derived constructors pass value?.Name or value?.Value.
            Me.SourceValue = sourceValue
            ' The command runs the derived class's picker dialog.
            EditCommand = New AsyncRelayCommand(AddressOf EditCommandExecuteAsync)
        End Sub

        Public ReadOnly Property SourceValue As String
        Public ReadOnly Property EditCommand As Windows.Input.ICommand

        Public ReadOnly Property TargetValue As String
            Get
                Return _targetValue
            End Get
        End Property

        Public ReadOnly Property IsResolved As Boolean
            Get
                Return _targetValue IsNot Nothing
            End Get
        End Property

        Protected MustOverride Function EditCommandExecuteAsync() As Task

        ''' <summary>
        ''' Both notices are raised on every call, even for the same value, so the owning collection
        ''' checks its items again.
        ''' </summary>
        Protected Sub SetTargetValue(value As String)
            _targetValue = value
            OnPropertyChanged(NameOf(TargetValue))
            OnPropertyChanged(NameOf(IsResolved))
        End Sub
    End Class
End Namespace
