' Stands in for the maker's UPK.Utils library.
Namespace GameProfiles
    ''' <summary>
    ''' A part of a game with its own package folder: the base game or one DLC.
    ''' </summary>
    Public Interface IGameComponent
        ReadOnly Property Game As IGame
        ReadOnly Property IsDLC As Boolean
        ReadOnly Property DisplayName As String
    End Interface
End Namespace
