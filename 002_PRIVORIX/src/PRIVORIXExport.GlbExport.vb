' Builds a binary glTF (GLB) file from the active configuration of a SolidWorks part or assembly.
' ExportModelToGlbInternal first gathers per-component mesh data and a node hierarchy. It then
' serializes each kept primitive's positions, normals, optional texture coordinates and indices
' into four byte lists, recording the offsets in MeshInfo and PrimitiveInfo records. Materials,
' accessor and bufferView indices, node mesh indices and texture data are derived from those
' records in a fixed order. The glTF JSON is then generated, checked and written with the binary
' buffer as a two-chunk GLB. The written file is post-processed in place, optionally compressed
' and copied, with ResolveOutputGlbPath choosing where it goes and CopyGeneratedGlbToProjectFolder
' making the optional copy.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Globalization
Imports System.Windows.Forms

Partial Public Class PRIVORIXExport

    ' Referencia global a SolidWorks

    Private Function ExportModelToGlbInternal(swModel As ModelDoc2, Optional outputGlbPath As String = "", Optional showSuccessMessage As Boolean = True) As String
        ' Inicia medición de tiempo
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Clears the compression diagnostics and the last-pump timestamp left by any earlier
        ' export before the first UI pump of this run.
        ResetLastCompressionDiagnostics()
        LastUiPumpDuringExport = DateTime.MinValue
        PumpUiDuringGlbExport(True)
        ' Detecta si el documento es ensamblaje o pieza
        If swModel Is Nothing Then
            Throw New Exception("No se ha recibido ningún documento de SolidWorks para exportar.")
        End If
        ' Only parts and assemblies pass; a drawing or any other document type stops the export
        ' here with an exception.
        Dim swDocType As swDocumentTypes_e = swModel.GetType()
        If swDocType <> swDocumentTypes_e.swDocPART AndAlso swDocType <> swDocumentTypes_e.swDocASSEMBLY Then
            Throw New Exception("Esta función solo funciona con piezas y ensamblajes.")
        End If
        Dim isAssembly As Boolean = (swDocType = swDocumentTypes_e.swDocASSEMBLY)

        ' The material catalog is loaded before any component material is read; its load result
        ' only feeds the debug hook below and does not stop the export.
        Dim materialCatalogLoaded As Boolean = EnsureMaterialCatalogLoaded()
        MaybeBreakOnMaterialCatalogLoad(materialCatalogLoaded)

        Dim configMgr As ConfigurationManager = swModel.ConfigurationManager
        Dim config As Configuration = configMgr.ActiveConfiguration
        Dim configName As String = config.Name

        ' Estados de visualización
        Dim dispStates As Object = config.GetDisplayStates()
        ' The scene name uses the first display state of the active configuration; with none it is
        ' the configuration name followed by " - " and nothing else, e.g. "Default - ".
        Dim displayState As String = ""
        If dispStates IsNot Nothing Then
            Dim displayStates As String() = DirectCast(dispStates, String())
            If displayStates.Length > 0 Then
                displayState = displayStates(0)
            End If
        End If

        ' Nombre compuesto de la escena
        Dim sceneName As String = String.Format("{0} - {1}", configName, displayState)

        ' Procesa geometría y estructura
        Dim componentMeshes As New List(Of ComponentMeshData)()
        Dim hierarchicalNodes As List(Of HierarchicalNode)
        Dim uniqueComponents As List(Of UniqueComponent)

        If isAssembly Then
            Dim swAssembly As AssemblyDoc = CType(swModel, AssemblyDoc)

            Dim assemblyRoot As ModelDoc2 = swModel
            ' With assembly-level textures enabled and no root context yet, this document is
            ' stored as the root context in the shared field; an existing root context is used as
            ' the assembly root even when the flag is off.
            If UsarTexturasNivelEnsamblaje AndAlso ModeloContextoEnsamblajeRaiz Is Nothing Then
                ModeloContextoEnsamblajeRaiz = swModel
            End If
            If ModeloContextoEnsamblajeRaiz IsNot Nothing Then
                assemblyRoot = ModeloContextoEnsamblajeRaiz
            End If

            Dim hierarchy As Tuple(Of List(Of HierarchicalNode), List(Of UniqueComponent))
            ' When a context component is set, the hierarchy is walked from that component instead
            ' of from the whole assembly; both paths return the node list plus the list of unique
            ' components whose mesh data is exported.
            If UsarTexturasNivelEnsamblaje AndAlso ComponenteContextoEnsamblajeRaiz IsNot Nothing Then
                hierarchy = ProcessAssemblyHierarchyFromContextComponent(swAssembly, ComponenteContextoEnsamblajeRaiz, assemblyRoot, swModel)
            Else
                hierarchy = ProcessAssemblyHierarchy(swAssembly, assemblyRoot)
            End If
            hierarchicalNodes = hierarchy.Item1
            uniqueComponents = hierarchy.Item2
            ValidateHierarchicalOccurrenceIntegrity(hierarchicalNodes)

            ' Mesh data is taken once per unique component, in list order, not once per hierarchy
            ' node.
            For Each component In uniqueComponents
                PumpUiDuringGlbExport()
                componentMeshes.Add(component.ComponentData)
            Next

            If componentMeshes.Count = 0 Then
                Throw New Exception("No se encontraron geometrías para exportar.")
            End If
        Else
            ' Pieza
            Dim swPart As PartDoc = CType(swModel, PartDoc)
            ' Bodies are looked up with the part's file name without extension; Nothing means
            ' neither solid nor surface bodies were found, and the export stops.
            Dim bodies As Object = GetBodiesForPart(swPart, Path.GetFileNameWithoutExtension(swModel.GetPathName()))

            If bodies Is Nothing Then
                Throw New Exception("No se encontraron cuerpos sólidos ni de superficie.")
            End If

            Dim meshData As New ComponentMeshData() With {
                .Name = Path.GetFileNameWithoutExtension(swModel.GetPathName()),
                .Transform = CreateIdentityMatrix()
            }

            ' A material lookup failure is only logged, so the part is still exported with
            ' whatever material fields meshData already holds.
            Try
                ExtractComponentMaterial(swModel, meshData)
                Debug.Print($"Material extraído para pieza {meshData.Name}: {meshData.MaterialName}")
            Catch ex As Exception
                Debug.Print("Error obteniendo material de la pieza: " & ex.Message)
            End Try

            ' The appearance lookup is built before ProcessBodies, which uses it while filling
            ' meshData's primitives.
            Dim entityAppearances As EntityAppearanceLookup = BuildEntityAppearanceLookup(swModel, meshData, True)

            PumpUiDuringGlbExport(True)
            ProcessBodies(bodies, meshData, swModel, entityAppearances, False, True)
            componentMeshes.Add(meshData)

            ' Crear nodos para piezas
            hierarchicalNodes = New List(Of HierarchicalNode)()
            ' A part gets a fixed two-node tree: node 0 named "current" and marked as an assembly
            ' acts as the root, and node 1 holds the part with mesh index 0, the only entry in
            ' componentMeshes.
            Dim rootNode As New HierarchicalNode() With {
                .Index = 0,
                .Name = "current",
                .IsAssembly = True
            }
            hierarchicalNodes.Add(rootNode)

            Dim partNode As New HierarchicalNode() With {
                .Index = 1,
                .Name = meshData.Name,
                .MeshIndex = 0,
                .ComponentData = meshData
            }
            hierarchicalNodes.Add(partNode)
        End If

        If componentMeshes.Count = 0 Then
            Throw New Exception("No se encontraron geometrías para exportar.")
        End If

        ' The two lighter material modes exclude each other; the no-texture mode wins when both
        ' flags are set.
        If ExportarMaterialesLigeroSinTexturas Then
            AplicarModoGlbLigeroSinTexturas(componentMeshes)
        ElseIf ExportarTexturasColorBaseSinMapasPBR Then
            AplicarModoTexturasColorBaseSinMapasPBR(componentMeshes)
        End If

        ' Obtiene matriz de transformación global
        Dim globalTransform As List(Of Single) = New List(Of Single)()
        Try
            ' The active view's transform becomes a 16-value matrix: array elements 0–8 are copied
            ' as three groups of three, each followed by 0, and elements 9–11 as a fourth group
            ' followed by 1. Any failure, such as a document without an active view, falls back to
            ' identity.
            Dim mathTransform As MathTransform = swModel.ActiveView.Transform
            Dim transformData As Object = mathTransform.ArrayData
            If transformData IsNot Nothing Then
                Dim matrix As Double() = DirectCast(transformData, Double())
                Dim globalMatrix As New List(Of Single)
                globalMatrix.Add(CSng(matrix(0)))
                globalMatrix.Add(CSng(matrix(1)))
                globalMatrix.Add(CSng(matrix(2)))
                globalMatrix.Add(0.0F)
                globalMatrix.Add(CSng(matrix(3)))
                globalMatrix.Add(CSng(matrix(4)))
                globalMatrix.Add(CSng(matrix(5)))
                globalMatrix.Add(0.0F)
                globalMatrix.Add(CSng(matrix(6)))
                globalMatrix.Add(CSng(matrix(7)))
                globalMatrix.Add(CSng(matrix(8)))
                globalMatrix.Add(0.0F)
                globalMatrix.Add(CSng(matrix(9)))
                globalMatrix.Add(CSng(matrix(10)))
                globalMatrix.Add(CSng(matrix(11)))
                globalMatrix.Add(1.0F)
                globalTransform = globalMatrix
            Else
                globalTransform = CreateIdentityMatrix()
            End If
        Catch ex As Exception
            globalTransform = CreateIdentityMatrix()
        End Try

        ' Inicializa listas para datos de buffer
        Dim positionsList As New List(Of Byte)()
        Dim normalsList As New List(Of Byte)()
        Dim texcoordsList As New List(Of Byte)()
        Dim indicesList As New List(Of Byte)()

        ' Agrupa por componente y calcula offsets
        Dim meshInfos As New List(Of MeshInfo)()
        ' These offsets are byte positions inside each separate list, not in the final buffer; the
        ' section start offsets are worked out when the lists are concatenated below.
        Dim currentVertexOffset As Integer = 0
        Dim currentNormalOffset As Integer = 0
        Dim currentTexcoordOffset As Integer = 0
        Dim currentIndexOffset As Integer = 0

        For Each componentMesh In componentMeshes
            PumpUiDuringGlbExport()
            ' Components without primitives, and primitives lacking vertices or indices, get no
            ' MeshInfo or PrimitiveInfo, so they reserve no buffer space.
            If componentMesh.Primitives.Count = 0 Then
                Continue For
            End If

            Dim meshInfo As New MeshInfo() With {
                .ComponentData = componentMesh
            }

            For Each primitive In componentMesh.Primitives
                PumpUiDuringGlbExport()
                If primitive.Vertices.Count = 0 OrElse primitive.Indices.Count = 0 Then
                    Continue For
                End If

                UpdatePrimitiveBounds(primitive)

                Dim vertexBytes() As Byte = primitive.Vertices.SelectMany(Function(f) BitConverter.GetBytes(f)).ToArray()
                Dim normalBytes() As Byte = primitive.Normals.SelectMany(Function(f) BitConverter.GetBytes(f)).ToArray()
                ' Texture coordinates are serialized only when PrimitiveNeedsTexcoords says so;
                ' otherwise the primitive contributes an empty array and the texcoord offset does
                ' not move.
                Dim hasTexcoords As Boolean = PrimitiveNeedsTexcoords(primitive)
                Dim texCoordBytes() As Byte = If(hasTexcoords,
                    primitive.Texcoords.SelectMany(Function(f) BitConverter.GetBytes(f)).ToArray(),
                    Array.Empty(Of Byte)())
                Dim maxIndex As UInteger = 0
                If primitive.Indices.Count > 0 Then
                    maxIndex = primitive.Indices.Max()
                End If
                ' Indices are written as unsigned 16-bit (glTF component type 5123) when the
                ' largest index fits in 65535, else as unsigned 32-bit (5125). For example,
                ' indices 0,1,2 give 6 bytes, while a largest index of 70000 makes every index of
                ' that primitive take 4 bytes.
                Dim useUInt16 As Boolean = maxIndex <= UShort.MaxValue
                Dim indexBytes() As Byte
                If useUInt16 Then
                    indexBytes = primitive.Indices.SelectMany(Function(i) BitConverter.GetBytes(CUShort(i))).ToArray()
                Else
                    indexBytes = primitive.Indices.SelectMany(Function(i) BitConverter.GetBytes(i)).ToArray()
                End If

                Dim primitiveInfo As New PrimitiveInfo() With {
                    .Primitive = primitive,
                    .HasTexcoords = hasTexcoords,
                    .VertexOffset = currentVertexOffset,
                    .NormalOffset = currentNormalOffset,
                    .TexcoordOffset = currentTexcoordOffset,
                    .IndexOffset = currentIndexOffset,
                    .VertexLength = vertexBytes.Length,
                    .NormalLength = normalBytes.Length,
                    .TexcoordLength = texCoordBytes.Length,
                    .IndexLength = indexBytes.Length,
                    .IndexComponentType = If(useUInt16, 5123, 5125)
                }
                meshInfo.PrimitiveInfos.Add(primitiveInfo)

                positionsList.AddRange(vertexBytes)
                normalsList.AddRange(normalBytes)
                If hasTexcoords Then
                    texcoordsList.AddRange(texCoordBytes)
                End If
                indicesList.AddRange(indexBytes)
                ' A 16-bit list with an odd count is padded, so the next list (32-bit ones too)
                ' starts on a 4-byte boundary.
                PadByteListTo4(indicesList, 0)

                currentVertexOffset += vertexBytes.Length
                currentNormalOffset += normalBytes.Length
                If hasTexcoords Then
                    currentTexcoordOffset += texCoordBytes.Length
                End If
                ' The index offset is read back from the list count rather than summed, so it
                ' includes the padding added just above: after 6 bytes of 16-bit indices the next
                ' primitive starts at byte 8.
                currentIndexOffset = indicesList.Count
            Next

            ' A component whose primitives were all skipped is left out of meshInfos, so meshInfos
            ' can be shorter than componentMeshes.
            If meshInfo.PrimitiveInfos.Count > 0 Then
                meshInfos.Add(meshInfo)
            End If
        Next

        ' Crear materiales únicos y asignar índices
        Dim materialsList As List(Of MaterialDescriptor) = BuildMaterialTable(meshInfos)

        ' Asignar accessors y bufferViews a cada meshInfo (primitiveInfo)
        AssignAccessorAndBufferViewIndices(meshInfos)

        ' Sincronizar los nodos con los índices de malla finales
        SyncNodeMeshIndices(hierarchicalNodes, meshInfos)

        ' Calcula offsets globales para cada sección del buffer
        Dim bufferList As New List(Of Byte)()
        ' Sections are laid out as positions, normals, texture coordinates, then indices, and the
        ' offsets below follow that order; e.g. 120 position bytes and 120 normal bytes put
        ' texture coordinates at 240.
        bufferList.AddRange(positionsList)
        bufferList.AddRange(normalsList)
        bufferList.AddRange(texcoordsList)
        bufferList.AddRange(indicesList)

        Dim positionsOffset As Integer = 0
        Dim normalsOffset As Integer = positionsList.Count
        Dim texcoordsOffset As Integer = normalsOffset + normalsList.Count
        Dim indicesOffset As Integer = texcoordsOffset + texcoordsList.Count

        ' Agregar padding después de todos los datos de geometría
        PadByteListTo4(bufferList, 0)
        ' Texture data is appended after the padded geometry, and its bufferView indices start
        ' right after the last one AssignAccessorAndBufferViewIndices gave the geometry, so that
        ' call must have run first.
        Dim textureResources As List(Of TextureResource) = PrepareTextureResources(materialsList, bufferList, GetNextBufferViewIndex(meshInfos))
        ' Agregar padding después del buffer completo
        PadByteListTo4(bufferList, 0)
        ' The buffer is fixed here, after the texture data, because the JSON generator receives
        ' these final bytes.
        Dim bufferData() As Byte = bufferList.ToArray()

        Dim globalMatrixStr As String = String.Join(", ", globalTransform.Select(Function(f) f.ToString("0.000000", CultureInfo.InvariantCulture)))

        ' Genera el JSON para la estructura jerárquica
        Dim jsonContent As String = GenerateHierarchicalGLTFJson(sceneName, globalTransform, swModel, isAssembly,
        meshInfos, hierarchicalNodes, materialsList,
        positionsOffset, normalsOffset,
        texcoordsOffset, indicesOffset, bufferData,
        textureResources)

        ' Depuración
        PrintNodeStructureDebug(jsonContent)

        ' --- SOLUCIÓN MEJORADA para limpiar el JSON ---
        Try
            ' Limpia el JSON antes de usarlo
            jsonContent = CleanJsonString(jsonContent)

            ' Verifica que el JSON se haya generado correctamente
            Debug.Print("JSON generado correctamente")
            Debug.Print($"Longitud total del JSON: {jsonContent.Length} caracteres")

            ' Verificación robusta de formato
            Dim trimmedJson As String = jsonContent.Trim()
            ' The cleaned JSON must start with "{" and end with "}"; otherwise up to 10 characters
            ' from each end go into the error. Any failure in this block, including
            ' ValidateJsonStructure, is rethrown as an "Error generando JSON" exception before any
            ' file is written.
            If Not (trimmedJson.StartsWith("{") AndAlso trimmedJson.EndsWith("}")) Then
                Throw New Exception($"JSON no tiene formato válido. Inicia con: '{trimmedJson.Substring(0, Math.Min(10, trimmedJson.Length))}', termina con: '{trimmedJson.Substring(Math.Max(0, trimmedJson.Length - 10))}'")
            End If

            ' Verificar si hay diferencias después del trim
            If trimmedJson <> jsonContent.Trim() Then
                Debug.Print("ADVERTENCIA: JSON tenía espacios extra que fueron removidos")
            End If

            ValidateJsonStructure(jsonContent)
        Catch ex As Exception
            Debug.Print("Error procesando JSON: " & ex.Message)
            Throw New Exception("Error generando JSON: " & ex.Message)
        End Try

        ' The JSON chunk length written into the header is taken after padding, so it is a
        ' multiple of 4 as the GLB layout requires.
        Dim jsonBytes() As Byte = Encoding.UTF8.GetBytes(jsonContent)

        ' Agregar padding para cumplir con el estándar GLB (4 bytes de alineación)
        jsonBytes = PadTo4(jsonBytes)

        ' Debug final antes de escribir
        Debug.Print($"JSON final termina con: '{jsonContent.Substring(Math.Max(0, jsonContent.Length - 20))}'")
        Debug.Print($"Longitud JSON bytes: {jsonBytes.Length}")
        Debug.Print($"Últimos 16 bytes JSON: {String.Join(" ", jsonBytes.Skip(Math.Max(0, jsonBytes.Length - 16)).Select(Function(b) b.ToString("X2")))}")

        ' Verificar que no hay caracteres extraños en el final del JSON
        Dim jsonEndBytes As Byte() = jsonBytes.Skip(Math.Max(0, jsonBytes.Length - 16)).ToArray()
        Dim hasCorruption As Boolean = False
        For Each b In jsonEndBytes
            ' Los últimos bytes antes del padding deben ser "}" (125) o espacios/saltos de línea
            If b < 32 AndAlso b <> 10 AndAlso b <> 13 AndAlso b <> 32 Then
                hasCorruption = True
                Exit For
            End If
        Next

        If hasCorruption Then
            Debug.Print("ADVERTENCIA: JSON contiene bytes no imprimibles al final - posible contaminación binaria")
        Else
            Debug.Print("JSON termina correctamente con caracteres válidos")
        End If

        ' Guarda el archivo GLB
        ' Obtiene el path del documento para nombrar carpeta GL
        Dim docPath As String = swModel.GetPathName()
        ' The output path is resolved before its directory is created, so missing folders along an
        ' explicit path are made here.
        Dim outputPath As String = ResolveOutputGlbPath(swModel, outputGlbPath)
        Dim outputDir As String = Path.GetDirectoryName(outputPath)

        ' Asegurar que existe el directorio de salida
        If Not String.IsNullOrWhiteSpace(outputDir) Then
            Directory.CreateDirectory(outputDir)
        End If

        Using fs As New FileStream(outputPath, FileMode.Create, FileAccess.Write)
            Dim bw As New BinaryWriter(fs)
            ' Encabezado GLB
            bw.Write(Encoding.ASCII.GetBytes("glTF"))
            bw.Write(CUInt(2))
            ' The total length counts the 12-byte file header, two 8-byte chunk headers and both
            ' chunk bodies; e.g. 1000 JSON bytes and 5000 buffer bytes give 12+8+1000+8+5000 =
            ' 6028.
            bw.Write(CUInt(12 + 8 + jsonBytes.Length + 8 + bufferData.Length))
            ' Encabezado JSON
            bw.Write(CUInt(jsonBytes.Length))
            bw.Write(CByte(&H4A)) ' 'J'
            bw.Write(CByte(&H53)) ' 'S'
            bw.Write(CByte(&H4F)) ' 'O'
            bw.Write(CByte(&H4E)) ' 'N'
            bw.Write(jsonBytes)
            ' Encabezado BIN
            bw.Write(CUInt(bufferData.Length))
            bw.Write(CByte(&H42)) ' 'B'
            bw.Write(CByte(&H49)) ' 'I'
            bw.Write(CByte(&H4E)) ' 'N'
            bw.Write(CByte(&H0))  ' terminador
            bw.Write(bufferData)
        End Using

        ' Verifica que el archivo se haya creado correctamente
        Try
            Dim fileInfo As New FileInfo(outputPath)
            Debug.Print("Archivo GLB creado: " & fileInfo.FullName & " - Tamaño: " & fileInfo.Length & " bytes")
        Catch ex As Exception
            Debug.Print("Error verificando el archivo: " & ex.Message)
        End Try

        ' Post-processing works on the file already on disk, in order: normalization, then
        ' optional Draco compression, then the copy, so the copy and the size reported below
        ' reflect the final file.
        NormalizeGlbWithGltfTransform(outputPath)

        Dim compressionApplied As Boolean = CompressGlbWithDraco(outputPath)

        Dim copiedPath As String = CopyGeneratedGlbToProjectFolder(outputPath)

        sw.Stop()

        ' The number of materials flagged as custom picks between the two success messages. Both
        ' are suppressed when showSuccessMessage is False or no SolidWorks application is set, and
        ' the path is returned either way.
        Dim MaterialesPersonalizadosDetectados As Integer = materialsList.Where(Function(m) m.HasCustomMaterial).Count()
        Dim fileOnDisk As New FileInfo(outputPath)
        Dim fileSizeText As String = If(fileOnDisk.Exists, FormatFileSize(fileOnDisk.Length), "desconocido")
        ' Elapsed time is shown as hours, minutes and seconds, e.g. 65 seconds prints as 00:01:05.
        Dim elapsedText As String = sw.Elapsed.ToString("hh\:mm\:ss")

        If MaterialesPersonalizadosDetectados > 0 Then
            Dim modelType As String = If(isAssembly, "ensamblaje", "pieza")
            Dim dracoText As String = If(compressionApplied, " con compresión Draco", "")
            Dim copiedText As String = If(String.IsNullOrEmpty(copiedPath), "", $" Copia del proyecto: {copiedPath}.")
            If showSuccessMessage AndAlso swApp IsNot Nothing Then
                swApp.SendMsgToUser2($"Archivo GLB generado correctamente para {modelType} con {MaterialesPersonalizadosDetectados} material(es) personalizado(s) de SolidWorks{dracoText} en {outputPath}. Tiempo: {elapsedText}. Tamaño: {fileSizeText}.{copiedText}", swMessageBoxIcon_e.swMbInformation, swMessageBoxBtn_e.swMbOk)
            End If
        Else
            Dim dracoText As String = If(compressionApplied, " con compresión Draco", "")
            Dim copiedText As String = If(String.IsNullOrEmpty(copiedPath), "", " Copia del proyecto: " & copiedPath & ".")
            If showSuccessMessage AndAlso swApp IsNot Nothing Then
                swApp.SendMsgToUser2("Archivo GLB generado correctamente (con material predeterminado)" & dracoText & " en " & outputPath & ". Tiempo: " & elapsedText & ". Tamaño: " & fileSizeText & "." & copiedText, swMessageBoxIcon_e.swMbInformation, swMessageBoxBtn_e.swMbOk)
            End If
        End If

        Return outputPath
    End Function

    ''' <summary>
    ''' An explicit path is used as given (made absolute). Without one, the GLB goes beside the
    ''' document with its name, or to the temporary folder for a document never saved.
    ''' </summary>
    Private Function ResolveOutputGlbPath(swModel As ModelDoc2, outputGlbPath As String) As String
        ' An explicit path wins even when it is relative; GetFullPath resolves it against the
        ' current directory.
        If Not String.IsNullOrWhiteSpace(outputGlbPath) Then Return Path.GetFullPath(outputGlbPath)
        Dim docPath As String = swModel.GetPathName()
        If String.IsNullOrWhiteSpace(docPath) Then
            ' An unsaved document has an empty path name, so its title without any extension names
            ' the file; e.g. the title "Part1" gives Part1.glb in the temporary folder.
            Return Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(swModel.GetTitle()) & ".glb")
        End If
        ' A saved document keeps its folder and base name: Bracket.SLDPRT becomes Bracket.glb
        ' beside it, and FileMode.Create in the caller overwrites an earlier export.
        Return Path.ChangeExtension(docPath, ".glb")
    End Function

    ''' <summary>
    ''' Copies the finished GLB into GeneratedGlbProjectFolder when DuplicateGeneratedGlbIntoProjectFolder
    ''' is set, and returns the copy's path; "" when not set or when the copy fails.
    ''' </summary>
    Private Function CopyGeneratedGlbToProjectFolder(outputPath As String) As String
        If Not DuplicateGeneratedGlbIntoProjectFolder Then Return ""
        Try
            Dim copyPath As String = Path.Combine(GeneratedGlbProjectFolder, Path.GetFileName(outputPath))
            ' Returns "" without copying when the target equals the source path, compared
            ' case-insensitively, so a project folder that is already the output folder yields no
            ' copy.
            If String.Equals(Path.GetFullPath(outputPath), copyPath, StringComparison.OrdinalIgnoreCase) Then Return ""
            Directory.CreateDirectory(GeneratedGlbProjectFolder)
            ' An existing file of the same name in the project folder is overwritten.
            File.Copy(outputPath, copyPath, True)
            Return copyPath
        Catch ex As Exception
            Debug.Print("No se pudo copiar el GLB a la carpeta del proyecto: " & ex.Message)
            Return ""
        End Try
    End Function

End Class
