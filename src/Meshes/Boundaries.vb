Namespace Meshes
    ''' <summary>
    ''' The extent of a mesh's vertices along one axis.
    ''' </summary>
    Public Class Boundaries

        Private _min As Single
        Private _max As Single

        Public Sub New(min As Single, max As Single)
            _min = min
            _max = max
        End Sub

        Public ReadOnly Property Center As Single
            Get
                Return (_min + _max) / 2
            End Get
        End Property

        Public ReadOnly Property Size As Single
            Get
                Return _max - _min
            End Get
        End Property

        ''' <summary>
        ''' Multiplies both ends by scale, so Center and Size scale with them.
        ''' </summary>
        Public Sub Rescale(scale As Single)
            _min *= scale
            _max *= scale
        End Sub

    End Class
End Namespace
