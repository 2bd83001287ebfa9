' Dialog model that offers three duplicate-ID check options as display labels and turns the chosen
' label into a DuplicateIdCheckMode. IdChecks supplies the labels for binding, SelectedIdCheck
' holds the choice, and GetValue translates it for the caller.
Imports System.Collections.Generic
Imports System.Linq
Imports UPK.Presentation.Dialogs

Namespace Dialogs
Public Class SelectDuplicateIdCheckViewModel
    Inherits CancellableDialogViewModelBase

    Private ReadOnly _none As String
    Private ReadOnly _standard As String
    Private ReadOnly _checksum As String
    Private ReadOnly _idChecks As List(Of String)
    Private _selectedIdCheck As String
    Public Sub New()
        _none = "None"
        _standard = "Standard"
        _checksum = "Checksum analysis"

        _idChecks = New List(Of String)

        _idChecks.Add(_none)
        _idChecks.Add(_standard)
        _idChecks.Add(_checksum)

        ' Defaults to "None", so a dialog the user never touches yields DuplicateIdCheckMode.None.
        _selectedIdCheck = _idChecks.First()
    End Sub

    Public ReadOnly Property IdChecks As IEnumerable(Of String)
        Get
            Return _idChecks
        End Get
    End Property

    Public Property SelectedIdCheck As String
        Get
            Return _selectedIdCheck
        End Get
        Set(value As String)
            ' An unchanged value returns early, so no redundant change notification is raised.
            If value = _selectedIdCheck Then Return

            _selectedIdCheck = value
            OnPropertyChanged(NameOf(SelectedIdCheck))
        End Set
    End Property

    ''' <summary>
    ''' Matches by string value: "Checksum analysis" gives ImageDataCheckSum and "Standard" gives
    ''' MipmapProperties. Anything else, including "None" or an unmatched label, falls through to
    ''' None.
    ''' </summary>
    Public Function GetValue() As Repositories.DuplicateIdCheckMode
        If _selectedIdCheck = _checksum Then
            Return Repositories.DuplicateIdCheckMode.ImageDataCheckSum
        ElseIf _selectedIdCheck = _standard Then
            Return Repositories.DuplicateIdCheckMode.MipmapProperties
        End If

        Return Repositories.DuplicateIdCheckMode.None
    End Function

    Protected Overrides Function OpenCommandCanExecute() As Boolean
        ' The default selection already satisfies this, so Open is enabled from the start.
        Return _selectedIdCheck IsNot Nothing
    End Function
End Class

End Namespace
