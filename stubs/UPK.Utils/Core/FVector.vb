' Stands in for the maker's UPK.Utils library.
Namespace Core
    ''' <summary>
    ''' A vector of three Single values, as a Vector struct property and mesh vertices hold it.
    ''' </summary>
    Public Class FVector

        Public Sub New(x As Single, y As Single, z As Single)
            Update(x, y, z)
        End Sub

        Public ReadOnly Property X As Single
        Public ReadOnly Property Y As Single
        Public ReadOnly Property Z As Single

        ''' <summary>
        ''' Sets the three values together.
        ''' </summary>
        Public Overridable Sub Update(x As Single, y As Single, z As Single)
            _X = x
            _Y = y
            _Z = z
        End Sub

    End Class
End Namespace
