' Stands in for the maker's UPK.Utils library.

''' <summary>
''' The stand-in writes no debug output, so its level is always None.
''' </summary>
Public NotInheritable Class Debug

    Public Enum DebugLevel
        None
    End Enum

    Public Shared ReadOnly Property CurrentDebugLevel As DebugLevel? = DebugLevel.None

    Private Sub New()
    End Sub

End Class
