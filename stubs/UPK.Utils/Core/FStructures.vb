' Stands in for the maker's UPK.Utils library.
Namespace Core
    ''' <summary>
    ''' A Vector2D struct property: two Single values.
    ''' </summary>
    Public Class FVector2D

        Public Sub New(x As Single, y As Single)
            Update(x, y)
        End Sub

        Public ReadOnly Property X As Single
        Public ReadOnly Property Y As Single

        Public Sub Update(x As Single, y As Single)
            _X = x
            _Y = y
        End Sub
    End Class

    ''' <summary>
    ''' A Rotator struct property: three Int32 angles (65536 = a full turn).
    ''' </summary>
    Public Class FRotator

        Public Sub New(pitch As Integer, yaw As Integer, roll As Integer)
            Update(pitch, yaw, roll)
        End Sub

        Public ReadOnly Property Pitch As Integer
        Public ReadOnly Property Yaw As Integer
        Public ReadOnly Property Roll As Integer

        Public Sub Update(pitch As Integer, yaw As Integer, roll As Integer)
            _Pitch = pitch
            _Yaw = yaw
            _Roll = roll
        End Sub
    End Class

    ''' <summary>
    ''' A Quat struct property, and one plane of a Matrix: four Single values.
    ''' </summary>
    Public Class FQuat

        Public Sub New(x As Single, y As Single, z As Single, w As Single)
            Update(x, y, z, w)
        End Sub

        Public ReadOnly Property X As Single
        Public ReadOnly Property Y As Single
        Public ReadOnly Property Z As Single
        Public ReadOnly Property W As Single

        Public Sub Update(x As Single, y As Single, z As Single, w As Single)
            _X = x
            _Y = y
            _Z = z
            _W = w
        End Sub
    End Class

    ''' <summary>
    ''' A Color struct property: four bytes, stored in the order B, G, R, A.
    ''' </summary>
    Public Class FColor

        Public Sub New(b As Byte, g As Byte, r As Byte, a As Byte)
            Update(b, g, r, a)
        End Sub

        Public ReadOnly Property B As Byte
        Public ReadOnly Property G As Byte
        Public ReadOnly Property R As Byte
        Public ReadOnly Property A As Byte

        Public Sub Update(b As Byte, g As Byte, r As Byte, a As Byte)
            _B = b
            _G = g
            _R = r
            _A = a
        End Sub
    End Class

    ''' <summary>
    ''' A LinearColor struct property: four Single channels, stored in the order R, G, B, A.
    ''' </summary>
    Public Class FLinearColor

        Public Sub New(r As Single, g As Single, b As Single, a As Single)
            Update(b, g, r, a)
        End Sub

        Public ReadOnly Property R As Single
        Public ReadOnly Property G As Single
        Public ReadOnly Property B As Single
        Public ReadOnly Property A As Single

        ''' <summary>
        ''' Takes the channels in the order B, G, R, A, like FColor.
        ''' </summary>
        Public Sub Update(b As Single, g As Single, r As Single, a As Single)
            _B = b
            _G = g
            _R = r
            _A = a
        End Sub
    End Class

    ''' <summary>
    ''' An IntPoint struct property: two Int32 values.
    ''' </summary>
    Public Class FIntPoint

        Public Sub New(x As Integer, y As Integer)
            Update(x, y)
        End Sub

        Public ReadOnly Property X As Integer
        Public ReadOnly Property Y As Integer

        Public Sub Update(x As Integer, y As Integer)
            _X = x
            _Y = y
        End Sub
    End Class

    ''' <summary>
    ''' A Box struct property: its two corners and a byte telling whether it is valid.
    ''' </summary>
    Public Class FBox

        Public Sub New(min As FVector, max As FVector, isValid As Byte)
            If min Is Nothing Then Throw New ArgumentNullException(NameOf(min))
            If max Is Nothing Then Throw New ArgumentNullException(NameOf(max))
            Me.Min = min
            Me.Max = max
            Me.IsValid = isValid
        End Sub

        Public ReadOnly Property Min As FVector
        Public ReadOnly Property Max As FVector
        Public Property IsValid As Byte
    End Class

    ''' <summary>
    ''' A Matrix struct property: four planes of four Single values.
    ''' </summary>
    Public Class FMatrix

        Public Sub New(x As FQuat, y As FQuat, z As FQuat, w As FQuat)
            If x Is Nothing Then Throw New ArgumentNullException(NameOf(x))
            If y Is Nothing Then Throw New ArgumentNullException(NameOf(y))
            If z Is Nothing Then Throw New ArgumentNullException(NameOf(z))
            If w Is Nothing Then Throw New ArgumentNullException(NameOf(w))
            Me.X = x
            Me.Y = y
            Me.Z = z
            Me.W = w
        End Sub

        Public ReadOnly Property X As FQuat
        Public ReadOnly Property Y As FQuat
        Public ReadOnly Property Z As FQuat
        Public ReadOnly Property W As FQuat
    End Class
End Namespace
