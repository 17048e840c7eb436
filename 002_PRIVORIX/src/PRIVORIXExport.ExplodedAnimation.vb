' Adds an exploded-view animation to a GLB export of a SolidWorks assembly. While the export runs
' in animated mode, each node's transform request compares the assembled pose with the exploded
' pose and records both, as glTF matrices, for components that differ; the export itself still
' writes the assembled pose. After the file exists, the GLB is reopened, its JSON and binary
' chunks are read, and each recorded pair is matched to a node by index and name. Each pair is
' then decomposed into translation, rotation and scale and written as two-keyframe linear channels
' in one new animation. The mode field must be set before the export and reset afterwards, because
' the transform helpers read it on every call.
Imports System.IO
Imports System.Text
Imports System.Web.Script.Serialization
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Partial Public Class PRIVORIXExport

    ' =========================================================
    ' MÉTODOS PRIVADOS DE EXPORTACIÓN
    ' =========================================================

    ' ----------------------------------------------------------
    ' LOGICA EXPERIMENTAL DE VISTAS EXPLOSIONADAS PARA GLB
    '
    ' Esta logica solo se usa durante la exportacion y no debe contaminar
    ' la camara, la UI ni el estado final del documento SolidWorks.
    ' ----------------------------------------------------------

    Private Function ObtenerTransformacionNodoParaExportacion(swComp As Component2, nodeIndex As Integer) As MathTransform
        ' The assembled pose is the baseline in every mode; the exploded pose is only read when a
        ' mode is active, and if it cannot be read the assembled pose is used.
        Dim montada As MathTransform = ObtenerTransformacionMontada(swComp)
        If modoVistaExplosionada = ModoVistaExplosionadaExperimental.Ninguno Then Return montada

        Dim explosionada As MathTransform = ObtenerTransformacionExplosionada(swComp)
        If explosionada Is Nothing Then Return montada

        ' Only components whose pose actually changes are counted and, in animated mode, recorded
        ' under their node index; a later record for the same index replaces an earlier one.
        If SonTransformacionesDistintas(montada, explosionada) Then
            ultimasTransformacionesExplosionadasAplicadasValue += 1
            Debug.Print("  [EXPLOSIONADO] " & swComp.Name2)
            If modoVistaExplosionada = ModoVistaExplosionadaExperimental.Animado Then
                transformacionesExplosionadasAnimacion(nodeIndex) = New TransformacionExplosionadaNodo() With {
                    .NodeIndex = nodeIndex,
                    .ComponentName = swComp.Name2,
                    .Montada = ConvertirTransformacionAGltf(montada),
                    .Explosionada = ConvertirTransformacionAGltf(explosionada)}
            End If
        End If

        ' Animated mode still returns the assembled pose, so the written file shows the assembled
        ' state and the exploded pose reaches the file only through the injected animation; static
        ' mode bakes the exploded pose into the node.
        If modoVistaExplosionada = ModoVistaExplosionadaExperimental.Estatico Then Return explosionada
        Return montada
    End Function

    ''' <summary>
    ''' Component-level form of the same choice, without recording anything: only static mode swaps
    ''' in the exploded pose, falling back to the assembled one when it cannot be read.
    ''' </summary>
    Private Function ObtenerTransformacionComponenteParaExportacion(swComp As Component2) As MathTransform
        If swComp Is Nothing Then Return Nothing

        Dim montada As MathTransform = ObtenerTransformacionMontada(swComp)
        If modoVistaExplosionada <> ModoVistaExplosionadaExperimental.Estatico Then Return montada

        Dim explosionada As MathTransform = ObtenerTransformacionExplosionada(swComp)
        Return If(explosionada, montada)
    End Function

    Private Function ObtenerTransformacionMontada(swComp As Component2) As MathTransform
        If swComp Is Nothing Then Return Nothing

        ' With an exploded mode active, the transform requested with True is treated as the
        ' assembled pose; a read failure is only logged, and Transform2 is used instead, as it is
        ' when no mode is active.
        If modoVistaExplosionada <> ModoVistaExplosionadaExperimental.Ninguno Then
            Try
                Dim transformacionContraida As MathTransform = TryCast(swComp.GetSpecificTransform(True), MathTransform)
                If transformacionContraida IsNot Nothing Then Return transformacionContraida
            Catch exceptionObj As Exception
                Debug.Print("  [EXPLOSIONADO] No se pudo leer la transformacion contraida de " & swComp.Name2 & ": " & exceptionObj.Message)
            End Try
        End If

        ' Any failure reading Transform2 yields Nothing, which callers pass on as a missing
        ' transform.
        Try
            Return swComp.Transform2
        Catch
            Return Nothing
        End Try
    End Function

    Private Function ObtenerTransformacionExplosionada(swComp As Component2) As MathTransform
        If swComp Is Nothing Then Return Nothing

        Try
            ' The transform requested with False is treated as the exploded pose; a null or
            ' non-MathTransform result and any exception both give Nothing, so callers fall back
            ' to the assembled pose.
            Return TryCast(swComp.GetSpecificTransform(False), MathTransform)
        Catch exceptionObj As Exception
            Debug.Print("  [EXPLOSIONADO] No se pudo leer la transformacion de " & swComp.Name2 & ": " & exceptionObj.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a 16-value column-major glTF matrix. The first nine array values fill the upper-left
    ''' 3x3 column by column, the next three become the translation column, and any further values
    ''' are ignored. Example: identity rotation with translation (0.1, 0, 0) gives 1,0,0,0, 0,1,0,0,
    ''' 0,0,1,0, 0.1,0,0,1.
    ''' </summary>
    Private Function ConvertirTransformacionAGltf(transformacion As MathTransform) As List(Of Single)
        If transformacion Is Nothing Then Return CreateIdentityMatrix()

        Try
            Dim datos As Double() = TryCast(transformacion.ArrayData, Double())
            ' A null, short or unreadable array yields the identity matrix rather than an error,
            ' so a bad transform exports as an unmoved node.
            If datos Is Nothing OrElse datos.Length < 12 Then Return CreateIdentityMatrix()

            Return New List(Of Single) From {
                CSng(datos(0)), CSng(datos(1)), CSng(datos(2)), 0,
                CSng(datos(3)), CSng(datos(4)), CSng(datos(5)), 0,
                CSng(datos(6)), CSng(datos(7)), CSng(datos(8)), 0,
                CSng(datos(9)), CSng(datos(10)), CSng(datos(11)), 1}
        Catch
            Return CreateIdentityMatrix()
        End Try
    End Function

    Private Function SonTransformacionesDistintas(primera As MathTransform, segunda As MathTransform) As Boolean
        ' Two null transforms count as equal, exactly one null as different.
        If primera Is Nothing OrElse segunda Is Nothing Then Return primera IsNot segunda

        Try
            Dim datosPrimera As Double() = TryCast(primera.ArrayData, Double())
            Dim datosSegunda As Double() = TryCast(segunda.ArrayData, Double())
            ' Unreadable or differently sized data counts as a change, as does any exception, so
            ' doubtful cases are treated as exploded.
            If datosPrimera Is Nothing OrElse datosSegunda Is Nothing OrElse datosPrimera.Length <> datosSegunda.Length Then Return True

            For indice As Integer = 0 To datosPrimera.Length - 1
                ' Element-wise comparison with an absolute tolerance of 1e-7; a difference of 2e-7
                ' in any single value, rotation or translation, marks the pose as changed.
                If Math.Abs(datosPrimera(indice) - datosSegunda(indice)) > 0.0000001 Then Return True
            Next
        Catch
            Return True
        End Try

        Return False
    End Function


    ''' <summary>
    ''' The view is prepared first and its name captured, then the counter and the recorded
    ''' transforms are reset so nothing from an earlier export leaks in, and animated mode is set so
    ''' the transform helpers record pairs during the export.
    ''' </summary>
    Public Function ExportModelToGlbWithExplodedAnimation(swModel As ModelDoc2, Optional outputGlbPath As String = "") As String
        Dim estadoVistaOriginal As EstadoVistaExplosionadaOriginal = PrepararVistaExplosionadaParaExportacion(swModel)
        Dim nombreVista As String = estadoVistaOriginal.NombreVistaSeleccionada

        ultimaVistaExplosionadaExportadaValue = nombreVista
        ultimasTransformacionesExplosionadasAplicadasValue = 0
        transformacionesExplosionadasAnimacion.Clear()
        modoVistaExplosionada = ModoVistaExplosionadaExperimental.Animado

        Debug.Print("[PRIVORIX ANIMACION] Generando GLB unico para vista: " & nombreVista)
        Dim glbPath As String
        ' The Finally block resets the mode and restores the original exploded-view state even
        ' when the export throws, so the document is left as it was; the recorded pairs survive
        ' the restore and are all the injection step needs.
        Try
            glbPath = ExportModelToGlbInternal(swModel, outputGlbPath, False)
        Finally
            modoVistaExplosionada = ModoVistaExplosionadaExperimental.Ninguno
            RestaurarVistaExplosionadaOriginal(estadoVistaOriginal)
        End Try

        ' An empty path, a missing file or an export where no component differs is an error,
        ' instead of returning a GLB without animation.
        If String.IsNullOrWhiteSpace(glbPath) OrElse Not File.Exists(glbPath) Then
            Throw New InvalidOperationException("No se genero el GLB base para insertar la animacion explosionada.")
        End If

        If transformacionesExplosionadasAnimacion.Count = 0 Then
            Throw New InvalidOperationException("La vista explosionada no contiene transformaciones distintas del estado montado.")
        End If

        ' Injection rewrites the same file in place, so the returned path holds both the assembled
        ' geometry and the animation.
        InyectarAnimacionExplosionadaEnGlb(glbPath, nombreVista)
        Debug.Print("[PRIVORIX ANIMACION] Animacion insertada en un unico GLB: " & glbPath)
        Return glbPath
    End Function

    ''' <summary>
    ''' Modifica el JSON interno y el buffer binario del GLB ya generado para
    ''' anadir canales animados sin crear archivos paralelos.
    ''' </summary>
    Private Sub InyectarAnimacionExplosionadaEnGlb(glbPath As String, nombreVista As String)
        Dim glbVersion As UInteger
        ' The file is read fully into chunk objects; the JSON and BIN chunks found here are the
        ' same objects later rewritten, so any other chunks keep their order and content.
        Dim chunks As List(Of GlbChunkData) = LeerChunksGlbExperimental(glbPath, glbVersion)
        Dim jsonChunk As GlbChunkData = chunks.Find(Function(chunk) chunk.ChunkType = GlbJsonChunkType)
        Dim binChunk As GlbChunkData = chunks.Find(Function(chunk) chunk.ChunkType = GlbBinChunkType)
        If jsonChunk Is Nothing OrElse binChunk Is Nothing Then
            Throw New InvalidDataException("El GLB debe contener los chunks JSON y BIN para insertar la animacion.")
        End If

        ' Trailing spaces, NULs and other whitespace are stripped so chunk padding does not reach
        ' the parser; the serializer limits are raised for large scene descriptions.
        Dim jsonTexto As String = Encoding.UTF8.GetString(jsonChunk.Data).TrimEnd(ChrW(0), ChrW(9), ChrW(10), ChrW(13), " "c)
        Dim serializer As New JavaScriptSerializer() With {
            .MaxJsonLength = Integer.MaxValue,
            .RecursionLimit = 1024}
        Dim rootJson As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(jsonTexto)
        If rootJson Is Nothing Then Throw New InvalidDataException("No se pudo interpretar el JSON interno del GLB.")

        ' Each lookup also stores a fresh list back under its key, so the lists edited below are
        ' the ones serialized later, and a missing key such as animations becomes an empty array.
        Dim nodes As List(Of Object) = ObtenerListaJson(rootJson, "nodes")
        Dim accessors As List(Of Object) = ObtenerListaJson(rootJson, "accessors")
        Dim bufferViews As List(Of Object) = ObtenerListaJson(rootJson, "bufferViews")
        Dim animations As List(Of Object) = ObtenerListaJson(rootJson, "animations")
        Dim buffers As List(Of Object) = ObtenerListaJson(rootJson, "buffers")
        If nodes.Count = 0 OrElse buffers.Count = 0 Then
            Throw New InvalidDataException("El GLB no contiene nodos o buffer principal.")
        End If

        ' New float data is appended after the existing binary payload, so existing buffer view
        ' offsets stay valid.
        Dim binData As New List(Of Byte)(binChunk.Data)
        ' One shared time accessor with keyframes at 0 and the animation duration serves every
        ' sampler; min and max are written because glTF requires bounds on animation input
        ' accessors.
        Dim inputAccessor As Integer = AgregarAccessorFloats(binData, bufferViews, accessors, New Single() {0, DuracionAnimacionExplosionada}, "SCALAR", 2, New Single() {0}, New Single() {DuracionAnimacionExplosionada})
        Dim samplers As New List(Of Object)()
        Dim channels As New List(Of Object)()
        ' Node indices already animated, so a second record with the same name resolves to a
        ' different node.
        Dim nodosConAnimacion As New HashSet(Of Integer)()

        For Each transformacion As TransformacionExplosionadaNodo In transformacionesExplosionadasAnimacion.Values
            Dim nodeIndex As Integer = ResolverIndiceNodoAnimacion(nodes, transformacion, nodosConAnimacion)
            If nodeIndex < 0 Then
                Debug.Print("[PRIVORIX ANIMACION] Nodo no localizado: " & transformacion.ComponentName)
                Continue For
            End If

            Dim nodeJson As Dictionary(Of String, Object) = TryCast(nodes(nodeIndex), Dictionary(Of String, Object))
            ' A subassembly is written as a group without a matrix whose children already carry
            ' their poses in the top assembly's space, so moving the group would move them twice.
            If nodeJson Is Nothing OrElse nodeJson.ContainsKey("children") Then Continue For

            Dim transformInicial As TransformacionTrs = Nothing
            Dim transformFinal As TransformacionTrs = Nothing
            ' Both poses must decompose into translation, rotation and scale; a degenerate matrix
            ' skips this node instead of failing the whole injection.
            If Not DescomponerMatrizGltf(transformacion.Montada, transformInicial) OrElse Not DescomponerMatrizGltf(transformacion.Explosionada, transformFinal) Then
                Debug.Print("[PRIVORIX ANIMACION] No se pudo descomponer la matriz de: " & transformacion.ComponentName)
                Continue For
            End If

            ' Flips the end quaternion in place when needed, before it is combined into keyframes,
            ' so linear interpolation takes the short arc.
            AsegurarRecorridoCortoQuaternion(transformInicial.Rotation, transformFinal.Rotation)
            ' glTF nodes targeted by animation must use TRS rather than a matrix, so the matrix is
            ' replaced by the assembled pose in TRS form; a viewer that ignores the animation
            ' still shows the assembled state.
            nodeJson.Remove("matrix")
            nodeJson("translation") = transformInicial.Translation
            nodeJson("rotation") = transformInicial.Rotation
            nodeJson("scale") = transformInicial.Scale

            ' Channels are added only for properties that change by more than 1e-6; each output
            ' holds start then end values with a count of two, for example six floats for a
            ' translation.
            Dim channelsEnNodoAntes As Integer = channels.Count
            If SonVectoresDistintos(transformInicial.Translation, transformFinal.Translation, 0.000001F) Then
                AgregarCanalAnimacion(binData, bufferViews, accessors, samplers, channels, inputAccessor, nodeIndex, "translation", CombinarVectores(transformInicial.Translation, transformFinal.Translation), "VEC3", 2)
            End If
            If SonVectoresDistintos(transformInicial.Rotation, transformFinal.Rotation, 0.000001F) Then
                AgregarCanalAnimacion(binData, bufferViews, accessors, samplers, channels, inputAccessor, nodeIndex, "rotation", CombinarVectores(transformInicial.Rotation, transformFinal.Rotation), "VEC4", 2)
            End If
            If SonVectoresDistintos(transformInicial.Scale, transformFinal.Scale, 0.000001F) Then
                AgregarCanalAnimacion(binData, bufferViews, accessors, samplers, channels, inputAccessor, nodeIndex, "scale", CombinarVectores(transformInicial.Scale, transformFinal.Scale), "VEC3", 2)
            End If

            ' Only nodes that actually got a channel are marked as used; a node skipped above can
            ' still be matched by name by a later record.
            If channels.Count > channelsEnNodoAntes Then nodosConAnimacion.Add(nodeIndex)
        Next

        ' Every record may fail to match or move nothing; then no animation is added and this
        ' method never writes the file.
        If channels.Count = 0 Then
            Throw New InvalidOperationException("No se pudo asociar ninguna transformacion explosionada con los nodos finales del GLB.")
        End If

        ' The animation name is repeated in the root extras so a viewer can find the animation for
        ' this view by name.
        animations.Add(New Dictionary(Of String, Object) From {
            {"name", "PRIVORIX - " & nombreVista},
            {"samplers", samplers},
            {"channels", channels},
            {"extras", New Dictionary(Of String, Object) From {
                {"privorixViewType", "exploded"},
                {"privorixViewName", nombreVista},
                {"durationSeconds", DuracionAnimacionExplosionada}}}})

        ' Existing root extras are kept and extended; a missing or non-object value is replaced by
        ' a new object.
        Dim extras As Dictionary(Of String, Object) = Nothing
        If rootJson.ContainsKey("extras") Then
            extras = TryCast(rootJson("extras"), Dictionary(Of String, Object))
        End If
        If extras Is Nothing Then
            extras = New Dictionary(Of String, Object)()
            rootJson("extras") = extras
        End If

        extras("privorixExplodedView") = New Dictionary(Of String, Object) From {
            {"name", nombreVista},
            {"animation", "PRIVORIX - " & nombreVista},
            {"durationSeconds", DuracionAnimacionExplosionada}
        }
        rootJson("nodes") = nodes
        rootJson("accessors") = accessors
        rootJson("bufferViews") = bufferViews
        rootJson("animations") = animations

        Dim bufferRoot As Dictionary(Of String, Object) = TryCast(buffers(0), Dictionary(Of String, Object))
        If bufferRoot Is Nothing Then Throw New InvalidDataException("El buffer principal del GLB no tiene una estructura valida.")
        ' The buffer length records the unpadded byte count while the chunk is padded to a
        ' multiple of four below; glTF permits the BIN chunk to exceed the buffer length by up to
        ' three padding bytes.
        bufferRoot("byteLength") = binData.Count
        rootJson("buffers") = buffers
        binChunk.Data = AlinearBytesBinariosA4(binData.ToArray())

        ' The JSON is serialized without indentation and padded by PadJsonChunkBytes before both
        ' chunks are written back to the original path.
        Dim jsonComprimido As String = serializer.Serialize(rootJson)
        jsonChunk.Data = PadJsonChunkBytes(Encoding.UTF8.GetBytes(jsonComprimido))
        WriteGlbChunks(glbPath, glbVersion, chunks)
        Debug.Print("[PRIVORIX ANIMACION] Canales generados: " & channels.Count.ToString())
    End Sub

    ''' <summary>
    ''' Reads the 12-byte header, then each chunk's length, type and payload until the declared
    ''' length or the file end, whichever comes first. A truncated chunk header, a length above
    ''' Integer.MaxValue or a chunk running past the end throws InvalidDataException; the version is
    ''' returned by reference so it can be written back unchanged.
    ''' </summary>
    Private Function LeerChunksGlbExperimental(glbPath As String, ByRef version As UInteger) As List(Of GlbChunkData)
        Dim chunks As New List(Of GlbChunkData)()
        Using fs As New FileStream(glbPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using reader As New BinaryReader(fs, Encoding.UTF8)
                Dim magic As UInteger = reader.ReadUInt32()
                version = reader.ReadUInt32()
                Dim totalLength As UInteger = reader.ReadUInt32()
                ' The magic word and version must match a GLB 2 container; anything else is
                ' rejected before chunks are parsed.
                If magic <> &H46546C67UI OrElse version <> 2UI Then
                    Throw New InvalidDataException("El archivo no es un GLB version 2 valido.")
                End If

                Dim fileEnd As Long = Math.Min(CLng(totalLength), fs.Length)
                Do While fs.Position < fileEnd
                    If fileEnd - fs.Position < 8 Then Throw New InvalidDataException("Cabecera de chunk GLB incompleta.")
                    Dim chunkLength As UInteger = reader.ReadUInt32()
                    Dim chunkType As UInteger = reader.ReadUInt32()
                    If chunkLength > Integer.MaxValue OrElse fs.Position + CLng(chunkLength) > fileEnd Then
                        Throw New InvalidDataException("Longitud de chunk GLB no valida.")
                    End If
                    chunks.Add(New GlbChunkData With {.ChunkType = chunkType, .Data = reader.ReadBytes(CInt(chunkLength))})
                Loop
            End Using
        End Using

        Return chunks
    End Function

    ''' <summary>
    ''' Copies any non-string enumerable value into a new list, so arrays deserialized by
    ''' JavaScriptSerializer become editable; a missing, null, string or scalar value yields an
    ''' empty list, and the list is written back under the key in every case.
    ''' </summary>
    Private Function ObtenerListaJson(root As Dictionary(Of String, Object), key As String) As List(Of Object)
        Dim resultado As New List(Of Object)()
        Dim valor As Object = Nothing
        If root.TryGetValue(key, valor) AndAlso valor IsNot Nothing Then
            Dim enumerable As System.Collections.IEnumerable = TryCast(valor, System.Collections.IEnumerable)
            If enumerable IsNot Nothing AndAlso Not TypeOf valor Is String Then
                For Each item As Object In enumerable
                    resultado.Add(item)
                Next
            End If
        End If

        root(key) = resultado
        Return resultado
    End Function

    ''' <summary>
    ''' Prefers the recorded node index when it is in range, unused and its node name equals the
    ''' component name exactly (ordinal, case-sensitive). Otherwise the first unused node with that
    ''' name is chosen, and -1 means no match. Example: if one record already claimed index 3, a
    ''' second record with the same name skips 3 and takes the next node of that name.
    ''' </summary>
    Private Function ResolverIndiceNodoAnimacion(nodes As List(Of Object), datosNodo As TransformacionExplosionadaNodo, indicesUsados As HashSet(Of Integer)) As Integer
        If datosNodo.NodeIndex >= 0 AndAlso datosNodo.NodeIndex < nodes.Count AndAlso Not indicesUsados.Contains(datosNodo.NodeIndex) Then
            Dim nodoPorIndice As Dictionary(Of String, Object) = TryCast(nodes(datosNodo.NodeIndex), Dictionary(Of String, Object))
            If nodoPorIndice IsNot Nothing AndAlso nodoPorIndice.ContainsKey("name") AndAlso String.Equals(Convert.ToString(nodoPorIndice("name")), datosNodo.ComponentName, StringComparison.Ordinal) Then
                Return datosNodo.NodeIndex
            End If
        End If

        For indice As Integer = 0 To nodes.Count - 1
            If indicesUsados.Contains(indice) Then Continue For
            Dim nodoJson As Dictionary(Of String, Object) = TryCast(nodes(indice), Dictionary(Of String, Object))
            If nodoJson IsNot Nothing AndAlso nodoJson.ContainsKey("name") AndAlso String.Equals(Convert.ToString(nodoJson("name")), datosNodo.ComponentName, StringComparison.Ordinal) Then
                Return indice
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Appends the output values as a new accessor, then adds a linear sampler pairing the shared
    ''' time accessor with it and a channel pointing that sampler at the node property. The sampler
    ''' index is read before the add, so it equals the new sampler's position.
    ''' </summary>
    Private Sub AgregarCanalAnimacion(binaryData As List(Of Byte), bufferViews As List(Of Object), accessors As List(Of Object), samplers As List(Of Object), channels As List(Of Object), inputAccessor As Integer, nodeIndex As Integer, targetPath As String, outputValues As Single(), outputType As String, outputCount As Integer)
        Dim outputAccessor As Integer = AgregarAccessorFloats(binaryData, bufferViews, accessors, outputValues, outputType, outputCount, Nothing, Nothing)
        Dim samplerIndex As Integer = samplers.Count
        samplers.Add(New Dictionary(Of String, Object) From {
            {"input", inputAccessor},
            {"output", outputAccessor},
            {"interpolation", "LINEAR"}})
        channels.Add(New Dictionary(Of String, Object) From {
            {"sampler", samplerIndex},
            {"target", New Dictionary(Of String, Object) From {
                {"node", nodeIndex},
                {"path", targetPath}}}})
    End Sub

    ''' <summary>
    ''' Pads the buffer with zeros to a 4-byte boundary, since float accessor data must be aligned,
    ''' then appends each float as 4 bytes and adds one buffer view and one accessor for them. count
    ''' is the number of elements, not floats: two VEC4 keyframes are eight floats, 32 bytes, with
    ''' count 2. Returns the new accessor's index.
    ''' </summary>
    Private Function AgregarAccessorFloats(binaryData As List(Of Byte), bufferViews As List(Of Object), accessors As List(Of Object), values As Single(), accessorType As String, count As Integer, minValues As Single(), maxValues As Single()) As Integer
        While binaryData.Count Mod 4 <> 0
            binaryData.Add(0)
        End While

        Dim byteOffset As Integer = binaryData.Count
        For Each valor As Single In values
            binaryData.AddRange(BitConverter.GetBytes(valor))
        Next

        Dim bufferViewIndex As Integer = bufferViews.Count
        bufferViews.Add(New Dictionary(Of String, Object) From {
            {"buffer", 0},
            {"byteOffset", byteOffset},
            {"byteLength", values.Length * 4}})

        Dim accessor As New Dictionary(Of String, Object) From {
            {"bufferView", bufferViewIndex},
            {"byteOffset", 0},
            {"componentType", GltfComponentTypeFloat},
            {"count", count},
            {"type", accessorType}}
        ' Bounds are attached only when given; output accessors pass Nothing for both.
        If minValues IsNot Nothing Then accessor("min") = minValues
        If maxValues IsNot Nothing Then accessor("max") = maxValues

        Dim accessorIndex As Integer = accessors.Count
        accessors.Add(accessor)
        Return accessorIndex
    End Function

    ''' <summary>
    ''' Splits a column-major glTF matrix into translation, rotation quaternion and scale. Each
    ''' scale is the length of a basis column; a first column (2, 0, 0) gives scaleX 2 and r00 1.
    ''' Any scale under 1e-10 means the basis cannot be normalized, and False is returned.
    ''' </summary>
    Private Function DescomponerMatrizGltf(matrix As List(Of Single), ByRef result As TransformacionTrs) As Boolean
        If matrix Is Nothing OrElse matrix.Count < 16 Then Return False

        Dim scaleX As Double = Math.Sqrt(matrix(0) * matrix(0) + matrix(1) * matrix(1) + matrix(2) * matrix(2))
        Dim scaleY As Double = Math.Sqrt(matrix(4) * matrix(4) + matrix(5) * matrix(5) + matrix(6) * matrix(6))
        Dim scaleZ As Double = Math.Sqrt(matrix(8) * matrix(8) + matrix(9) * matrix(9) + matrix(10) * matrix(10))
        If scaleX < 0.0000000001 OrElse scaleY < 0.0000000001 OrElse scaleZ < 0.0000000001 Then Return False

        ' Determinant of the upper 3x3; a negative value means a mirror, which is moved into a
        ' negative X scale so the remaining basis is a proper rotation a quaternion can represent.
        Dim determinante As Double = matrix(0) * (matrix(5) * matrix(10) - matrix(9) * matrix(6)) -
                                     matrix(4) * (matrix(1) * matrix(10) - matrix(9) * matrix(2)) +
                                     matrix(8) * (matrix(1) * matrix(6) - matrix(5) * matrix(2))
        If determinante < 0 Then scaleX = -scaleX

        ' Dividing each column by its scale leaves the rotation matrix; rRC names row R and column
        ' C, and column-major storage means matrix(4) is row 0, column 1.
        Dim r00 As Double = matrix(0) / scaleX
        Dim r01 As Double = matrix(4) / scaleY
        Dim r02 As Double = matrix(8) / scaleZ
        Dim r10 As Double = matrix(1) / scaleX
        Dim r11 As Double = matrix(5) / scaleY
        Dim r12 As Double = matrix(9) / scaleZ
        Dim r20 As Double = matrix(2) / scaleX
        Dim r21 As Double = matrix(6) / scaleY
        Dim r22 As Double = matrix(10) / scaleZ

        result = New TransformacionTrs() With {
            .Translation = New Single() {matrix(12), matrix(13), matrix(14)},
            .Rotation = CrearQuaternionDesdeMatriz(r00, r01, r02, r10, r11, r12, r20, r21, r22),
            .Scale = New Single() {CSng(scaleX), CSng(scaleY), CSng(scaleZ)}}
        Return True
    End Function

    ''' <summary>
    ''' Converts a rotation matrix to a unit quaternion in glTF's x, y, z, w order. The branch is
    ''' chosen by the trace, or by the largest diagonal element when the trace is not positive, so
    ''' the square root is taken of the largest term and the divisor stays far from zero. Example:
    ''' the identity has trace 3, so scale is sqrt(4) * 2 = 4, w = 1 and x, y, z = 0.
    ''' </summary>
    Private Function CrearQuaternionDesdeMatriz(r00 As Double, r01 As Double, r02 As Double, r10 As Double, r11 As Double, r12 As Double, r20 As Double, r21 As Double, r22 As Double) As Single()
        Dim x As Double
        Dim y As Double
        Dim z As Double
        Dim w As Double
        Dim trace As Double = r00 + r11 + r22

        If trace > 0 Then
            Dim scale As Double = Math.Sqrt(trace + 1.0) * 2.0
            w = 0.25 * scale
            x = (r21 - r12) / scale
            y = (r02 - r20) / scale
            z = (r10 - r01) / scale
        ElseIf r00 > r11 AndAlso r00 > r22 Then
            Dim scale As Double = Math.Sqrt(1.0 + r00 - r11 - r22) * 2.0
            w = (r21 - r12) / scale
            x = 0.25 * scale
            y = (r01 + r10) / scale
            z = (r02 + r20) / scale
        ElseIf r11 > r22 Then
            Dim scale As Double = Math.Sqrt(1.0 + r11 - r00 - r22) * 2.0
            w = (r02 - r20) / scale
            x = (r01 + r10) / scale
            y = 0.25 * scale
            z = (r12 + r21) / scale
        Else
            Dim scale As Double = Math.Sqrt(1.0 + r22 - r00 - r11) * 2.0
            w = (r10 - r01) / scale
            x = (r02 + r20) / scale
            y = (r12 + r21) / scale
            z = 0.25 * scale
        End If

        ' Renormalizing removes rounding drift; a near-zero magnitude gives the identity rotation.
        Dim magnitud As Double = Math.Sqrt(x * x + y * y + z * z + w * w)
        If magnitud <= 0.0000000001 Then Return New Single() {0, 0, 0, 1}
        Return New Single() {CSng(x / magnitud), CSng(y / magnitud), CSng(z / magnitud), CSng(w / magnitud)}
    End Function

    ''' <summary>
    ''' q and -q describe the same rotation; when their dot product is negative, linear
    ''' interpolation would turn the long way round, so the end quaternion is negated in place. Both
    ''' arrays must have at least four elements.
    ''' </summary>
    Private Sub AsegurarRecorridoCortoQuaternion(inicial As Single(), final As Single())
        Dim dot As Double = inicial(0) * final(0) + inicial(1) * final(1) + inicial(2) * final(2) + inicial(3) * final(3)
        If dot >= 0 Then Return
        For indice As Integer = 0 To final.Length - 1
            final(indice) = -final(indice)
        Next
    End Sub

    ''' <summary>
    ''' Null or unequal-length vectors count as different; otherwise any component off by more than
    ''' the tolerance does.
    ''' </summary>
    Private Function SonVectoresDistintos(primero As Single(), segundo As Single(), tolerancia As Single) As Boolean
        If primero Is Nothing OrElse segundo Is Nothing OrElse primero.Length <> segundo.Length Then Return True
        For indice As Integer = 0 To primero.Length - 1
            If Math.Abs(primero(indice) - segundo(indice)) > tolerancia Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Concatenates start and end values into one keyframe output array, so (0,0,0) and (0.1,0,0)
    ''' become 0,0,0,0.1,0,0.
    ''' </summary>
    Private Function CombinarVectores(primero As Single(), segundo As Single()) As Single()
        Dim resultado(primero.Length + segundo.Length - 1) As Single
        Array.Copy(primero, 0, resultado, 0, primero.Length)
        Array.Copy(segundo, 0, resultado, primero.Length, segundo.Length)
        Return resultado
    End Function

    ''' <summary>
    ''' Rounds the length up to a multiple of four with zero bytes; 10 bytes gives padding (4 - 2)
    ''' Mod 4 = 2 and a 12-byte result, while 8 bytes gives 0 and the same array is returned.
    ''' </summary>
    Private Function AlinearBytesBinariosA4(data As Byte()) As Byte()
        Dim relleno As Integer = (4 - (data.Length Mod 4)) Mod 4
        If relleno = 0 Then Return data
        Dim resultado(data.Length + relleno - 1) As Byte
        Array.Copy(data, resultado, data.Length)
        Return resultado
    End Function

    ''' <summary>
    ''' Hidden from editor browsing. With a non-empty argument it throws when swApp is Nothing and
    ''' otherwise clears it. With an empty argument, an exception from the same check becomes a text
    ''' report that is returned and written to debug output, and swApp is cleared in the Finally
    ''' block either way; without an exception the result is an empty string.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>
    Public Function Execute(strDebug As String) As String
        Execute = ""
        If strDebug <> "" Then
            If swApp Is Nothing Then Throw New System.NullReferenceException("PRIVORIXExport.swApp == null")
            swApp = Nothing
        Else
            Try
                If swApp Is Nothing Then Throw New System.NullReferenceException("PRIVORIXExport.swApp == null")
            Catch ex As Exception
                Dim exCurrent As Exception = ex
                Dim sb As New System.Text.StringBuilder()
                ' Walks the InnerException chain, writing type, message, HResult as eight hex
                ' digits, source and stack trace for each level, with a separator before every
                ' inner exception.
                While exCurrent IsNot Nothing
                    sb.AppendLine(String.Format("{0}: {1} (0x{2:X8})",
                                                exCurrent.[GetType]().ToString(),
                                                exCurrent.Message,
                                                exCurrent.HResult))
                    sb.AppendLine(String.Format("Source = {0}",
                                                If(exCurrent.Source, "<empty>")))
                    sb.AppendLine(String.Format("Stack trace = {0}",
                                                If(exCurrent.StackTrace, "<empty>")))
                    If exCurrent.InnerException IsNot Nothing Then
                        sb.AppendLine()
                        sb.AppendLine("Inner exception:")
                    End If
                    exCurrent = exCurrent.InnerException
                End While
                Execute = sb.ToString()
                System.Diagnostics.Debug.WriteLine(Execute)
            Finally
                swApp = Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Holds one chunk's type code and raw payload; Data is replaced in place by the injection step
    ''' so the same list can be written back in the original chunk order.
    ''' </summary>
    Private Class GlbChunkData
        Public Property ChunkType As UInteger
        Public Property Data As Byte()
    End Class

End Class
