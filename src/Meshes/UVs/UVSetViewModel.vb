' Builds a wireframe of one UV channel across a set of mesh sections. The constructor stores the
' channel index and the sections, then starts InitializeAsync. InitializeAsync runs LoadRenderData
' on a worker task, turns the triangle edges it returns into a StreamGeometry and, when there are
' few enough tiles, also builds a grid geometry, and then raises change notifications.
' LoadRenderData gathers three UVs per triangle and fits the whole UV range into a square canvas
' split into equal tiles. It keeps edges in triangle order and flags the first copy of each edge,
' so an edge shared by two triangles is drawn once.
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports UPK.Presentation
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Core.Meshes

Namespace Meshes.UVs
  Public Class UVSetViewModel
    Inherits ViewModelBase

    Public Sub New(index As Integer, meshSections As IEnumerable(Of IMeshSectionAdapter))
      _Index = index
      _meshSections = meshSections

      InitializeAsync()
    End Sub
    ''' <summary>
    ''' Side length in pixels of the square canvas that all tiles are fitted into; both canvas-size
    ''' properties report it, and the 16-bit point keys in RenderSegment rely on it staying small.
    ''' </summary>
    Private _canvasSize As Double = 2048.0R
    Private ReadOnly _meshSections As IEnumerable(Of IMeshSectionAdapter)
    Private _isInitialized As Boolean

    Public ReadOnly Property Index As Integer
    Public ReadOnly Property UVGeometry As StreamGeometry
    Public ReadOnly Property BoundGeometry As StreamGeometry
    Public ReadOnly Property Image As RenderTargetBitmap
    Public ReadOnly Property CanvasSizeU As Double
    Public ReadOnly Property CanvasSizeV As Double

    Private Function LoadRenderData() As RenderData
      Dim uvs As New List(Of FMeshUVFloat)
      For Each meshsection In _meshSections
        Dim data = meshsection.GetUVs(Index)
        Dim meshFaces = meshsection.TriangleIndices

        ' Only whole triangles are read; when the index count is not a multiple of three, the last
        ' one or two indices are dropped. Each triangle adds its three UVs in corner order, and
        ' the second loop and InitializeAsync both rely on that layout.
        For i = 0 To meshFaces.Count() \ 3 - 1
          Dim v1Index As Integer = meshFaces.ElementAtOrDefault(3 * i)
          Dim v2Index As Integer = meshFaces.ElementAtOrDefault(3 * i + 1)
          Dim v3Index As Integer = meshFaces.ElementAtOrDefault(3 * i + 2)

          Dim uv1 = data.ElementAtOrDefault(v1Index)
          Dim uv2 = data.ElementAtOrDefault(v2Index)
          Dim uv3 = data.ElementAtOrDefault(v3Index)

          uvs.Add(uv1)
          uvs.Add(uv2)
          uvs.Add(uv3)
        Next
      Next

      Dim renderSegments As New List(Of RenderSegment)
      Dim tileSize = _canvasSize
      Dim tileCount As Integer = 1
      If uvs.Any() Then
        Dim uOrigin = uvs.Min(Function(x) x.U)
        Dim vOrigin = uvs.Min(Function(x) x.V)
        Dim uMax = uvs.Max(Function(x) x.U)
        Dim vMax = uvs.Max(Function(x) x.V)

        Dim originU = GetFloor(uOrigin)
        Dim originV = GetFloor(vOrigin)
        ' The range is widened to whole tiles: for U running from -0.5 to 1.3, the origin is -1
        ' and the count is 2 - (-1) = 3. The Max with 1 keeps a degenerate range, such as every U
        ' being exactly 0, at one tile.
        Dim tileXCount = Math.Max(GetCeiling(uMax) - originU, 1)
        Dim tileYCount = Math.Max(GetCeiling(vMax) - originV, 1)

        ' The larger count is used in both directions, so tiles stay square: with 3 by 1 tiles,
        ' tileCount is 3 and tileSize is 2048 / 3, about 682.67 pixels.
        tileCount = Math.Max(tileXCount, tileYCount)
        tileSize = _canvasSize / tileCount

        Dim keys As New List(Of ULong)
        For i = 0 To uvs.Count() \ 3 - 1
          Dim v1P = CreatePoint(uvs(3 * i), originU, originV, tileSize)
          Dim v2P = CreatePoint(uvs(3 * i + 1), originU, originV, tileSize)
          Dim v3P = CreatePoint(uvs(3 * i + 2), originU, originV, tileSize)

          AddSegment(keys, renderSegments, v1P, v2P)
          AddSegment(keys, renderSegments, v2P, v3P)
          AddSegment(keys, renderSegments, v3P, v1P)
        Next
      End If

      Return New RenderData() With {
        .Segments = renderSegments,
        .TileCount = tileCount,
        .TileSize = tileSize
      }
    End Function

    ''' <summary>
    ''' Maps a UV to canvas pixels relative to the floored origin, so the result is never negative,
    ''' which the unsigned conversion in RenderSegment needs. Rounding to whole pixels gives equal
    ''' corners equal keys. Example: (0.25, 0.5) with origin 0,0 and tile size 2048 gives (512,
    ''' 1024).
    ''' </summary>
    Private Function CreatePoint(uv As FMeshUVFloat, originU As Integer, originV As Integer, tileSize As Double) As Windows.Point
      Dim x = Math.Round((uv.U - originU) * tileSize, 0)
      Dim y = Math.Round((uv.V - originV) * tileSize, 0)

      Return New Windows.Point(x, y)
    End Function

    Private Function GetCeiling(value As Single) As Integer
      Return Math.Ceiling(value)
    End Function

    Private Function GetFloor(value As Single) As Integer
      Return Math.Floor(value)
    End Function


    ''' <summary>
    ''' Every segment is appended, duplicates included, so the list keeps exactly three segments per
    ''' triangle; only the first segment with a given key gets MustRender.
    ''' </summary>
    Private Sub AddSegment(keys As List(Of ULong), renderSegments As List(Of RenderSegment), p1 As Windows.Point, p2 As Windows.Point)
      Dim seg As New RenderSegment(p1, p2)
      Dim newLine = Not keys.Contains(seg.Key)
      seg.MustRender = newLine
      If newLine Then keys.Add(seg.Key)
      renderSegments.Add(seg)
    End Sub


    Private Class RenderData
      Public Property Segments As IEnumerable(Of RenderSegment)
      Public Property TileSize As Double
      Public Property TileCount As Integer
    End Class
    Private Class RenderSegment
      ''' <summary>
      ''' Each point is keyed by its whole-unit coordinates (16 bits each, the canvas being 2048
      ''' wide); the edge key puts the smaller point key first, so both directions of an edge, as
      ''' two neighbouring triangles draw it, give the same key.
      ''' </summary>
      Public Sub New(p1 As Windows.Point, p2 As Windows.Point)
        _P1 = p1
        _P2 = p2
        Dim key1 = (CULng(p1.X) << 16) Or CULng(p1.Y)
        Dim key2 = (CULng(p2.X) << 16) Or CULng(p2.Y)
        _Key = (Math.Min(key1, key2) << 32) Or Math.Max(key1, key2)
      End Sub
      Public ReadOnly Property Key As ULong
      Public ReadOnly Property P1 As Windows.Point
      Public ReadOnly Property P2 As Windows.Point
      Public Property MustRender As Boolean
    End Class

    Public Async Function InitializeAsync() As Task
      If _isInitialized Then Return

      Dim data = Await Task.Run(Function() LoadRenderData())

      Dim uvGeometry As New StreamGeometry()
      Using ctx = uvGeometry.Open()
        ' Each triangle becomes one unfilled figure. Segment 3i runs v1 to v2, 3i+1 runs v2 to v3,
        ' and 3i+2 runs v3 back to v1. Each line is stroked by its own segment's flag, and the
        ' figure is closed, which draws the closing edge, only when the third segment is new.
        For i = 0 To data.Segments.Count() \ 3 - 1
          Dim v1 = data.Segments(3 * i)
          Dim v2 = data.Segments(3 * i + 1)
          Dim v3 = data.Segments(3 * i + 2)
          ctx.BeginFigure(v1.P1, False, v3.MustRender)
          ctx.LineTo(v2.P1, v1.MustRender, False)
          ctx.LineTo(v3.P1, v2.MustRender, False)
        Next
      End Using
      _UVGeometry = uvGeometry

      ' tiles geoemtry (not enough performant)
      ' Only create bound geometry for maximum 256 tiles
      ' might be too much at higher counts
      If data.TileCount <= 256 Then

        ' Above 256 tiles this block is skipped, and BoundGeometry is not assigned.
        Dim boundGeometry As New StreamGeometry()
        Using ctx = boundGeometry.Open()
          ' Draws TileCount - 1 inner lines per direction; with 3 tiles of about 682.67 pixels,
          ' the lines sit near 682.67 and 1365.33 and each spans 0 to 2048.
          For i = 1 To data.TileCount - 1
            ' This loop draws horizontal lines at height i times the tile size. The next loop
            ' draws vertical ones.
            ctx.BeginFigure(New Windows.Point(0.0R, i * data.TileSize), False, True)
            ctx.LineTo(New Windows.Point(data.TileCount * data.TileSize, i * data.TileSize), True, False)
          Next
          For i = 1 To data.TileCount - 1
            ctx.BeginFigure(New Windows.Point(i * data.TileSize, 0.0R), False, True)
            ctx.LineTo(New Windows.Point(i * data.TileSize, data.TileCount * data.TileSize), True, False)
          Next
        End Using
        _BoundGeometry = boundGeometry
      End If

      ' Notifications are raised only after every backing field has been assigned.
      _CanvasSizeU = _canvasSize
      _CanvasSizeV = _canvasSize
      OnPropertyChanged(NameOf(CanvasSizeU))
      OnPropertyChanged(NameOf(CanvasSizeV))
      OnPropertyChanged(NameOf(UVGeometry))
      OnPropertyChanged(NameOf(BoundGeometry))

      _isInitialized = True
    End Function

  End Class

End Namespace
