' Shows the view model's mesh sections and three coloured axes in a 3D viewport, which the user
' turns by dragging with the left button and zooms with the wheel. The mouse handlers share
' _mouseDown and _mouseLastPos: MouseDown starts a drag, each MouseMove turns the step since the
' last position into a RotateView call, and MouseUp or leaving the grid ends it. LoadMesh rebuilds
' _modelGroup whenever the viewport loads or its DataContext changes. Each model is bound to the
' view model's Transform, so rotation and zoom reach every mesh and axis.
Imports System.Windows.Controls
Imports System.Windows.Media.Media3D
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Data

Namespace Meshes
''' <summary>
''' Interaction logic for LODView.xaml
''' </summary>
Partial Public Class LODView
    Inherits UserControl
    ''' <summary>
    ''' True only between a left-button press and the next release or mouse leave; MouseMove does
    ''' nothing while it is False.
    ''' </summary>
    Private _mouseDown As Boolean
    ''' <summary>
    ''' Last pointer position in centred coordinates, with Y pointing up, so each move rotates only
    ''' by the step since the previous one.
    ''' </summary>
    Private _mouseLastPos As Point

    Public Sub New()
        Me.InitializeComponent
    End Sub

    Private Sub Grid_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
        Me._mouseDown = False
    End Sub

    Private Sub viewport3D1_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Me._mouseDown = False
    End Sub

    Private Sub viewport3D1_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Pressed Then
            Me._mouseDown = True
            ' The origin moves to the viewport centre and Y is flipped: in a 400x300 viewport,
            ' pixel (250,100) becomes (50,50).
            Dim p As Point = Mouse.GetPosition(Me._viewport)
            ' Translate into Viewport space
            Me._mouseLastPos = New Point((p.X - (Me._viewport.ActualWidth / 2)), ((Me._viewport.ActualHeight / 2) _
                            - p.Y))
        End If
    End Sub

    Private Sub viewport3D1_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        If Me._mouseDown Then
            Dim p As Point = Mouse.GetPosition(Me._viewport)
            ' Translate into Viewport space
            Dim mouseCurrentPos As Point = New Point((p.X - (Me._viewport.ActualWidth / 2)), ((Me._viewport.ActualHeight / 2) _
                            - p.Y))

            ' With both deltas zero none of the branches below runs, so rad stays 0 and theta
            ' comes out as 0.
            Dim deltaX As Double = (mouseCurrentPos.X - Me._mouseLastPos.X)
            Dim deltaY As Double = (mouseCurrentPos.Y - Me._mouseLastPos.Y)
            Dim rad As Double = 0
            ' Math.Angle phi is the angle between the ray and x axis in a normal coordinate system
            ' that is inverted according to how the z axis actually goes
            If (deltaX <> 0 AndAlso deltaY <> 0) Then
                ' The drag direction is turned into an angle from 0 to 2π, measured from the
                ' positive X axis. Asin gives only 0 to π/2; each quadrant maps it to its range below.
                rad = Math.Asin((Math.Abs(deltaY) / Math.Sqrt((Math.Pow(deltaX, 2) + Math.Pow(deltaY, 2)))))
                ' Example: deltaX = -3 and deltaY = 4 give Asin(4/5) ≈ 0.927, and quadrant two
                ' turns that into π - 0.927 ≈ 2.214.
                If (deltaX < 0 AndAlso deltaY > 0) Then
                    rad = (Math.PI - rad)
                Else
                    If (deltaX < 0 AndAlso deltaY < 0) Then
                        rad = (rad + Math.PI)
                    Else
                        If (deltaX > 0 AndAlso deltaY < 0) Then
                            rad = ((Math.PI _
                                            * 2) _
                                            - rad)
                        End If

                    End If

                End If

            Else
                ' Pure vertical and pure horizontal drags skip Asin and take the exact axis angle.
                If (deltaX = 0 AndAlso deltaY <> 0) Then
                    rad = If((Math.Sign(deltaY) > 0), (Math.PI / 2), ((Math.PI * 3) / 2))
                Else
                    If (deltaX <> 0 AndAlso deltaY = 0) Then
                        rad = If((Math.Sign(deltaX) > 0), 0, Math.PI)
                    End If

                End If

            End If

            ' Adding π/2 gives the direction at right angles to the drag. Theta grows with drag
            ' length at 0.02 per unit, so the 3-by-4 example drag gives 0.02 × 5 = 0.1.
            Dim phi As Double = (rad + (Math.PI / 2))
            ' Model3DGroup can only be rotated around the origin since there is no allowance
            ' for a center of rotation.
            Dim theta As Double = (0.02 _
                        * Math.Sqrt((Math.Pow(deltaX, 2) + Math.Pow(deltaY, 2))))


            ' When DataContext is Nothing the rotation is skipped, but the drag position is still
            ' updated.
            CType(Me.DataContext, LODViewModel)?.RotateView(phi, theta)

            Me._mouseLastPos = mouseCurrentPos
        End If

    End Sub

    Private Sub Grid_MouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs)

        ' Negating the delta makes a forward notch of 120 into a distance of -0.6, and a backward
        ' notch into +0.6.
        Dim distance = Decimal.Divide(-1 * e.Delta, 200)

        CType(Me.DataContext, LODViewModel)?.ZoomView(distance)

    End Sub

    Private Sub viewport_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The mesh is built once the viewport exists, because the mesh sections are read from the
        ' _meshSections items.
        Me.LoadMesh
    End Sub

    Private Sub viewport_DataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        ' A new view model means new sections and a new Transform, so every model is rebuilt
        ' against it.
        Me.LoadMesh
    End Sub

    Private Sub LoadMesh()
        ' Clearing first keeps repeated loads from stacking duplicate meshes and axes.
        _modelGroup.Children.Clear()
        ' The collapsed ItemsControl holds the view model's MeshSections; each becomes a model,
        ' then the axes are added.
        Dim renderViewModel As Renders.MeshSectionViewModel() = Me._meshSections.Items.SourceCollection.OfType(Of Renders.MeshSectionViewModel)().ToArray
        ' Each section gets its own model, whose geometry, texture and solid colour stay bound to
        ' that section, so later changes to its properties show without a rebuild.
        For i As Integer = 0 To (renderViewModel.Count - 1)
            Dim meshSection As Renders.MeshSectionViewModel = renderViewModel(i)
            Dim geometryModel3D = New GeometryModel3D

            ' All models bind to the same Transform, so one view-model transform moves the meshes
            ' and axes together.
            Dim b = New Binding("Transform")
            b.Source = Me.DataContext
            BindingOperations.SetBinding(geometryModel3D, Model3D.TransformProperty, b)

            Dim mesh = New MeshGeometry3D

            Dim b1 = New Binding("Positions")
            b1.Source = meshSection
            BindingOperations.SetBinding(mesh, MeshGeometry3D.PositionsProperty, b1)

            Dim b2 = New Binding("Normals")
            b2.Source = meshSection
            BindingOperations.SetBinding(mesh, MeshGeometry3D.NormalsProperty, b2)

            Dim b3 = New Binding("TriangleIndices")
            b3.Source = meshSection
            BindingOperations.SetBinding(mesh, MeshGeometry3D.TriangleIndicesProperty, b3)

            Dim b4 = New Binding("TextureCoordinates")
            b4.Source = meshSection
            BindingOperations.SetBinding(mesh, MeshGeometry3D.TextureCoordinatesProperty, b4)

            geometryModel3D.Geometry = mesh

            Dim diffuseMat = New DiffuseMaterial
            Dim imageBrush = New ImageBrush
            ' With absolute viewport units and tiling, the texture repeats by the brush's Viewport
            ' size rather than stretching over the mesh.
            imageBrush.ViewportUnits = BrushMappingMode.Absolute
            imageBrush.TileMode = TileMode.Tile

            Dim b5 = New Binding("Texture")
            b5.Source = meshSection
            BindingOperations.SetBinding(imageBrush, ImageBrush.ImageSourceProperty, b5)

            diffuseMat.Brush = imageBrush

            Dim solidMat = New DiffuseMaterial
            Dim solidMatBrush = New SolidColorBrush

            Dim b6 = New Binding("SolidBrush")
            b6.Source = meshSection
            BindingOperations.SetBinding(solidMatBrush, SolidColorBrush.ColorProperty, b6)

            solidMat.Brush = solidMatBrush

            ' The texture material comes first and the solid colour second, so the solid colour is
            ' drawn over the texture.
            Dim matGroup = New MaterialGroup
            matGroup.Children.Add(diffuseMat)
            matGroup.Children.Add(solidMat)
            geometryModel3D.Material = matGroup

            _modelGroup.Children.Add(geometryModel3D)
        Next

        ' The axes are added after the meshes so they sit at the end of the group, with red for X,
        ' green for Y and blue for Z.
        Me._modelGroup.Children.Add(GetAxisGeometry(Colors.Red, Axis.X, "XAxisPositions"))
        Me._modelGroup.Children.Add(GetAxisGeometry(Colors.Green, Axis.Y, "YAxisPositions"))
        Me._modelGroup.Children.Add(GetAxisGeometry(Colors.Blue, Axis.Z, "ZAxisPositions"))

        ' Runs after the axis models exist, so the positions the view model produces reach their
        ' bindings.
        CType(Me.DataContext, LODViewModel)?.UpdateAxes()

    End Sub

    ''' <summary>
    ''' Builds one axis model whose positions come from the named view-model property and whose
    ''' triangles come from AxisTriangleIndices.
    ''' </summary>
    Private Function GetAxisGeometry(ByVal color As Color, ByVal axis As Axis, ByVal positionsPropName As String) As GeometryModel3D
        Dim geomModel = New GeometryModel3D

        Dim b = New Binding("Transform")
        b.Source = Me.DataContext
        BindingOperations.SetBinding(geomModel, Model3D.TransformProperty, b)

        Dim mesh = New MeshGeometry3D
        geomModel.Geometry = mesh

        ' These factory values are set before the bindings below are attached to the same
        ' properties.
        mesh.Positions = Renders.AxesFactory.CreateAxisPositions(axis)
        mesh.TriangleIndices = Renders.AxesFactory.CreateAxisTriangleIndices()
        Dim b1 = New Binding(positionsPropName)
        b1.Source = Me.DataContext
        BindingOperations.SetBinding(mesh, MeshGeometry3D.PositionsProperty, b1)

        Dim b3 = New Binding("AxisTriangleIndices")
        b3.Source = Me.DataContext
        BindingOperations.SetBinding(mesh, MeshGeometry3D.TriangleIndicesProperty, b3)

        Dim group = New MaterialGroup

        Dim diffuseMat = New DiffuseMaterial
        Dim diffuseBrush = New SolidColorBrush
        diffuseBrush.Color = color
        diffuseMat.Brush = diffuseBrush
        group.Children.Add(diffuseMat)

        ' The emissive layer in the axis colour keeps each axis visible in that colour whatever
        ' the lighting.
        Dim emissive = New EmissiveMaterial
        Dim emissiveBrush = New SolidColorBrush
        emissiveBrush.Color = color
        emissive.Brush = emissiveBrush
        group.Children.Add(emissive)

        geomModel.Material = group

        Return geomModel
    End Function

End Class
End Namespace
