' Stands in for the maker's UPK.Utils library.
Namespace Images
    ''' <summary>
    ''' The width (X) and height (Y) of an image in pixels.
    ''' </summary>
    Public Structure Coords

        Public Sub New(x As UInteger, y As UInteger)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property X As UInteger
        Public ReadOnly Property Y As UInteger
    End Structure
End Namespace
