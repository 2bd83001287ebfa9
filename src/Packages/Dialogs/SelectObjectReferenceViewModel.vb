' Dialog state for choosing an object reference as a signed integer: zero for none, positive for
' an export, negative for an import. It owns one export list and one import list and shows one of
' them through Content. The IsNull, IsImport and IsExport setters switch the kind, and selection
' changes in either list update Value through the PropertyChanged handlers. Open is enabled once
' Value differs from the starting reference.
Imports System.Windows.Input
Imports UPK.Utils.Adapters
Imports UPK.Presentation
Imports UPK.Presentation.Dialogs

Namespace Packages.Dialogs
  Public Class SelectObjectReferenceViewModel
    Inherits DialogViewModelBase

    Private ReadOnly _exports As SelectObjectExportViewModel
    Private ReadOnly _imports As SelectObjectImportViewModel
    Private ReadOnly _reference As Integer
    Private _content As ViewModelBase
    ''' <summary>
    ''' Holds export index + 1, -(import index + 1), or 0 for no reference. IsNull, IsImport and
    ''' IsExport are all read from it.
    ''' </summary>
    Private _Value As Integer

    Public Sub New(package As IPackageAdapter,
                   reference As Integer, typeFilter As String)
      _Value = reference
      _reference = reference
      Me.OpenCommand = New RelayCommand(AddressOf OpenCommandExecute, AddressOf OpenCommandCanExecute)
      _exports = New SelectObjectExportViewModel(package, reference)
      ' The typeFilter narrows only the export list, by class name.
      _exports.ClassSearchFilter = typeFilter
      AddHandler _exports.PropertyChanged,
                 AddressOf OnExportsPropertyChanged
      _imports = New SelectObjectImportViewModel(package, reference)
      AddHandler _imports.PropertyChanged,
                 AddressOf OnImportsPropertyChanged

      ' A reference of 0 leaves Content as Nothing, so neither list is shown.
      If reference > 0 Then
        Me.Content = _exports
      ElseIf reference < 0 Then
        Me.Content = _imports
      End If
    End Sub

    Public ReadOnly Property Value As Integer
      Get
        Return _Value
      End Get
    End Property

    Public Property OpenCommand As ICommand

    ''' <summary>
    ''' Returns whether this dialog was cancelled.
    ''' </summary>
    Public Property IsCancelled As Boolean

    Public Property IsNull As Boolean
      Get
        Return Value = 0
      End Get
      Set(value As Boolean)
        If value = IsNull Then : Return : End If
        _Value = 0
        Me.Content = Nothing
        ' All three flags derive from Value, so each change notifies all three.
        OnPropertyChanged(NameOf(IsNull))
        OnPropertyChanged(NameOf(IsImport))
        OnPropertyChanged(NameOf(IsExport))
      End Set
    End Property
    Public Property IsImport As Boolean
      Get
        Return Value < 0
      End Get
      Set(value As Boolean)
        If value = IsImport Then : Return : End If
        ' _Value becomes the row the imports list already has selected, or -1 with none. It
        ' changes again when that selection changes.
        _Value = If(_imports.SelectedItem Is Nothing, -1, (_imports.SelectedItem.Index + 1) * -1)
        Me.Content = _imports
        OnPropertyChanged(NameOf(IsNull))
        OnPropertyChanged(NameOf(IsImport))
        OnPropertyChanged(NameOf(IsExport))
      End Set
    End Property
    Public Property IsExport As Boolean
      Get
        Return Value > 0
      End Get
      Set(value As Boolean)
        If value = IsExport Then : Return : End If
        ' _Value becomes the row the exports list already has selected, or 1 with none. It
        ' changes again when that selection changes.
        _Value = If(_exports.SelectedItem Is Nothing, 1, _exports.SelectedItem.Index + 1)
        Me.Content = _exports
        OnPropertyChanged(NameOf(IsNull))
        OnPropertyChanged(NameOf(IsImport))
        OnPropertyChanged(NameOf(IsExport))
      End Set
    End Property

    Public Property Content() As ViewModelBase
      Get
        Return _content
      End Get
      Private Set(value As ViewModelBase)
        If ReferenceEquals(value, _content) Then : Return : End If
        _content = value
        OnPropertyChanged(NameOf(Content))
      End Set
    End Property

    Protected Overrides Sub OnDispose()
      If _exports IsNot Nothing Then
        RemoveHandler _exports.PropertyChanged,
                      AddressOf OnExportsPropertyChanged
        _exports.Dispose()
      End If
      If _imports IsNot Nothing Then
        RemoveHandler _imports.PropertyChanged,
                      AddressOf OnImportsPropertyChanged
        _imports.Dispose()
      End If
      MyBase.OnDispose()
    End Sub

    Private Sub OnImportsPropertyChanged(sender As Object,
                                         e As ComponentModel.PropertyChangedEventArgs)
      ' The string must match the property name the lists raise. Other property changes are
      ' ignored.
      If e.PropertyName <> "SelectedItem" Then : Return : End If
      Dim vm = _imports
      If vm Is Nothing OrElse
         vm.SelectedItem Is Nothing Then : Return : End If
      Dim index = vm.SelectedItem.Index
      _Value = (index + 1) * -1

    End Sub

    Private Sub OnExportsPropertyChanged(sender As Object,
                                         e As ComponentModel.PropertyChangedEventArgs)
      If e.PropertyName <> "SelectedItem" Then : Return : End If
      Dim vm = _exports
      If vm Is Nothing OrElse
         vm.SelectedItem Is Nothing Then : Return : End If
      Dim index = vm.SelectedItem.Index
      _Value = index + 1
    End Sub

    Protected Overrides Sub CloseCommandExecute()
      IsCancelled = True
      MyBase.Close()
    End Sub

    Private Function OpenCommandCanExecute() As Boolean
      ' Open starts disabled, because _Value begins equal to _reference. Choosing a different row,
      ' or switching kind, enables it.
      Return _Value <> _reference
    End Function

    Private Sub OpenCommandExecute()
      IsCancelled = False
      MyBase.Close()
    End Sub

  End Class
End Namespace
