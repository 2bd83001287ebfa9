' Accumulates statistics over the packages passed to RegisterPackage. It collects material and
' texture ids, both with duplicates and as distinct keys. It also counts how many textures use
' each texture file cache name and each pixel format. Running maxima of local mip sizes and
' compressed chunk sizes are fed in separately through the other Register methods. Clear empties
' the lists and dictionaries so a new pass can start, but it leaves those maxima in place.
Imports UPK.Utils.ExternalStorages
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures

Namespace Utils
Public Class Stats
    Private _textureNames As New List(Of String)
    Private _textureKeys As New List(Of String)
    Private _materialNames As New List(Of String)
    Private _materialKeys As New List(Of String)

    Private _maxCompSize As Integer
    Private _maxUncompSize As Integer
    Private _minLocalMipSize As Integer

    Private _tfcs As New Dictionary(Of String, Integer)
    Private _textureFormats As New Dictionary(Of UPixelFormat, Integer)

    Private _filecacheGuids As New List(Of String)

    Private _maxLocalMipSize As Integer

    ''' <summary>
    ''' This is a running maximum that starts from the Integer default of 0, so zero or negative
    ''' sizes never change it.
    ''' </summary>
    Public Sub RegisterMaxLocalMipSize(size As Integer)
        If size > _maxLocalMipSize Then
            _maxLocalMipSize = size
        End If
    End Sub
    Public Sub PrintMaxLocalMipSize()
    End Sub

    ''' <summary>
    ''' Each limit is tracked on its own, so the two maxima may come from different chunks.
    ''' </summary>
    Public Sub RegisterCompressedChunkSizes(compSize As Integer, uncompSize As Integer)
        If compSize > _maxCompSize Then _maxCompSize = compSize
        If uncompSize > _maxUncompSize Then _maxUncompSize = uncompSize
    End Sub
    Public Sub PrintMaxCompressedChunkSizes()
    End Sub

    Public Sub RegisterPackage(
                    adapter As IPackageAdapter,
                    resolver As IExternalStorageResolver
                              )
        ' Names keep every occurrence while keys keep each id once. Contains is a linear scan, so
        ' the cost grows with the square of the number of distinct ids.
        For i As Integer = 0 To adapter.GetMaterials().Count - 1
            Dim mat = adapter.GetMaterials.ElementAtOrDefault(i)
            Dim debugLevel = UPK.Utils.Debug.CurrentDebugLevel.Value

            _materialNames.Add(mat.Id)
            If Not _materialKeys.Contains(mat.Id) Then _materialKeys.Add(mat.Id)
        Next
        For i As Integer = 0 To adapter.GetTextures().Count - 1
            Dim tex = adapter.GetTextures.ElementAtOrDefault(i)
            Dim debugLevel = UPK.Utils.Debug.CurrentDebugLevel.Value

            _textureNames.Add(tex.Id)
            If Not _textureKeys.Contains(tex.Id) Then _textureKeys.Add(tex.Id)

            Dim tfc = String.Empty
            ' A Nothing TFC name is stored as the empty string. This keeps it usable as a
            ' dictionary key and counts all textures without a file cache under one entry.
            If Not ((tex.GetTFCName(resolver, 0) Is Nothing)) Then tfc = tex.GetTFCName(resolver, 0)
            If _tfcs.ContainsKey(tfc) Then
                _tfcs(tfc) += 1
            Else
                _tfcs.Add(tfc, 1)
            End If
            ' HDR textures are left out of the format tally, although they still count toward TFC
            ' usage above.
            If tex.PixelFormat <> UPixelFormat.HDR Then
                If _textureFormats.ContainsKey(tex.PixelFormat) Then
                    _textureFormats(tex.PixelFormat) += 1
                Else
                    _textureFormats.Add(tex.PixelFormat, 1)
                End If
            End If
            If Not _filecacheGuids.Contains(tex.Id) Then _filecacheGuids.Add(tex.Id)

        Next
    End Sub
    Public Sub Print()
        For Each entry In _tfcs.ToArray().OrderBy(Function(x) x.Key)
            If Not String.IsNullOrEmpty(entry.Key) Then
            End If
        Next

        For Each entry In _textureFormats
        Next
    End Sub

    Public Sub Clear()
        _textureNames.Clear()
        _materialNames.Clear()
        _textureKeys.Clear()
        _materialKeys.Clear()

        _tfcs.Clear()
        _textureFormats.Clear()
        _filecacheGuids.Clear()
    End Sub



End Class
End Namespace
