' Backs a dialog that builds a new object import or edits an existing one from four parts: package
' name, type name, object name and owner reference. The one-argument constructor sets up an empty
' import and the four edit commands. The two-argument constructor runs it first and then loads an
' existing import over those defaults. Each edit command opens a picker dialog, writes the choice
' back and raises a flag, and OpenCommandCanExecute reads those flags to decide whether the result
' may be confirmed.
Imports System.Windows.Input
Imports UPK.Presentation.Dialogs
Imports UPK.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Core

Namespace Packages.Dialogs
    Public Class CreateObjectImportViewModel
        Inherits CancellableDialogViewModelBase

        ''' <summary>
        ''' Package whose name table and object references feed the pickers and the owner display
        ''' text.
        ''' </summary>
        Private ReadOnly _package As IPackageAdapter

        Private ReadOnly _isNew As Boolean
        ''' <summary>
        ''' Each flag turns True once its edit command applies a picker result, and nothing sets it
        ''' back to False; OpenCommandCanExecute combines them.
        ''' </summary>
        Private _isPackageSet, _isTypeSet, _isNameSet, _isOwnerUpdated As Boolean

        Public Sub New(package As IPackageAdapter, value As IObjectImportAdapter)
            ' Chaining first means a null package is rejected before value is checked, and the
            ' edit case also gets the commands that only the one-argument constructor creates.
            Me.New(package)
            If value Is Nothing Then
                Throw New ArgumentNullException(NameOf(value))
            End If

            ' These overwrite the -1 placeholders set by the chained constructor with the import's
            ' stored name indices and owner index.
            _PackageName = value.Value.PackageName
            _TypeName = value.Value.TypeName
            _Name = value.Value.Name
            _OwnerRef = value.Value.Owner.Index

            _PackageValueString = value.PackageName.ToString
            _TypeValueString = value.TypeName.ToString
            _NameValueString = value.Name.ToString
            _OwnerValueString = _package.GetObjectReferenceString(OwnerRef)

            ' An empty lookup result is replaced by text showing the raw index, so an owner index
            ' of 7 that the package cannot resolve shows as Invalid object reference 7.
            If String.IsNullOrEmpty(OwnerValueString) Then
                _OwnerValueString = $"Invalid object reference {OwnerRef}"
            End If

            ' Overrides the True set by the chained constructor, which switches
            ' OpenCommandCanExecute to its edit rule.
            _isNew = False
        End Sub

        Public Sub New(package As IPackageAdapter)
            If package Is Nothing Then
                Throw New ArgumentNullException(NameOf(package))
            End If

            _package = package

            _isNew = True
            ' Each name starts at NameIndex -1, which the pickers receive as their initial index
            ' until a name is chosen.
            _PackageName = New UNameIndex() With {.NameIndex = -1}
            _TypeName = New UNameIndex() With {.NameIndex = -1}
            _Name = New UNameIndex() With {.NameIndex = -1}
            ' In a new import the owner reference keeps the Integer default of 0; only its display
            ' text is set.
            _OwnerValueString = "[NULL]"

            _EditPackageCommand = New AsyncRelayCommand(AddressOf EditPackageCommandExecute)
            _EditTypeCommand = New AsyncRelayCommand(AddressOf EditTypeCommandExecute)
            _EditNameCommand = New AsyncRelayCommand(AddressOf EditNameCommandExecute)
            _EditOwnerCommand = New AsyncRelayCommand(AddressOf EditOwnerCommandExecute)
        End Sub

        Private ReadOnly _EditPackageCommand As ICommand
        Public ReadOnly Property EditPackageCommand As ICommand
            Get
                Return _EditPackageCommand
            End Get
        End Property

        Private ReadOnly _EditTypeCommand As ICommand
        Public ReadOnly Property EditTypeCommand As ICommand
            Get
                Return _EditTypeCommand
            End Get
        End Property

        Private ReadOnly _EditNameCommand As ICommand
        Public ReadOnly Property EditNameCommand As ICommand
            Get
                Return _EditNameCommand
            End Get
        End Property

        Private ReadOnly _EditOwnerCommand As ICommand
        Public ReadOnly Property EditOwnerCommand As ICommand
            Get
                Return _EditOwnerCommand
            End Get
        End Property

        Private _PackageValueString As String
        Public ReadOnly Property PackageValueString As String
            Get
                Return _PackageValueString
            End Get
        End Property

        Private _TypeValueString As String
        Public ReadOnly Property TypeValueString As String
            Get
                Return _TypeValueString
            End Get
        End Property

        Private _NameValueString As String
        Public ReadOnly Property NameValueString As String
            Get
                Return _NameValueString
            End Get
        End Property

        Private _OwnerValueString As String
        Public ReadOnly Property OwnerValueString As String
            Get
                Return _OwnerValueString
            End Get
        End Property

        ''' <summary>
        ''' ReadOnly fixes only which instance is held; the edit commands change its NameIndex and
        ''' Suffix in place.
        ''' </summary>
        Private ReadOnly _PackageName As UNameIndex
        Public ReadOnly Property PackageName As UNameIndex
            Get
                Return _PackageName
            End Get
        End Property

        Private ReadOnly _TypeName As UNameIndex
        Public ReadOnly Property TypeName As UNameIndex
            Get
                Return _TypeName
            End Get
        End Property

        Private ReadOnly _Name As UNameIndex
        Public ReadOnly Property Name As UNameIndex
            Get
                Return _Name
            End Get
        End Property

        Private _OwnerRef As Integer
        Public ReadOnly Property OwnerRef As Integer
            Get
                Return _OwnerRef
            End Get
        End Property

        Public ReadOnly Property IsNew As Boolean
            Get
                Return _isNew
            End Get
        End Property

        ''' <summary>
        ''' A new import needs all three names picked, with the owner optional, while an existing
        ''' one needs any single edit. A new import with package and type picked but no name returns
        ''' False. An existing import whose owner alone was changed returns True.
        ''' </summary>
        Protected Overrides Function OpenCommandCanExecute() As Boolean
            If _isNew Then
                Return _isPackageSet AndAlso _isTypeSet AndAlso _isNameSet
            Else
                Return _isPackageSet OrElse _isTypeSet OrElse _isNameSet OrElse _isOwnerUpdated
            End If
        End Function

        Private Async Function EditPackageCommandExecute() As Task
            ' The picker is seeded with the current index and suffix, so an already chosen name
            ' starts out selected.
            Dim dialog As New SelectNameViewModel(_package.Names.Names, PackageName.NameIndex, PackageName.Suffix)
            Await ShowDialogAsync(dialog)

            ' A confirmed picker with no selected item is treated like a cancel, leaving the name
            ' and its flag unchanged.
            If dialog.IsCancelled = False AndAlso dialog.SelectedItem IsNot Nothing Then
                PackageName.NameIndex = dialog.SelectedItem.Index
                PackageName.Suffix = dialog.Suffix
                ' The display text is taken from the picker's preview rather than rebuilt from the
                ' index, and only this string raises a change notification.
                _PackageValueString = dialog.Preview
                OnPropertyChanged(NameOf(PackageValueString))

                _isPackageSet = True
            End If
        End Function

        Private Async Function EditTypeCommandExecute() As Task
            ' Same flow as EditPackageCommandExecute, applied to TypeName, its display text and
            ' its flag.
            Dim dialog As New SelectNameViewModel(_package.Names.Names, TypeName.NameIndex, TypeName.Suffix)
            Await ShowDialogAsync(dialog)

            If dialog.IsCancelled = False AndAlso dialog.SelectedItem IsNot Nothing Then
                TypeName.NameIndex = dialog.SelectedItem.Index
                TypeName.Suffix = dialog.Suffix
                _TypeValueString = dialog.Preview
                OnPropertyChanged(NameOf(TypeValueString))

                _isTypeSet = True
            End If
        End Function

        Private Async Function EditNameCommandExecute() As Task
            ' Same flow as EditPackageCommandExecute, applied to Name, its display text and its
            ' flag.
            Dim dialog As New SelectNameViewModel(_package.Names.Names, Name.NameIndex, Name.Suffix)
            Await ShowDialogAsync(dialog)

            If dialog.IsCancelled = False AndAlso dialog.SelectedItem IsNot Nothing Then
                Name.NameIndex = dialog.SelectedItem.Index
                Name.Suffix = dialog.Suffix
                _NameValueString = dialog.Preview
                OnPropertyChanged(NameOf(NameValueString))

                _isNameSet = True
            End If
        End Function

        Private Async Function EditOwnerCommandExecute() As Task
            ' The reference picker is seeded with the current owner reference.
            Dim dialog As New SelectObjectReferenceViewModel(_package, OwnerRef, Nothing)
            Await ShowDialogAsync(dialog)

            ' Unlike the name pickers, any non-cancelled result is accepted, with no selection
            ' check before the value is stored.
            If dialog.IsCancelled = False Then
                _OwnerRef = dialog.Value
                ' Same empty-text fallback as in the edit constructor, applied to the newly picked
                ' reference.
                _OwnerValueString = _package.GetObjectReferenceString(dialog.Value)

                If String.IsNullOrEmpty(OwnerValueString) Then
                    _OwnerValueString = $"Invalid object reference {dialog.Value}"
                End If

                OnPropertyChanged(NameOf(OwnerValueString))

                _isOwnerUpdated = True
            End If
        End Function

    End Class
End Namespace
