' Stands in for the maker's UPK.Utils library.
Namespace GameProfiles
    ''' <summary>
    ''' The base game or one DLC of a game.
    ''' </summary>
    Friend NotInheritable Class GameComponent
        Implements IGameComponent

        Public Sub New(game As IGame, displayName As String, isDLC As Boolean)
            If game Is Nothing Then Throw New ArgumentNullException(NameOf(game))

            Me.Game = game
            Me.DisplayName = displayName
            Me.IsDLC = isDLC
        End Sub

        Public ReadOnly Property Game As IGame Implements IGameComponent.Game
        Public ReadOnly Property DisplayName As String Implements IGameComponent.DisplayName
        Public ReadOnly Property IsDLC As Boolean Implements IGameComponent.IsDLC

    End Class
End Namespace
