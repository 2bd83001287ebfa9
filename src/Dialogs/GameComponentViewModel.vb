' Wraps one game component for display. It exposes the component's name, its game's platform as
' text and whether that game is unknown, and hands back the original component through Value. The
' isGame flag is stored exactly as the caller passes it and is never worked out from the
' component. The selection dialog model passes True when it lists games only.
Imports UPK.Presentation
Imports UPK.Utils.GameProfiles

Namespace Dialogs
Public Class GameComponentViewModel
    Inherits ViewModelBase

    Private ReadOnly _value As IGameComponent
    Private ReadOnly _isGame As Boolean

    ''' <summary>
    ''' The wrapped value is not checked for null, and every property except IsGame reads through
    ''' it.
    ''' </summary>
    Public Sub New(value As IGameComponent, isGame As Boolean)
        _value = value
        _isGame = isGame
    End Sub

    Public ReadOnly Property DisplayName As String
        Get
            Return _value.DisplayName
        End Get
    End Property

    Public ReadOnly Property IsGame As Boolean
        Get
            Return _isGame
        End Get
    End Property

    Public ReadOnly Property Platform As String
        Get
            Return _value.Game.Platform.ToString()
        End Get
    End Property

    Public ReadOnly Property IsUnknownGame As Boolean
        Get
            Return _value.Game.IsUnknownGame
        End Get
    End Property

    Public ReadOnly Property Value As IGameComponent
        Get
            Return _value
        End Get
    End Property

End Class

End Namespace
