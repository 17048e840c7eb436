' Builds the glTF 2.0 JSON text that describes a packed binary buffer, and runs a temporary
' exploded-view GLB export of a SolidWorks assembly. The JSON writer emits each top-level glTF
' array in a fixed order from prepared node, mesh, material and texture lists, so the accessor and
' bufferView indexes stored in those lists must already match that emission order. The exploded
' export first picks and shows an exploded view, then runs the shared GLB export in a static
' exploded mode. A Finally block then clears the mode and restores the assembly's earlier exploded
' state. Preparation and restoration share one EstadoVistaExplosionadaOriginal record holding the
' model, the chosen view and what was shown before.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Diagnostics
Imports System.Web.Script.Serialization

Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Partial Public Class PRIVORIXExport

#Region "Atributos"

    ' Configuracion de la vista explosionada para la exportacion actual

    ' Guarda información auxiliar de depuración sobre la exportación explosionada

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Writes the JSON by hand into a StringBuilder rather than through a serializer. Each array
    ''' element after the first is preceded by a "," line, and each element closes with Append
    ''' instead of AppendLine, so the closing bracket can follow on a fresh line. Index fields are
    ''' written exactly as given and are never checked. Node children, mesh and material references,
    ''' accessor and bufferView indexes must all point to positions in the arrays this method emits.
    ''' </summary>
    Private Function GenerateHierarchicalGLTFJson(sceneName As String,
                                                  transformMatrix As List(Of Single),
                                                  swModel As ModelDoc2,
                                                  isAssembly As Boolean,
                                                  meshInfos As List(Of MeshInfo),
                                                  hierarchicalNodes As List(Of HierarchicalNode),
                                                  orderedMaterials As List(Of MaterialDescriptor),
                                                  finalVertexOffset As Integer,
                                                  finalNormalOffset As Integer,
                                                  finalTexcoordOffset As Integer,
                                                  finalIndexOffsetByte As Integer,
                                                  binData As Byte(),
                                                  textureResources As List(Of TextureResource)) As String
        Dim sb As New StringBuilder()

        sb.AppendLine("{")

        ' === ASSET ===
        sb.AppendLine("  ""asset"": {")
        ' The glTF version field must be "2.0" for loaders to accept the asset; the generator
        ' string is only informational.
        sb.AppendLine("    ""generator"": ""SOLIDWORKSGLTF"",")
        sb.AppendLine("    ""version"": ""2.0""")
        sb.AppendLine("  },")

        ' === SCENE ===
        sb.AppendLine("  ""scene"": 0,")
        sb.AppendLine("  ""scenes"": [")
        sb.AppendLine("    {")
        sb.AppendLine($"      ""name"": ""{EscapeJsonString(sceneName)}"",")
        ' Lists the first two entries of the nodes array as scene roots. It is not computed from
        ' hierarchicalNodes, so the prepared list must place its top-level nodes at positions 0
        ' and 1.
        sb.AppendLine("      ""nodes"": [0, 1]")
        sb.AppendLine("    }")
        sb.AppendLine("  ],")

        ' === NODES (jerarquía) ===
        sb.AppendLine("  ""nodes"": [")

        ' Nodes are written in list order and children are referenced by integer, so each node's
        ' position in hierarchicalNodes is its glTF index.
        For nodeIdx As Integer = 0 To hierarchicalNodes.Count - 1
            If nodeIdx > 0 Then sb.AppendLine(",")

            Dim node = hierarchicalNodes(nodeIdx)

            sb.AppendLine("    {")

            ' === NODO ROOT (nodo 0 = ensamblaje principal) ===
            If node.Index = 0 Then
                ' The root is recognised by node.Index = 0, not by its loop position. It receives
                ' the caller's global transform and the single camera. glTF reads the 16 values as
                ' a column-major matrix, so transformMatrix must already be in that order.
                sb.AppendLine("      ""matrix"": [")
                ' Invariant culture keeps "." as the decimal separator, because a Spanish locale
                ' would write 0,5 and break the JSON. The "0.000000" format rounds to six
                ' decimals, so 0.5 becomes "0.500000" and 0.0000004 becomes "0.000000".
                sb.AppendLine($"        {transformMatrix(0).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {transformMatrix(1).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {transformMatrix(2).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {transformMatrix(3).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)},")
                sb.AppendLine($"        {transformMatrix(4).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {transformMatrix(5).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {transformMatrix(6).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {transformMatrix(7).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)},")
                sb.AppendLine($"        {transformMatrix(8).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {transformMatrix(9).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {transformMatrix(10).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {transformMatrix(11).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)},")
                sb.AppendLine($"        {transformMatrix(12).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {transformMatrix(13).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {transformMatrix(14).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {transformMatrix(15).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}")
                sb.AppendLine("      ],")
                sb.AppendLine("      ""camera"": 0,")
                sb.AppendLine($"      ""name"": ""{EscapeJsonString(node.Name)}""")

                ' === NODO CON HIJOS (intermedio de la jerarquía) ===
            ElseIf node.Children.Count > 0 Then
                ' Joins the integer child indexes, for example {2, 3, 5} becomes "2, 3, 5".
                ' Intermediate nodes get no matrix, so they keep the glTF identity transform and
                ' their children are placed in their parent's space.
                Dim childrenStr = String.Join(", ", node.Children)
                sb.AppendLine($"      ""children"": [{childrenStr}],")
                sb.AppendLine($"      ""name"": ""{EscapeJsonString(node.Name)}""")

                ' === NODO GEOMETRÍA (hoja con malla) ===
            ElseIf node.MeshIndex >= 0 AndAlso node.ComponentData IsNot Nothing Then
                ' Obtener la transformacion correcta del nodo
                Dim t = node.Transform
                ' A leaf node carries its own transform from node.Transform, again written as 16
                ' column-major values with six decimals.
                sb.AppendLine("      ""matrix"": [")
                sb.AppendLine($"        {t(0).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {t(1).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {t(2).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {t(3).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)},")
                sb.AppendLine($"        {t(4).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {t(5).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {t(6).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {t(7).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)},")
                sb.AppendLine($"        {t(8).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {t(9).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {t(10).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {t(11).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)},")
                sb.AppendLine($"        {t(12).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {t(13).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {t(14).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {t(15).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}")
                sb.AppendLine("      ],")
                ' MeshIndex is the position of this node's entry in meshInfos, which is written
                ' later in the same order.
                sb.AppendLine($"      ""mesh"": {node.MeshIndex},")
                sb.AppendLine($"      ""name"": ""{EscapeJsonString(node.Name)}""")

                ' Nodo placeholder (no debería ocurrir, pero por seguridad)
            Else
                ' A node that is not the root, has no children and lacks a mesh or ComponentData
                ' is written with only its name, so it has no transform, mesh or camera.
                sb.AppendLine($"      ""name"": ""{EscapeJsonString(node.Name)}""")
            End If
            ' Every branch above ends with a name line that has no trailing comma. The extras
            ' block therefore adds its own separating comma on a separate line, which is still
            ' valid JSON.
            If Not String.IsNullOrWhiteSpace(node.OccurrenceKey) Then
                sb.AppendLine(",")
                sb.AppendLine("      ""extras"": {")
                ' Stores the occurrence key under extras, where glTF allows application data, so
                ' viewers can map a node back to its assembly occurrence.
                sb.AppendLine($"        ""privorixOccurrenceKey"": ""{EscapeJsonString(node.OccurrenceKey)}""")
                sb.AppendLine("      }")
            End If
            sb.Append("    }")
        Next

        sb.AppendLine()
        sb.AppendLine("  ],")

        ' === CAMERAS ===
        sb.AppendLine("  ""cameras"": [")
        ' A single orthographic camera with fixed magnifications and clip range occupies camera
        ' index 0, the index the root node references.
        sb.AppendLine("    {")
        sb.AppendLine("      ""type"": ""orthographic"",")
        sb.AppendLine("      ""orthographic"": {")
        sb.AppendLine("        ""xmag"": 1,")
        sb.AppendLine("        ""ymag"": 1,")
        sb.AppendLine("        ""zfar"": 100,")
        sb.AppendLine("        ""znear"": 0.01")
        sb.AppendLine("      }")
        sb.AppendLine("    }")
        sb.AppendLine("  ],")

        ' === MESHES ===
        sb.AppendLine("  ""meshes"": [")
        ' Writes one mesh per MeshInfo. Each primitive references the accessors by the indexes
        ' stored in PrimitiveInfo, and those indexes must follow the accessor order written below.
        For meshIdx As Integer = 0 To meshInfos.Count - 1
            If meshIdx > 0 Then sb.AppendLine(",")

            sb.AppendLine("    {")
            sb.AppendLine("      ""primitives"": [")

            For primIdx As Integer = 0 To meshInfos(meshIdx).PrimitiveInfos.Count - 1
                Dim pInfo As PrimitiveInfo = meshInfos(meshIdx).PrimitiveInfos(primIdx)

                If primIdx > 0 Then sb.AppendLine(",")

                sb.AppendLine("        {")
                sb.AppendLine("          ""attributes"": {")
                sb.AppendLine($"            ""POSITION"": {pInfo.PositionAccessorIndex},")

                ' Si tiene texcoords, incluir NORMAL y TEXCOORD_0, sino solo NORMAL
                If pInfo.HasTexcoords Then
                    sb.AppendLine($"            ""NORMAL"": {pInfo.NormalAccessorIndex},")
                    sb.AppendLine($"            ""TEXCOORD_0"": {pInfo.TexcoordAccessorIndex}")
                Else
                    sb.AppendLine($"            ""NORMAL"": {pInfo.NormalAccessorIndex}")
                End If

                sb.AppendLine("          },")
                sb.AppendLine($"          ""indices"": {pInfo.IndexAccessorIndex},")
                ' glTF mode 4 is TRIANGLES, so every three indices form one face.
                sb.AppendLine("          ""mode"": 4,")
                ' The material index must be a position in orderedMaterials, which is emitted in
                ' list order below.
                sb.AppendLine($"          ""material"": {pInfo.Primitive.Material.MaterialIndex}")
                sb.Append("        }")
            Next

            sb.AppendLine("      ]")
            sb.Append("    }")
        Next

        sb.AppendLine()
        sb.AppendLine("  ],")

        ' === ACCESSORS ===
        sb.AppendLine("  ""accessors"": [")

        ' Per primitive, accessors are written as index, position, normal, then texcoord when
        ' present. For two primitives without texcoords, that gives indexes 0 to 3 for the first
        ' and 4 to 7 for the second. The accessor indexes referenced in the meshes section must
        ' have been assigned in this same order.
        Dim isFirstAccessor = True
        For Each meshInfo In meshInfos
            For Each pInfo In meshInfo.PrimitiveInfos
                If Not isFirstAccessor Then sb.AppendLine(",")

                ' Index accessor
                sb.AppendLine("    {")
                sb.AppendLine($"      ""bufferView"": {pInfo.IndexBufferViewIndex},")
                sb.AppendLine("      ""byteOffset"": 0,")
                ' The index component type comes from PrimitiveInfo, so the bytes in the index
                ' section must use that width.
                sb.AppendLine($"      ""componentType"": {pInfo.IndexComponentType},")
                sb.AppendLine($"      ""count"": {pInfo.Primitive.Indices.Count},")
                sb.AppendLine("      ""type"": ""SCALAR""")
                sb.AppendLine("    },")

                ' Position accessor
                sb.AppendLine("    {")
                sb.AppendLine($"      ""bufferView"": {pInfo.PositionBufferViewIndex},")
                sb.AppendLine("      ""byteOffset"": 0,")
                ' 5126 is the glTF code for 32-bit float components.
                sb.AppendLine("      ""componentType"": 5126,") ' FLOAT
                ' Vertices is a flat x, y, z float list, so the count is a third of its length; 9
                ' floats give 3 positions. Integer division drops any leftover values.
                sb.AppendLine($"      ""count"": {pInfo.Primitive.Vertices.Count \ 3},")
                sb.AppendLine("      ""type"": ""VEC3"",")
                ' glTF requires min and max on POSITION accessors. They use an eight-digit
                ' exponent form, so 12.5 is written as "1.25000000e+01", and invariant culture
                ' keeps the "." separator.
                sb.AppendLine($"      ""min"": [{pInfo.Primitive.MinX.ToString("0.00000000e+00", Globalization.CultureInfo.InvariantCulture)}, {pInfo.Primitive.MinY.ToString("0.00000000e+00", Globalization.CultureInfo.InvariantCulture)}, {pInfo.Primitive.MinZ.ToString("0.00000000e+00", Globalization.CultureInfo.InvariantCulture)}],")
                sb.AppendLine($"      ""max"": [{pInfo.Primitive.MaxX.ToString("0.00000000e+00", Globalization.CultureInfo.InvariantCulture)}, {pInfo.Primitive.MaxY.ToString("0.00000000e+00", Globalization.CultureInfo.InvariantCulture)}, {pInfo.Primitive.MaxZ.ToString("0.00000000e+00", Globalization.CultureInfo.InvariantCulture)}]")
                sb.AppendLine("    },")

                ' Normal accessor
                sb.AppendLine("    {")
                sb.AppendLine($"      ""bufferView"": {pInfo.NormalBufferViewIndex},")
                sb.AppendLine("      ""byteOffset"": 0,")
                sb.AppendLine("      ""componentType"": 5126,") ' FLOAT
                ' Normals are also flat x, y, z triples, so 9 floats give a count of 3, matching
                ' the position count when every vertex has a normal.
                sb.AppendLine($"      ""count"": {pInfo.Primitive.Normals.Count \ 3},")
                sb.AppendLine("      ""type"": ""VEC3""")
                ' The normal accessor is closed with "}," only when a texcoord accessor follows.
                ' Otherwise it ends with Append, so the next primitive's leading comma or the
                ' closing bracket attaches correctly.
                If pInfo.HasTexcoords Then
                    sb.AppendLine("    },")
                    ' TexCoord accessor (solo si existe)
                    sb.AppendLine("    {")
                    sb.AppendLine($"      ""bufferView"": {pInfo.TexcoordBufferViewIndex},")
                    sb.AppendLine("      ""byteOffset"": 0,")
                    sb.AppendLine("      ""componentType"": 5126,") ' FLOAT
                    ' Texcoords are flat u, v pairs, so 8 floats give 4 coordinates.
                    sb.AppendLine($"      ""count"": {pInfo.Primitive.Texcoords.Count \ 2},")
                    sb.AppendLine("      ""type"": ""VEC2""")
                    sb.Append("    }")
                Else
                    sb.Append("    }")
                End If
                isFirstAccessor = False
            Next
        Next

        sb.AppendLine()
        sb.AppendLine("  ],")

        ' === MATERIALS ===
        sb.AppendLine("  ""materials"": [")

        ' Materials are written in the order of orderedMaterials, which is the order the primitive
        ' material indexes refer to.
        For i As Integer = 0 To orderedMaterials.Count - 1
            If i > 0 Then sb.AppendLine(",")

            Dim mat = orderedMaterials(i)

            sb.AppendLine("    {")
            sb.AppendLine($"      ""name"": ""{EscapeJsonString(mat.Name)}"",")
            sb.AppendLine("      ""pbrMetallicRoughness"": {")
            ' Clamp01 limits the color and alpha values written here to the range 0 to 1.
            sb.AppendLine($"        ""baseColorFactor"": [{Clamp01(mat.R).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {Clamp01(mat.G).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {Clamp01(mat.B).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}, {Clamp01(mat.Alpha).ToString("0.000000", Globalization.CultureInfo.InvariantCulture)}],")
            ' Optional texture entries end with a comma and sit before metallicFactor and
            ' roughnessFactor, which always close the pbrMetallicRoughness object. Their indexes
            ' refer to the textures array written later.
            If mat.BaseColorTextureIndex >= 0 Then
                sb.AppendLine($"        ""baseColorTexture"": {{ ""index"": {mat.BaseColorTextureIndex} }},")
            End If
            If mat.MetallicRoughnessTextureIndex >= 0 Then
                sb.AppendLine($"        ""metallicRoughnessTexture"": {{ ""index"": {mat.MetallicRoughnessTextureIndex} }},")
            End If
            ' Metallic and roughness are written with two decimals and are not clamped, so 0.456
            ' becomes "0.46".
            sb.AppendLine($"        ""metallicFactor"": {mat.Metallic.ToString("0.00", Globalization.CultureInfo.InvariantCulture)},")
            sb.AppendLine($"        ""roughnessFactor"": {mat.Roughness.ToString("0.00", Globalization.CultureInfo.InvariantCulture)}")
            sb.AppendLine("      }")
            ' Extra material properties follow the closed pbrMetallicRoughness object, and each
            ' adds its own leading comma line.
            If mat.NormalTextureIndex >= 0 Then
                sb.AppendLine(",")
                sb.AppendLine($"      ""normalTexture"": {{ ""index"": {mat.NormalTextureIndex} }}")
            End If
            ' Blending is chosen from the raw Alpha value: 0.5 turns on BLEND, while 1.0 or 0.9995
            ' leave glTF's default OPAQUE mode.
            If mat.Alpha < 0.999 Then
                sb.AppendLine(",")
                sb.AppendLine("      ""alphaMode"": ""BLEND""")
            End If
            If mat.DoubleSided Then
                sb.AppendLine(",")
                sb.AppendLine("      ""doubleSided"": true")
            End If
            sb.Append("    }")
        Next

        sb.AppendLine()
        sb.AppendLine("  ],")

        ' The samplers, textures and images arrays are written only when there is at least one
        ' texture resource. Any material texture index therefore needs a non-empty
        ' textureResources list.
        If textureResources IsNot Nothing AndAlso textureResources.Count > 0 Then
            sb.AppendLine("  ""samplers"": [")
            sb.AppendLine("    {")
            ' These are glTF sampler codes: 9729 is LINEAR magnification, 9987 is
            ' LINEAR_MIPMAP_LINEAR minification and 10497 is REPEAT wrapping on both axes.
            sb.AppendLine("      ""magFilter"": 9729,")
            sb.AppendLine("      ""minFilter"": 9987,")
            sb.AppendLine("      ""wrapS"": 10497,")
            sb.AppendLine("      ""wrapT"": 10497")
            sb.AppendLine("    }")
            sb.AppendLine("  ],")

            sb.AppendLine("  ""textures"": [")
            For textureIdx As Integer = 0 To textureResources.Count - 1
                Dim textureResource = textureResources(textureIdx)
                If textureIdx > 0 Then sb.AppendLine(",")
                sb.AppendLine("    {")
                ' Only one sampler is emitted, so SamplerIndex must be 0 to resolve.
                sb.AppendLine($"      ""sampler"": {textureResource.SamplerIndex},")
                sb.AppendLine($"      ""source"": {textureResource.ImageIndex}")
                sb.Append("    }")
            Next
            sb.AppendLine()
            sb.AppendLine("  ],")

            sb.AppendLine("  ""images"": [")
            For textureIdx As Integer = 0 To textureResources.Count - 1
                Dim textureResource = textureResources(textureIdx)
                If textureIdx > 0 Then sb.AppendLine(",")
                sb.AppendLine("    {")
                ' Each image points to a bufferView inside the same binary buffer rather than a
                ' uri, so mimeType is required for loaders to decode it.
                sb.AppendLine($"      ""mimeType"": ""{EscapeJsonString(textureResource.MimeType)}"",")
                sb.AppendLine($"      ""bufferView"": {textureResource.BufferViewIndex}")
                sb.Append("    }")
            Next
            sb.AppendLine()
            sb.AppendLine("  ],")
        End If

        ' === BUFFER VIEWS ===
        sb.AppendLine("  ""bufferViews"": [")

        ' Buffer views are written per primitive as vertices, normals, optional texcoords, then
        ' indices, with all texture views after the geometry. The BufferViewIndex values used by
        ' accessors and images must follow this order.
        Dim isFirstBufferView = True
        For Each meshInfo In meshInfos
            For Each pInfo In meshInfo.PrimitiveInfos
                If Not isFirstBufferView Then sb.AppendLine(",")

                ' Vertices
                sb.AppendLine("    {")
                sb.AppendLine("      ""buffer"": 0,")
                ' Each geometry section starts at a base offset within binData, and the
                ' per-primitive offset is relative to that base. A final offset of 4096 plus a
                ' VertexOffset of 120 gives a byteOffset of 4216.
                sb.AppendLine($"      ""byteOffset"": {finalVertexOffset + pInfo.VertexOffset},")
                sb.AppendLine($"      ""byteLength"": {pInfo.VertexLength},")
                ' A stride of 12 bytes is three 4-byte floats per vertex. The texcoord view below
                ' uses 8 bytes for two floats.
                sb.AppendLine("      ""byteStride"": 12,")
                ' 34962 is ARRAY_BUFFER, the target for vertex attribute data.
                sb.AppendLine("      ""target"": 34962")
                sb.AppendLine("    },")

                ' Normals
                sb.AppendLine("    {")
                sb.AppendLine("      ""buffer"": 0,")
                sb.AppendLine($"      ""byteOffset"": {finalNormalOffset + pInfo.NormalOffset},")
                sb.AppendLine($"      ""byteLength"": {pInfo.NormalLength},")
                sb.AppendLine("      ""byteStride"": 12,")
                sb.AppendLine("      ""target"": 34962")
                sb.AppendLine("    },")

                ' Texcoords (si existe)
                If pInfo.HasTexcoords Then
                    sb.AppendLine("    {")
                    sb.AppendLine("      ""buffer"": 0,")
                    sb.AppendLine($"      ""byteOffset"": {finalTexcoordOffset + pInfo.TexcoordOffset},")
                    sb.AppendLine($"      ""byteLength"": {pInfo.TexcoordLength},")
                    sb.AppendLine("      ""byteStride"": 8,")
                    sb.AppendLine("      ""target"": 34962")
                    sb.AppendLine("    },")
                End If

                ' Indices
                sb.AppendLine("    {")
                sb.AppendLine("      ""buffer"": 0,")
                ' Index views carry no byteStride, because glTF only allows a stride on vertex
                ' attribute views. Their target is 34963, ELEMENT_ARRAY_BUFFER.
                sb.AppendLine($"      ""byteOffset"": {finalIndexOffsetByte + pInfo.IndexOffset},")
                sb.AppendLine($"      ""byteLength"": {pInfo.IndexLength},")
                sb.AppendLine("      ""target"": 34963")
                sb.Append("    }")

                isFirstBufferView = False
            Next
        Next

        ' Texture views follow all geometry views and use BufferOffset as an absolute position in
        ' binData, with no section base added. They have no target because they hold image bytes.
        If textureResources IsNot Nothing Then
            For Each textureResource In textureResources
                ' isFirstBufferView is shared with the geometry loop, so the first texture view
                ' still gets a leading comma when geometry views precede it.
                If Not isFirstBufferView Then sb.AppendLine(",")
                sb.AppendLine("    {")
                sb.AppendLine("      ""buffer"": 0,")
                sb.AppendLine($"      ""byteOffset"": {textureResource.BufferOffset},")
                sb.AppendLine($"      ""byteLength"": {textureResource.BufferLength}")
                sb.Append("    }")
                isFirstBufferView = False
            Next
        End If

        sb.AppendLine()
        sb.AppendLine("  ],")

        ' === BUFFERS ===
        sb.AppendLine("  ""buffers"": [")
        sb.AppendLine("    {")
        ' The single buffer has no uri, so in a GLB container it refers to the binary chunk. Its
        ' byteLength must equal the size of binData.
        sb.AppendLine($"      ""byteLength"": {binData.Length}")
        sb.AppendLine("    }")
        sb.AppendLine("  ]")

        sb.Append("}")

        Dim jsonResult = sb.ToString()

        ' VALIDACIÓN CRÍTICA: Verificar que no haya coma al final antes de }
        If jsonResult.TrimEnd.EndsWith(",") Then
            Debug.Print("ADVERTENCIA: JSON termina con coma - corrigiendo")
            jsonResult = jsonResult.TrimEnd.TrimEnd(","c)
        End If

        Return jsonResult
    End Function

#End Region

    ' Leer y Escribir valores para el acceso externo a estos valores

#Region "Propiedades"

    ''' <summary>
    ''' Names the exploded view to export. When it is blank or whitespace, the preparation step
    ''' picks the active exploded view, or the only view if just one exists. Before lookup the name
    ''' is trimmed and then matched case-insensitively.
    ''' </summary>
    Public Property NombreVistaExplosionadaSeleccionada As String

    ' Devuelve la vista explosionada de la última exportación.
    ' Se utiliza la configuración activa existente de SolidWorks
    Public ReadOnly Property UltimaVistaExplosionadaExportada As String
        Get
            ' Set at the start of each exploded export, before the GLB is produced, so it holds
            ' the chosen view name even if that export later throws.
            Return ultimaVistaExplosionadaExportadaValue
        End Get
    End Property

    ' Numero de transformaciones del arbol procesado
    Public ReadOnly Property UltimasTransformacionesExplosionadasAplicadas As Integer
        Get
            ' Reset to zero at the start of every exploded export, and printed in its Finally
            ' block.
            Return ultimasTransformacionesExplosionadasAplicadasValue
        End Get
    End Property

#End Region

#Region "API Pública - Exportación Explosionada Experimental"

    ''' <summary>
    ''' Order matters here. Preparation validates the model and shows the chosen view, and if it
    ''' throws nothing else has changed yet. After that the static mode is switched on for the
    ''' shared export, and the Finally block always clears it and restores the original view, even
    ''' when the export fails.
    ''' </summary>
    Public Function ExportModelToGlbExploded(swModel As ModelDoc2, Optional outputGlbPath As String = "") As String
        ' If preparation fails after changing the view, it restores the view itself before
        ' rethrowing, so this method never reaches its Try block in that case.
        Dim estado = PrepararVistaExplosionadaParaExportacion(swModel)
        Dim nombreVistaSeleccionada = estado.NombreVistaSeleccionada

        ultimaVistaExplosionadaExportadaValue = nombreVistaSeleccionada
        ultimasTransformacionesExplosionadasAplicadasValue = 0

        ' The mode stays set only while ExportModelToGlbInternal runs. Clearing it in Finally
        ' keeps a later ordinary export from running in exploded mode.
        modoVistaExplosionada = ModoVistaExplosionadaExperimental.Estatico
        Debug.Print("[PRIVORIX EXPERIMENTAL] Exportando vista explosionada: " & nombreVistaSeleccionada)

        Try
            Return ExportModelToGlbInternal(swModel, outputGlbPath, False)
        Finally
            modoVistaExplosionada = ModoVistaExplosionadaExperimental.Ninguno
            RestaurarVistaExplosionadaOriginal(estado)
            Debug.Print("[PRIVORIX EXPERIMENTAL] Transformaciones explosionadas aplicadas: " & UltimasTransformacionesExplosionadasAplicadas.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Validates that the model is an assembly with an active configuration that has at least one
    ''' exploded view. It then resolves which view to use, shows it and returns the prior state
    ''' needed to undo the change.
    ''' </summary>
    Private Function PrepararVistaExplosionadaParaExportacion(swModel As ModelDoc2) As EstadoVistaExplosionadaOriginal
        If swModel Is Nothing Then Throw New ArgumentNullException("swModel")
        ' GetType here is the SolidWorks document type query, compared against the assembly
        ' enumeration value.
        If swModel.GetType() <> swDocumentTypes_e.swDocASSEMBLY Then
            Throw New InvalidOperationException("La exportacion explosionada solo es aplicable a ensamblajes.")
        End If

        Dim swAssembly = TryCast(swModel, AssemblyDoc)
        If swAssembly Is Nothing Then
            Throw New InvalidOperationException("No se pudo acceder al ensamblaje activo.")
        End If

        Dim swConfig = DirectCast(swModel.GetActiveConfiguration(), Configuration)
        Dim nombreConfiguracion = If(swConfig IsNot Nothing, swConfig.Name, "")
        If String.IsNullOrWhiteSpace(nombreConfiguracion) Then
            Throw New InvalidOperationException("No se pudo determinar la configuracion activa del ensamblaje.")
        End If

        Dim vistasExplosionadas = ObtenerVistasExplosionadas(swAssembly, nombreConfiguracion)
        If vistasExplosionadas.Count = 0 Then
            Throw New InvalidOperationException("La configuracion activa no contiene vistas explosionadas.")
        End If

        Dim nombreVistaActivaOriginal As String = ""
        Dim estabaExplosionada As Boolean = False
        Try
            ' IsExploded reports whether an exploded view is shown and fills
            ' nombreVistaActivaOriginal by reference with its name.
            estabaExplosionada = swModel.Extension.IsExploded(nombreVistaActivaOriginal)
        Catch ex As Exception
            Throw New InvalidOperationException("No se pudo comprobar la vista explosionada activa.", ex)
        End Try

        ' Resolves a blank request in order: the currently shown exploded view, then the
        ' configuration's only view, otherwise an error. With views "Explode1" and "Explode2",
        ' nothing shown and nothing requested, it throws.
        Dim nombreVistaSolicitada = If(NombreVistaExplosionadaSeleccionada, "").Trim()
        If String.IsNullOrWhiteSpace(nombreVistaSolicitada) Then
            If estabaExplosionada AndAlso Not String.IsNullOrWhiteSpace(nombreVistaActivaOriginal) Then
                nombreVistaSolicitada = nombreVistaActivaOriginal
            ElseIf vistasExplosionadas.Count = 1 Then
                nombreVistaSolicitada = vistasExplosionadas(0)
            Else
                Throw New InvalidOperationException("La configuracion activa contiene varias vistas explosionadas. Indique cual debe exportarse.")
            End If
        End If

        ' The match is case-insensitive, and the result uses the casing from the configuration's
        ' list, so a request of " explode2 " resolves to "Explode2". Find returns Nothing when no
        ' view matches, which the blank check then rejects.
        Dim nombreVistaSeleccionada = vistasExplosionadas.Find(Function(nombre) String.Equals(nombre, nombreVistaSolicitada, StringComparison.OrdinalIgnoreCase))
        If String.IsNullOrWhiteSpace(nombreVistaSeleccionada) Then
            Throw New InvalidOperationException("La vista explosionada seleccionada no existe en la configuracion activa: " & nombreVistaSolicitada)
        End If

        ' Records what was shown before any change, so restoration can collapse the exported view
        ' and re-show the original one.
        Dim estado = New EstadoVistaExplosionadaOriginal() With {
            .SwModel = swModel,
            .NombreVistaSeleccionada = nombreVistaSeleccionada,
            .EstabaExplosionada = estabaExplosionada,
            .NombreVistaActivaOriginal = If(nombreVistaActivaOriginal, "")
        }

        Try
            ' When the requested view is already shown, both ShowExploded2 calls are skipped.
            Dim esLaMismaVistaActiva = estabaExplosionada AndAlso String.Equals(nombreVistaActivaOriginal, nombreVistaSeleccionada, StringComparison.OrdinalIgnoreCase)

            ' A different exploded view that is currently shown is collapsed first, before the
            ' selected one is shown.
            If estabaExplosionada AndAlso Not esLaMismaVistaActiva AndAlso Not String.IsNullOrWhiteSpace(nombreVistaActivaOriginal) Then
                swAssembly.ShowExploded2(False, nombreVistaActivaOriginal)
            End If

            If Not esLaMismaVistaActiva Then
                ' A False result from showing the selected view is turned into an exception, which
                ' the Catch block below handles by restoring the previous state.
                If Not swAssembly.ShowExploded2(True, nombreVistaSeleccionada) Then
                    Throw New InvalidOperationException("SOLIDWORKS no pudo activar la vista explosionada: " & nombreVistaSeleccionada)
                End If
            End If

            swModel.GraphicsRedraw2()
            Debug.Print("[PRIVORIX EXPLOSIONADO] Vista preparada temporalmente: " & nombreVistaSeleccionada)
            Return estado
        Catch
            ' Any failure after state was captured puts the original view back. The bare Throw
            ' then rethrows the same exception with its stack intact.
            RestaurarVistaExplosionadaOriginal(estado)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the exploded view names of one configuration, trimmed, with blanks dropped and
    ''' case-insensitive duplicates removed in first-seen order. For example "A", "a" and " B "
    ''' become "A" and "B".
    ''' </summary>
    Private Function ObtenerVistasExplosionadas(swAssembly As AssemblyDoc, nombreConfiguracion As String) As List(Of String)
        Dim vistas As New List(Of String)()
        Dim nombresRaw = swAssembly.GetExplodedViewNames2(nombreConfiguracion)
        ' The API result is usually an array. A non-array value is treated as a single name, and
        ' Nothing produces an empty list.
        Dim nombresArray = TryCast(nombresRaw, Array)

        If nombresArray IsNot Nothing Then
            For Each item In nombresArray
                Dim nombre = Convert.ToString(item).Trim()
                If Not String.IsNullOrWhiteSpace(nombre) AndAlso Not vistas.Exists(Function(v) String.Equals(v, nombre, StringComparison.OrdinalIgnoreCase)) Then
                    vistas.Add(nombre)
                End If
            Next
        ElseIf nombresRaw IsNot Nothing Then
            Dim nombre = Convert.ToString(nombresRaw).Trim()
            If Not String.IsNullOrWhiteSpace(nombre) Then vistas.Add(nombre)
        End If

        Return vistas
    End Function

    ''' <summary>
    ''' Returns the assembly to the exploded state recorded in estado. It runs inside Finally and
    ''' Catch blocks, so it catches and logs its own errors rather than throwing. An exception
    ''' raised there would replace the one already in flight.
    ''' </summary>
    Private Sub RestaurarVistaExplosionadaOriginal(estado As EstadoVistaExplosionadaOriginal)
        If estado Is Nothing OrElse estado.SwModel Is Nothing Then Return

        Try
            Dim swAssembly = TryCast(estado.SwModel, AssemblyDoc)
            If swAssembly Is Nothing Then Return

            Dim nombreVistaActual As String = ""
            Dim estaExplosionada = estado.SwModel.Extension.IsExploded(nombreVistaActual)
            ' No change is needed when the original view is still shown under the same name,
            ' ignoring case, or when nothing was exploded before and nothing is exploded now.
            Dim estadoYaCorrecto As Boolean =
                (estado.EstabaExplosionada AndAlso estaExplosionada AndAlso String.Equals(nombreVistaActual, estado.NombreVistaActivaOriginal, StringComparison.OrdinalIgnoreCase)) OrElse
                (Not estado.EstabaExplosionada AndAlso Not estaExplosionada)

            If estadoYaCorrecto Then Return

            ' Collapses whatever view is currently shown before re-showing the original. When the
            ' assembly was not exploded before, this collapse alone restores it.
            If estaExplosionada AndAlso Not String.IsNullOrWhiteSpace(nombreVistaActual) Then
                swAssembly.ShowExploded2(False, nombreVistaActual)
            End If

            If estado.EstabaExplosionada AndAlso Not String.IsNullOrWhiteSpace(estado.NombreVistaActivaOriginal) Then
                swAssembly.ShowExploded2(True, estado.NombreVistaActivaOriginal)
            End If

            estado.SwModel.GraphicsRedraw2()
            Debug.Print("[PRIVORIX EXPLOSIONADO] Estado visual original restaurado.")
        Catch ex As Exception
            ' Failures are only printed, so the caller's result or original exception is what
            ' propagates.
            Debug.Print("[PRIVORIX EXPLOSIONADO] No se pudo restaurar el estado visual original: " & ex.Message)
        End Try
    End Sub

#End Region

End Class
