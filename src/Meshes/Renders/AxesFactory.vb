Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Namespace Meshes.Renders
    ''' <summary>
    ''' Builds the geometry of an axis of the preview: a thin box from the origin along the axis,
    ''' as long as the normalized mesh is large.
    ''' </summary>
    Public NotInheritable Class AxesFactory

        Private Const Length As Double = 1
        Private Const HalfWidth As Double = 0.005

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The 8 corners of the box. Corner i lies at the far end when bit 2 is set, and on the
        ''' positive side of the two other axes when bits 1 and 0 are set; the other axes follow
        ''' the axis in cyclic order (Y, Z for X), so every axis shares CreateAxisTriangleIndices.
        ''' </summary>
        Public Shared Function CreateAxisPositions(axis As Axis) As Point3DCollection
            Dim positions As New Point3DCollection()
            For i = 0 To 7
                Dim along = If((i And 4) = 0, 0, Length)
                Dim first = If((i And 2) = 0, -HalfWidth, HalfWidth)
                Dim second = If((i And 1) = 0, -HalfWidth, HalfWidth)
                Select Case axis
                    Case Axis.X
                        positions.Add(New Point3D(along, first, second))
                    Case Axis.Y
                        positions.Add(New Point3D(second, along, first))
                    Case Else
                        positions.Add(New Point3D(first, second, along))
                End Select
            Next
            Return positions
        End Function

        ''' <summary>Two triangles per face of the box, wound counter-clockwise seen from outside.</summary>
        Public Shared Function CreateAxisTriangleIndices() As Int32Collection
            Return New Int32Collection({0, 1, 3, 0, 3, 2, 4, 6, 7, 4, 7, 5, 0, 4, 5, 0, 5, 1,
                                        2, 3, 7, 2, 7, 6, 0, 2, 6, 0, 6, 4, 1, 5, 7, 1, 7, 3})
        End Function

    End Class
End Namespace
