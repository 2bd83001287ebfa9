Namespace Meshes
    ''' <summary>
    ''' An axis of the preview's coordinate system, drawn when the axes are shown.
    ''' </summary>
    Public Enum Axis
        X
        Y
        Z
    End Enum
End Namespace
