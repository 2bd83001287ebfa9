Imports UPK.Presentation
Imports UPK.Presentation.Dialogs

Namespace Packages.Dialogs.SelectImportProperties
    ''' <summary>
    ''' Chooses, per property name, whether the object keeps its own property and whether the
    ''' imported one is taken. At first the imported properties are taken, but for the default
    ''' exclusions, and the object keeps those it has that are not taken; a mandatory import is
    ''' always taken.
    ''' </summary>
    Public Class MainViewModel
        Inherits CancellableDialogViewModelBase

        Public Sub New(sourceObjectName As String, targetObjectName As String, original As String(), import As String(), defaultExclusions As String(), mandatoryImports As String())
            If original Is Nothing Then Throw New ArgumentNullException(NameOf(original))
            If import Is Nothing Then Throw New ArgumentNullException(NameOf(import))

            Me.SourceObjectName = sourceObjectName
            Me.TargetObjectName = targetObjectName
            Properties = import.Union(original).Select(Function(x) New PropertyViewModel(x, original.Contains(x), import.Contains(x), If(defaultExclusions, {}).Contains(x), If(mandatoryImports, {}).Contains(x))).ToArray()
        End Sub

        Public ReadOnly Property SourceObjectName As String
        Public ReadOnly Property TargetObjectName As String
        Public ReadOnly Property Properties As IEnumerable(Of PropertyViewModel)
    End Class

    ''' <summary>A property name, in the object (original) or the imported data or both.</summary>
    Public Class PropertyViewModel
        Inherits ViewModelBase

        Private _isOriginalChecked As Boolean
        Private _isImportChecked As Boolean

        Public Sub New(propertyName As String, isInOriginal As Boolean, isInImport As Boolean, isExcluded As Boolean, isMandatory As Boolean)
            Me.PropertyName = propertyName
            Me.IsInOriginal = isInOriginal
            Me.IsInImport = isInImport
            Me.IsMandatory = isMandatory
            _isImportChecked = isInImport AndAlso (isMandatory OrElse Not isExcluded)
            _isOriginalChecked = isInOriginal AndAlso Not _isImportChecked
        End Sub

        Public ReadOnly Property PropertyName As String
        Public ReadOnly Property IsInOriginal As Boolean
        Public ReadOnly Property IsInImport As Boolean
        Public ReadOnly Property IsMandatory As Boolean

        Public Property IsOriginalChecked As Boolean
            Get
                Return _isOriginalChecked
            End Get
            Set(value As Boolean)
                If value <> _isOriginalChecked AndAlso IsInOriginal Then
                    _isOriginalChecked = value
                    OnPropertyChanged(NameOf(IsOriginalChecked))
                End If
            End Set
        End Property

        Public Property IsImportChecked As Boolean
            Get
                Return _isImportChecked
            End Get
            Set(value As Boolean)
                If value <> _isImportChecked AndAlso IsInImport AndAlso Not IsMandatory Then
                    _isImportChecked = value
                    OnPropertyChanged(NameOf(IsImportChecked))
                End If
            End Set
        End Property
    End Class
End Namespace
