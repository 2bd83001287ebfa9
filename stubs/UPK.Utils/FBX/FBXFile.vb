' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Text
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes
Imports UPK.Utils.Adapters.Objects.Meshes.Textures

Namespace FBX
    ''' <summary>
    ''' Writes one LOD of a mesh as an ASCII FBX 7.3 file: a mesh model with its vertices, normals,
    ''' UV sets and triangles, one material per material reference of its sections, and the diffuse
    ''' texture of each material, written beside the file by a TextureWriter. The engine's
    ''' left-handed space becomes FBX's right-handed one by negating Y, which also reverses the
    ''' triangles' winding; V becomes 1 - V.
    ''' </summary>
    Public Class FBXFile

        Private Const GeometryId As Long = 1000
        Private Const ModelId As Long = 2000
        Private Const MaterialIds As Long = 3000
        Private Const TextureIds As Long = 4000

        Private _output As TextWriter
        Private _depth As Integer

        Public Sub Write(file As FileInfo, mesh As IMeshAdapter, lod As IMeshLODAdapter, textureWriter As TextureWriter)
            If file Is Nothing Then Throw New ArgumentNullException(NameOf(file))
            If mesh Is Nothing Then Throw New ArgumentNullException(NameOf(mesh))
            If lod Is Nothing Then Throw New ArgumentNullException(NameOf(lod))
            If textureWriter Is Nothing Then Throw New ArgumentNullException(NameOf(textureWriter))

            Dim name = mesh.ObjectId.ToString()
            Dim sections = lod.GetMeshSections().ToArray()
            Dim materials = sections.Select(Function(x) x.MaterialReference).Distinct().ToArray()
            Dim textures = textureWriter.Write(file.Directory)
            Dim textured = materials.Where(Function(x) textures.ContainsKey(x)).ToArray()
            ' The sections share the LOD's vertex buffer, so the first one gives its normals and UVs.
            Dim uvSetCount = If(sections.Length > 0, lod.UVSetCount, 0)

            Dim polygons As New List(Of Integer)
            Dim polygonMaterials As New List(Of Integer)
            For Each section In sections
                Dim indices = section.TriangleIndices.ToArray()
                For i = 0 To indices.Length - 3 Step 3
                    ' The last index of a polygon is written as -index - 1.
                    polygons.AddRange({indices(i), indices(i + 2), -indices(i + 1) - 1})
                    polygonMaterials.Add(Array.IndexOf(materials, section.MaterialReference))
                Next
            Next

            Using output As New StreamWriter(file.FullName, False, New UTF8Encoding(False))
                _output = output
                _depth = 0
                output.WriteLine("; FBX 7.3.0 project file")
                Block("FBXHeaderExtension:", Sub() Lines("FBXHeaderVersion: 1003", "FBXVersion: 7300", "Creator: ""UPK Explorer"""))
                Block("GlobalSettings:",
                      Sub()
                          Lines("Version: 1000")
                          Block("Properties70:",
                                Sub()
                                    For Each axis In {("UpAxis", 2), ("UpAxisSign", 1), ("FrontAxis", 1), ("FrontAxisSign", -1), ("CoordAxis", 0), ("CoordAxisSign", 1)}
                                        Lines($"P: ""{axis.Item1}"", ""int"", ""Integer"", """",{axis.Item2}")
                                    Next
                                End Sub)
                      End Sub)
                Block("Definitions:",
                      Sub()
                          Lines("Version: 100", $"Count: {2 + materials.Length + textured.Length}")
                          For Each definition In {("Model", 1), ("Geometry", 1), ("Material", materials.Length), ("Texture", textured.Length)}
                              Block($"ObjectType: ""{definition.Item1}""", Sub() Lines($"Count: {definition.Item2}"))
                          Next
                      End Sub)
                Block("Objects:",
                      Sub()
                          Block($"Geometry: {GeometryId}, ""Geometry::{name}"", ""Mesh""",
                                Sub()
                                    ArrayLine("Vertices", lod.GetPositions().SelectMany(Function(x) {x.X, -x.Y, x.Z}))
                                    ArrayLine("PolygonVertexIndex", polygons)
                                    Lines("GeometryVersion: 124")
                                    If sections.Length > 0 Then
                                        LayerElement("Normal", 0, "ByVertice", "Direct", "Normals", sections(0).Normals.SelectMany(Function(x) {x.X, -x.Y, x.Z}))
                                    End If
                                    For i = 0 To uvSetCount - 1
                                        LayerElement("UV", i, "ByVertice", "Direct", "UV", sections(0).GetUVs(i).SelectMany(Function(x) {x.U, 1 - x.V}))
                                    Next
                                    LayerElement("Material", 0, "ByPolygon", "IndexToDirect", "Materials", polygonMaterials)
                                    ' Layer 0 holds the normals, the materials and the first UV set; layer i the UV set i.
                                    For i = 0 To Math.Max(uvSetCount, 1) - 1
                                        Dim layer = i
                                        Block($"Layer: {layer}",
                                              Sub()
                                                  Lines("Version: 100")
                                                  Dim elements As New List(Of String)
                                                  If layer = 0 AndAlso sections.Length > 0 Then elements.Add("Normal")
                                                  If layer = 0 Then elements.Add("Material")
                                                  If layer < uvSetCount Then elements.Add("UV")
                                                  For Each element In elements
                                                      Block("LayerElement:", Sub() Lines($"Type: ""LayerElement{element}""", $"TypedIndex: {layer}"))
                                                  Next
                                              End Sub)
                                    Next
                                End Sub)
                          Block($"Model: {ModelId}, ""Model::{name}"", ""Mesh""", Sub() Lines("Version: 232", "Shading: T", "Culling: ""CullingOff"""))
                          For i = 0 To materials.Length - 1
                              Block($"Material: {MaterialIds + i}, ""Material::{materials(i)}"", """"", Sub() Lines("Version: 102", "ShadingModel: ""phong"""))
                          Next
                          For i = 0 To textured.Length - 1
                              Dim texture = textures(textured(i))
                              Block($"Texture: {TextureIds + i}, ""Texture::{Path.GetFileNameWithoutExtension(texture.Name)}"", """"",
                                    Sub() Lines("Type: ""TextureVideoClip""", "Version: 202",
                                                $"FileName: ""{texture.FullName.Replace("\", "/")}""", $"RelativeFilename: ""{texture.Name}"""))
                          Next
                      End Sub)
                Block("Connections:",
                      Sub()
                          Lines($"C: ""OO"",{ModelId},0", $"C: ""OO"",{GeometryId},{ModelId}")
                          For i = 0 To materials.Length - 1
                              Lines($"C: ""OO"",{MaterialIds + i},{ModelId}")
                          Next
                          For i = 0 To textured.Length - 1
                              Lines($"C: ""OP"",{TextureIds + i},{MaterialIds + Array.IndexOf(materials, textured(i))}, ""DiffuseColor""")
                          Next
                      End Sub)
            End Using
        End Sub

        ''' <summary>"header {", what content writes one level deeper, then "}".</summary>
        Private Sub Block(header As String, content As Action)
            Lines(header & " {")
            _depth += 1
            content()
            _depth -= 1
            Lines("}")
        End Sub

        Private Sub Lines(ParamArray values As String())
            For Each value In values
                _output.WriteLine(New String(ControlChars.Tab, _depth) & value)
            Next
        End Sub

        Private Sub ArrayLine(Of T)(arrayName As String, values As IEnumerable(Of T))
            Dim texts = values.Select(Function(x) Convert.ToString(x, CultureInfo.InvariantCulture)).ToArray()
            Block($"{arrayName}: *{texts.Length}", Sub() Lines("a: " & String.Join(",", texts)))
        End Sub

        Private Sub LayerElement(Of T)(kind As String, index As Integer, mapping As String, reference As String, arrayName As String, values As IEnumerable(Of T))
            Block($"LayerElement{kind}: {index}",
                  Sub()
                      Lines("Version: 101", $"MappingInformationType: ""{mapping}""", $"ReferenceInformationType: ""{reference}""")
                      ArrayLine(arrayName, values)
                  End Sub)
        End Sub

    End Class
End Namespace
