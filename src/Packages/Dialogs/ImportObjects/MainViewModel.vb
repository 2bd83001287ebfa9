' Drives the dialog that resolves the names and object references an imported object brings with
' it before the import is confirmed. The constructor wraps the incoming name and reference entries
' in two collection view models and listens to their PropertyChanged events. Whenever either
' reports a change of IsResolved, UpdateIsResolved recomputes the flag that OpenCommandCanExecute
' returns. The chosen mappings are read through GetNameRemappings and
' GetObjectReferenceRemappings. OnDispose detaches the handlers before disposing both collections.
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.BinaryExports

Namespace Packages.Dialogs.ImportObjects
    Public Class MainViewModel
        Inherits CancellableDialogViewModelBase


        Public Sub New(package As IPackageAdapter,
                       sourceObjectName As String,
                       targetObjectName As String,
                       parentPackageName As String,
                       names As IEnumerable(Of NameEntryExport),
                       objectReferences As IEnumerable(Of ObjectReferenceEntryExport),
                       packageDialogService As IPackageDialogService)

            ' The dialog itself is handed to each collection as its dialog displayer.
            _names = New NameCollectionViewModel(package, names, parentPackageName, Me, packageDialogService)
            AddHandler _names.PropertyChanged, AddressOf OnNamesPropertyChanged
            _objReferences = New ObjectReferenceCollectionViewModel(package, objectReferences, parentPackageName, Me)
            AddHandler _objReferences.PropertyChanged, AddressOf OnObjRefPropertyChanged

            ' Set once here from the raw inputs; their setters raise no change notification.
            HasNames = names.Any
            HasObjectReferences = objectReferences.Any
            _SourceObjectName = sourceObjectName
            _TargetObjectName = targetObjectName
            ' Computes the starting state, since the handlers only run on later changes; if both
            ' collections start resolved, the dialog can be confirmed at once.
            UpdateIsResolved()
        End Sub

        Private ReadOnly _SourceObjectName As String
        Public ReadOnly Property SourceObjectName As String
            Get
                Return _SourceObjectName
            End Get
        End Property

        Private ReadOnly _TargetObjectName As String
        Public ReadOnly Property TargetObjectName As String
            Get
                Return _TargetObjectName
            End Get
        End Property

        Private ReadOnly _names As NameCollectionViewModel
        Public ReadOnly Property Names As NameCollectionViewModel
            Get
                Return _names
            End Get
        End Property

        Private _HasNames As Boolean
        Public Property HasNames As Boolean
            Get
                Return _HasNames
            End Get
            Set(value As Boolean)
                _HasNames = value
            End Set
        End Property

        Private ReadOnly _objReferences As ObjectReferenceCollectionViewModel
        Public ReadOnly Property ObjectReferences As ObjectReferenceCollectionViewModel
            Get
                Return _objReferences
            End Get
        End Property

        Private _HasObjectReferences As Boolean
        Public Property HasObjectReferences As Boolean
            Get
                Return _HasObjectReferences
            End Get
            Set(value As Boolean)
                _HasObjectReferences = value
            End Set
        End Property

        ''' <summary>
        ''' Pass-through to the name collection, which builds one remapping per item.
        ''' </summary>
        Public Function GetNameRemappings() As IEnumerable(Of NameEntryRemapping)
            Return _names.GetRemappings()
        End Function

        ''' <summary>
        ''' Pass-through to the object reference collection.
        ''' </summary>
        Public Function GetObjectReferenceRemappings() As IEnumerable(Of ObjectReferenceEntryRemapping)
            Return _objReferences.GetRemappings()
        End Function

        ''' <summary>
        ''' Cached result of UpdateIsResolved, which is the only code that writes it.
        ''' </summary>
        Private _isResolved As Boolean

        Protected Overrides Function OpenCommandCanExecute() As Boolean
            Return _isResolved
        End Function

        ''' <summary>
        ''' Handlers are removed before each collection is disposed so its later notifications no
        ''' longer reach this object; the base cleanup runs last.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            If _names IsNot Nothing Then
                RemoveHandler _names.PropertyChanged, AddressOf OnNamesPropertyChanged
                _names.Dispose()
            End If

            If _objReferences IsNot Nothing Then
                RemoveHandler _objReferences.PropertyChanged, AddressOf OnObjRefPropertyChanged
                _objReferences.Dispose()
            End If

            MyBase.OnDispose()
        End Sub

        Private Sub UpdateIsResolved()
            ' A missing collection counts as resolved, so only a present, unresolved collection
            ' keeps the Open command disabled.
            _isResolved = (_names Is Nothing OrElse _names.IsResolved) AndAlso
                         (_objReferences Is Nothing OrElse _objReferences.IsResolved)
        End Sub

        Private Sub OnObjRefPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            ' NameOf on the generic base gives the plain text IsResolved, so every other property
            ' change of the collection is ignored.
            If e.PropertyName = NameOf(ReferenceCollectionViewModelBase(Of ObjectReferenceEntryExport, ObjectReferenceViewModel).IsResolved) Then
                UpdateIsResolved()
            End If
        End Sub

        Private Sub OnNamesPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = NameOf(ReferenceCollectionViewModelBase(Of NameEntryExport, NameViewModel).IsResolved) Then
                UpdateIsResolved()
            End If
        End Sub
    End Class
End Namespace
