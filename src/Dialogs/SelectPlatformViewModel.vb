' Dialog model listing the Platforms enum values, minus All, for the user to choose from; the
' selection starts at Unknown.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports UPK.Presentation.Dialogs
Imports UPK.Utils.GameProfiles

Namespace Dialogs
Public Class SelectPlatformViewModel
    Inherits CancellableDialogViewModelBase

    Private ReadOnly _allPlatforms As IEnumerable(Of Platforms)
    Private _selectedPlatform As Platforms = Platforms.Unknown
    Public Sub New()
        ' GetValues returns the values sorted by their underlying numbers. All is removed, and the
        ' result is materialized once into an array.
        _allPlatforms = [Enum].GetValues(GetType(Platforms)).OfType(Of Platforms)().Except({Platforms.All}).ToArray()
    End Sub

    Public ReadOnly Property AllPlatforms As IEnumerable(Of Platforms)
        Get
            Return _allPlatforms
        End Get
    End Property

    Public Property SelectedPlatform As Platforms
        Get
            Return _selectedPlatform
        End Get
        Set(value As Platforms)
            If value = _selectedPlatform Then Return

            _selectedPlatform = value
            OnPropertyChanged(NameOf(SelectedPlatform))
        End Set
    End Property

    Protected Overrides Function OpenCommandCanExecute() As Boolean
        ' All is not among the listed values, so only a direct assignment can select it and
        ' disable Open.
        Return SelectedPlatform <> Platforms.All
    End Function

End Class

End Namespace
