' Post-processes GLB files from a SolidWorks export: it copies the input to a temporary work file
' and checks its header and chunks. It minifies the JSON chunk without changing any values, then
' passes the copy through NormalizeGlbWithGltfTransform and CompressGlbWithDraco and moves the
' result onto the output path, retrying while the file is locked. ResetLastCompressionDiagnostics
' clears the public Last* properties at the start of each compression, and later steps fill them
' in so callers can inspect the last run. Texture helpers append image bytes to a shared binary
' buffer list and hand out sequential glTF indices, reusing one entry for a repeated path.
' Per-path caches and a throttled UI pump are kept on the instance and shared by all calls.
Option Strict Off
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports System.Web.Script.Serialization
Imports System.Text
Imports System.Threading

<Guid("fcaaccd5-4cd6-4682-a2d6-5f5c3d34c3d8")>
Partial Public Class PRIVORIXExport
    Public Property DuplicateGeneratedGlbIntoProjectFolder As Boolean = True
    Public Property AllowUiPumpDuringGlbExport As Boolean = True
    ''' <summary>
    ''' Resolved once when the instance is built: two folders above the application base directory,
    ''' then "generated-glb".
    ''' </summary>
    Private ReadOnly GeneratedGlbProjectFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "generated-glb"))
    Private Const DebugBreakMaterialFileName As String = "matte steel.p2m"
    Private Const DebugBreakOnMaterialCatalogLoad = False
    Private DebugBreakMaterialTriggered As Boolean = False
    Private DebugBreakMaterialCatalogTriggered As Boolean = False
    ''' <summary>
    ''' These caches use case-insensitive keys, so paths that differ only in letter case share one
    ''' entry. They stay filled for the life of the instance.
    ''' </summary>
    Private ReadOnly P2mPropertiesCache As New Dictionary(Of String, P2mProperties)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly MetalAppearancePathCache As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly TextureAverageColorCache As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly MissingTextureAverageColorPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Filled by IsPlaceholderCheckerTexture. It stores negative answers and failed reads as well
    ''' as positive ones.
    ''' </summary>
    Private ReadOnly PlaceholderCheckerTextureCache As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Throttle state for PumpUiDuringGlbExport. DateTime.MinValue marks that no pump has happened
    ''' yet.
    ''' </summary>
    Private LastUiPumpDuringExport As DateTime = DateTime.MinValue
    Private UiPumpDuringExportInProgress As Boolean = False
    ''' <summary>
    ''' Keeps the UI responsive during long exports by calling Application.DoEvents at most once
    ''' every 250 ms, unless force is set. For example, calls at 0, 100 and 300 ms pump only at 0
    ''' and 300. The in-progress flag stops re-entry, because DoEvents can dispatch events that call
    ''' back into this method.
    ''' </summary>
    Private Sub PumpUiDuringGlbExport(Optional ByVal force As Boolean = False)
        If Not AllowUiPumpDuringGlbExport Then Return
        If UiPumpDuringExportInProgress Then Return
        Try
            Dim now As DateTime = DateTime.UtcNow
            ' The first call always pumps because the timestamp is still MinValue. Later calls
            ' pump only after the 250 ms gap or when forced.
            If Not force AndAlso LastUiPumpDuringExport <> DateTime.MinValue AndAlso (now - LastUiPumpDuringExport).TotalMilliseconds < 250.0 Then
                Return
            End If
            LastUiPumpDuringExport = now
            UiPumpDuringExportInProgress = True
            ' Any exception from message processing is swallowed by the empty Catch, so a UI
            ' failure does not abort the export.
            Application.DoEvents()
        Catch
        Finally
            ' Runs on every exit, including the early Return above. That path is only reached
            ' while the flag is already False, so it stays consistent.
            UiPumpDuringExportInProgress = False
        End Try
    End Sub
    Public Sub obtenercontorno()
    End Sub
    Private MaterialCatalogLoadAttempted As Boolean = False
    Private MaterialCatalogLoaded As Boolean = False
    Private MaterialCatalogFilePath As String = ""
    ''' <summary>
    ''' These are three indexes over the same catalog records. The relative path index holds one
    ''' record per key. The file name and shader name indexes hold lists, because several records
    ''' can share those keys.
    ''' </summary>
    Private ReadOnly MaterialCatalogByRelativePath As New Dictionary(Of String, MaterialCatalogRecord)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly MaterialCatalogByFileName As New Dictionary(Of String, List(Of MaterialCatalogRecord))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly MaterialCatalogByShaderName As New Dictionary(Of String, List(Of MaterialCatalogRecord))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly DspbrFileByName As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly DspbrCatalogScannedRoots As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly P2mFileByName As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly P2mCatalogScannedRoots As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private Const USAR_CATALOGO_JSON_MATERIALES_SOLIDWORKS As Boolean = True

    ' ==========================================================
    '   Compresión de GLB mediante Draco
    ' ==========================================================
    ' Responsabilidad mínima de este módulo:
    '  - compresión única sobre el archivo exportado con nombre "<archivo>_comprimido.glb".
    ' ==========================================================

    Public licenciasPermitidas As New List(Of String) From {
        "<NUMERO_SERIE_1>",
        "<NUMERO_SERIE_2>",
        "<NUMERO_SERIE_3>",
        "<NUMERO_SERIE_4>",
        "<NUMERO_SERIE_5>",
        "<NUMERO_SERIE_6>",
        "<NUMERO_SERIE_7>"}

    Public MSG_Esta_funcion_solo_es_aplicable_a_Piezas As String = "Esta función solo es aplicable a Piezas."
    Public MSG_No_existe_documento_activo As String = "No existe documento activo."

    Private respuesta As Double
    Private swmodel As ModelDoc2
    Private thisConfig As Configuration
    Private filelocation As String
    Private Filename As String
    Private fullname As String

    ' Diagnóstico de la última compresión GLB.
    Public Property LastDracoCliPath As String = ""
    ''' <summary>
    ''' All seven properties are cleared at the start of CompressExistingGlbInternal, so values from
    ''' an earlier run never mix with the current one.
    ''' </summary>
    Public Property LastDracoWasFound As Boolean = False
    Public Property LastDracoWasApplied As Boolean = False
    Public Property LastGlbWasNormalized As Boolean = False
    Public Property LastCompressionStatusMessage As String = ""
    Public Property LastDuplicateOccurrencesSkipped As Integer = 0
    Public Property LastOccurrencesWithoutPersistentReference As Integer = 0

    ''' <summary>
    ''' When this is Nothing, CompressExistingGlbInternal skips the success message box but still
    ''' returns the path.
    ''' </summary>
    Public swApp As SldWorks

    Private modoVistaExplosionada As ModoVistaExplosionadaExperimental = ModoVistaExplosionadaExperimental.Ninguno
    Private ReadOnly transformacionesExplosionadasAnimacion As New Dictionary(Of Integer, TransformacionExplosionadaNodo)()
    Private ultimaVistaExplosionadaExportadaValue As String = ""
    Private ultimasTransformacionesExplosionadasAplicadasValue As Integer

    ''' <summary>
    ''' Compared against each chunk type in MinifyGlbJsonChunk to find the chunk that holds the JSON
    ''' text.
    ''' </summary>
    Private Const GlbJsonChunkType As UInteger = 1313821514UI
    Private Const GlbBinChunkType As UInteger = 5130562UI
    Private Const GltfComponentTypeFloat As Integer = 5126
    Private Const DuracionAnimacionExplosionada As Single = 1.5F

    ' ==========================================================
    '   Compresión GLB: Draco
    ' ==========================================================

    Private Sub ResetLastCompressionDiagnostics()
        ' Called first in CompressExistingGlbInternal, before any validation, so even a run that
        ' throws leaves no stale diagnostics.
        LastDracoCliPath = ""
        LastDracoWasFound = False
        LastDracoWasApplied = False
        LastGlbWasNormalized = False
        LastCompressionStatusMessage = ""
        LastDuplicateOccurrencesSkipped = 0
        LastOccurrencesWithoutPersistentReference = 0
    End Sub

    ''' <summary>
    ''' Public entry point that forwards every argument unchanged to the internal implementation.
    ''' </summary>
    Public Function CompressExistingGlb(ByVal inputGlbPath As String, Optional ByVal outputGlbPath As String = "", Optional ByVal showSuccessMessage As Boolean = True) As String
        Return CompressExistingGlbInternal(inputGlbPath, outputGlbPath, showSuccessMessage)
    End Function

    ''' <summary>
    ''' Public entry point that forwards to ExportModelToGlbInternal with the same arguments.
    ''' </summary>
    Public Function ExportModelToGlb(ByVal swModel As ModelDoc2, Optional ByVal outputGlbPath As String = "", Optional ByVal showSuccessMessage As Boolean = True) As String
        Return ExportModelToGlbInternal(swModel, outputGlbPath, showSuccessMessage)
    End Function

    ''' <summary>
    ''' Tamaño legible: 512 da "512 B", 1536 da "1.50 KB", 3145728 da "3.00 MB".
    ''' </summary>
    Private Function FormatFileSize(ByVal bytes As Long) As String
        ' The loop stops at GB, so larger sizes stay in GB. For example, 2 TB becomes "2048.00
        ' GB".
        Dim units As String() = {"B", "KB", "MB", "GB"}
        Dim size As Double = bytes
        Dim unitIndex As Integer = 0
        While size >= 1024.0 AndAlso unitIndex < units.Length - 1
            size /= 1024.0
            unitIndex += 1
        End While
        ' Sizes below 1024 print the exact integer with no decimals. Invariant culture keeps the
        ' point as the decimal separator whatever the system locale.
        If unitIndex = 0 Then Return bytes.ToString(System.Globalization.CultureInfo.InvariantCulture) & " B"
        Return size.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture) & " " & units(unitIndex)
    End Function

    ''' <summary>
    ''' Validates the input, works on a temporary copy through minify, normalize and Draco steps,
    ''' then moves the copy to the output. If the output is locked it falls back to a temporary
    ''' path. It returns the path of the file actually written, which may not be outputGlbPath.
    ''' </summary>
    Public Function CompressExistingGlbInternal(ByVal inputGlbPath As String, Optional ByVal outputGlbPath As String = "", Optional ByVal showSuccessMessage As Boolean = True) As String
        ResetLastCompressionDiagnostics()
        If String.IsNullOrWhiteSpace(inputGlbPath) Then Throw New ArgumentException("No se ha indicado el archivo GLB de entrada.", "inputGlbPath")
        Dim inputInfo As New FileInfo(inputGlbPath)
        If Not inputInfo.Exists Then Throw New FileNotFoundException("No existe el archivo GLB de entrada.", inputGlbPath)
        If Not String.Equals(inputInfo.Extension, ".glb", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("El archivo seleccionado no tiene extensión .glb.", "inputGlbPath")
        ' Default output goes next to the input. For example, C:\m\pieza.glb becomes
        ' C:\m\pieza_comprimido.glb.
        If String.IsNullOrWhiteSpace(outputGlbPath) Then outputGlbPath = Path.Combine(inputInfo.DirectoryName, Path.GetFileNameWithoutExtension(inputInfo.Name) & "_comprimido.glb")
        Dim outputInfo As New FileInfo(outputGlbPath)
        ' Full paths are compared, so a relative and an absolute spelling of the same file are
        ' both rejected.
        If String.Equals(inputInfo.FullName, outputInfo.FullName, StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("La ruta de salida no puede ser la misma que la ruta de entrada.", "outputGlbPath")
        ' The destination folder is created before the work starts, so the final move has a
        ' target.
        If outputInfo.Directory IsNot Nothing Then outputInfo.Directory.Create()
        ' Every step edits only this GUID-named work copy. The input file is only read, by the
        ' copy below.
        Dim workPath As String = Path.Combine(Path.GetTempPath(), "privorix_glb_work_" & Guid.NewGuid().ToString("N") & ".glb")
        File.Copy(inputInfo.FullName, workPath, True)
        ' The size is captured before any rewriting, to serve as the base of the reduction figure.
        Dim originalSize As Long = inputInfo.Length
        Dim jsonMinified As Boolean
        Try
            jsonMinified = MinifyGlbJsonChunk(workPath)
        Catch
            ' An invalid GLB leaves no work copy behind.
            File.Delete(workPath)
            Throw
        End Try
        If jsonMinified Then LastGlbWasNormalized = True
        ' Both steps modify the work copy in place. Draco's result only feeds the user message.
        NormalizeGlbWithGltfTransform(workPath)
        Dim dracoApplied As Boolean = CompressGlbWithDraco(workPath)
        Dim finalPath As String = outputInfo.FullName
        Dim destinationLocked As Boolean = False
        Try
            ' ReplaceFileWithRetry wraps a persistent failure in an IOException and leaves the
            ' work copy where it was, so the catch can still move it to a temporary name.
            ReplaceFileWithRetry(workPath, outputInfo.FullName)
        Catch ex As IOException
            destinationLocked = True
            finalPath = Path.Combine(Path.GetTempPath(), "privorix_glb_comprimido_" & Guid.NewGuid().ToString("N") & ".glb")
            File.Move(workPath, finalPath)
            ' The note about the lock is appended to any status text an earlier step already set.
            LastCompressionStatusMessage = If(String.IsNullOrWhiteSpace(LastCompressionStatusMessage), "", LastCompressionStatusMessage & " ") & "El destino estaba bloqueado y se dejo el GLB comprimido en una ruta temporal: " & finalPath
        End Try
        Dim finalInfo As New FileInfo(finalPath)
        finalInfo.Refresh()
        ' A missing final file counts as 0 bytes, which reports a 100% reduction.
        Dim finalSize As Long = If(finalInfo.Exists, finalInfo.Length, 0L)
        Dim reduction As Double = 0.0
        ' For example, 4,000,000 bytes shrinking to 1,000,000 gives 75.00. A larger output gives a
        ' negative value. A zero original size leaves the value at 0 instead of dividing by zero.
        If originalSize > 0L Then reduction = (1.0 - CDbl(finalSize) / CDbl(originalSize)) * 100.0
        Dim previousStatus As String = LastCompressionStatusMessage
        ' The size summary goes first, and any earlier status text follows it.
        LastCompressionStatusMessage = String.Format("Tamaño original: {0}. Tamaño final: {1}. Reducción: {2:0.00}%.", FormatFileSize(originalSize), FormatFileSize(finalSize), reduction) & If(String.IsNullOrWhiteSpace(previousStatus), "", " " & previousStatus)
        If showSuccessMessage AndAlso swApp IsNot Nothing Then
            Dim message As String = "GLB comprimido generado:" & vbCrLf & finalInfo.FullName & vbCrLf & vbCrLf & "Original: " & FormatFileSize(originalSize) & vbCrLf & "Final: " & FormatFileSize(finalSize) & vbCrLf & "Reducción: " & reduction.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture) & "%" & vbCrLf & "JSON en una línea: " & If(jsonMinified, "sí", "no era necesario") & vbCrLf & "Draco aplicado: " & If(dracoApplied, "sí", "no") & If(destinationLocked, vbCrLf & "Destino final bloqueado: se generó una copia temporal.", "")
            swApp.SendMsgToUser2(message, swMessageBoxIcon_e.swMbInformation, swMessageBoxBtn_e.swMbOk)
        End If
        Return finalInfo.FullName
    End Function

    ''' <summary>
    ''' Reads every chunk into memory, rewrites only the JSON chunk, and writes the file back only
    ''' if its bytes changed. It returns whether a rewrite happened. Any structural problem throws
    ''' InvalidDataException, and a file shorter than 12 bytes fails in ReadUInt32.
    ''' </summary>
    Private Function MinifyGlbJsonChunk(ByVal glbPath As String) As Boolean
        Dim version As UInteger
        Dim chunks As New List(Of GlbChunkData)()
        Dim foundJson As Boolean = False
        Dim changed As Boolean = False
        Using stream As New FileStream(glbPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using reader As New BinaryReader(stream, Encoding.UTF8)
                Dim magic As UInteger = reader.ReadUInt32()
                version = reader.ReadUInt32()
                Dim declaredLength As UInteger = reader.ReadUInt32()
                ' All three header fields are read before checking, so the stream is already
                ' positioned at the first chunk.
                If magic <> 1179937895UI Then Throw New InvalidDataException("El archivo no es un GLB válido: cabecera magic incorrecta.")
                If version <> 2UI Then Throw New InvalidDataException("Solo se admite GLB versión 2.")
                ' The declared length is capped at the real file size. Bytes past the declared
                ' length are not read, and they are not written back when the file is rewritten.
                Dim endPosition As Long = Math.Min(CLng(declaredLength), stream.Length)
                While stream.Position < endPosition
                    ' Each chunk needs 8 header bytes, a length and a type, before its data.
                    If endPosition - stream.Position < 8L Then Throw New InvalidDataException("GLB incompleto: cabecera de chunk inválida.")
                    Dim chunkLength As UInteger = reader.ReadUInt32()
                    Dim chunkType As UInteger = reader.ReadUInt32()
                    ' Chunks over Int32.MaxValue are rejected because ReadBytes takes an Integer
                    ' count.
                    If chunkLength > 2147483647UI Then Throw New InvalidDataException("GLB demasiado grande para procesarlo en memoria.")
                    If stream.Position + CLng(chunkLength) > endPosition Then Throw New InvalidDataException("GLB incompleto: longitud de chunk fuera del archivo.")
                    Dim chunkBytes As Byte() = reader.ReadBytes(CInt(chunkLength))
                    Dim chunk As New GlbChunkData() With {.ChunkType = chunkType, .Data = chunkBytes}
                    If chunkType = GlbJsonChunkType Then
                        foundJson = True
                        ' Trailing NULs and whitespace padding are stripped so they do not reach
                        ' the minifier, and the minified text is padded again below.
                        Dim jsonText As String = Encoding.UTF8.GetString(chunkBytes).TrimEnd(New Char() {ChrW(0), ControlChars.Tab, ControlChars.Lf, ControlChars.Cr, " "c})
                        Dim minifiedJson As String = MinifyJsonPreservingValues(jsonText)
                        Dim newBytes As Byte() = PadJsonChunkBytes(Encoding.UTF8.GetBytes(minifiedJson))
                        ' JSON that is already minified produces identical bytes, so changed stays
                        ' False and the file is not touched.
                        If newBytes.Length <> chunkBytes.Length OrElse Not newBytes.SequenceEqual(chunkBytes) Then
                            chunk.Data = newBytes
                            changed = True
                        End If
                    End If
                    ' Chunks are kept in their original order, and non-JSON chunks are stored byte
                    ' for byte.
                    chunks.Add(chunk)
                End While
            End Using
        End Using
        If Not foundJson Then Throw New InvalidDataException("El GLB no contiene chunk JSON.")
        If changed Then WriteGlbChunks(glbPath, version, chunks)
        Return changed
    End Function

    ''' <summary>
    ''' Removes whitespace only outside string literals, and keeps everything inside quotes exactly.
    ''' For example, { "a" : "x y" , "b":1 } becomes {"a":"x y","b":1}. It checks only the outer
    ''' braces and a closed final string, not full JSON syntax.
    ''' </summary>
    Private Function MinifyJsonPreservingValues(ByVal jsonText As String) As String
        If String.IsNullOrWhiteSpace(jsonText) Then Throw New InvalidDataException("El chunk JSON del GLB está vacío.")
        Dim trimmed As String = jsonText.Trim()
        If Not trimmed.StartsWith("{", StringComparison.Ordinal) OrElse Not trimmed.EndsWith("}", StringComparison.Ordinal) Then Throw New InvalidDataException("El chunk JSON del GLB no tiene estructura de objeto válida.")
        Dim builder As New StringBuilder(trimmed.Length)
        Dim insideString As Boolean = False
        Dim escaping As Boolean = False
        For Each ch As Char In trimmed
            If insideString Then
                builder.Append(ch)
                If escaping Then
                    escaping = False
                ElseIf ch = "\"c Then
                    escaping = True
                ElseIf ch = """"c Then
                    insideString = False
                End If
            Else
                If ch = """"c Then
                    insideString = True
                    builder.Append(ch)
                ElseIf Not Char.IsWhiteSpace(ch) Then
                    builder.Append(ch)
                End If
            End If
        Next
        ' Reached when input ends inside a string, such as {"a":"x}.
        If insideString Then Throw New InvalidDataException("El chunk JSON del GLB contiene una cadena sin cerrar.")
        Return builder.ToString()
    End Function

    Private Function PadJsonChunkBytes(ByVal data As Byte()) As Byte()
        ' Number of bytes to the next multiple of 4. Length 10 gives (4 - 2) Mod 4 = 2, and length
        ' 12 gives 4 Mod 4 = 0.
        Dim padding As Integer = (4 - data.Length Mod 4) Mod 4
        If padding = 0 Then
            Return data
        Else
            Dim padded(data.Length + padding - 1) As Byte
            Array.Copy(data, padded, data.Length)
            For index As Integer = data.Length To padded.Length - 1
                ' Pads with spaces (byte 32), because the JSON chunk stays valid text when padded
                ' with whitespace.
                padded(index) = 32
            Next
            Return padded
        End If
    End Function

    Private Sub WriteGlbChunks(ByVal glbPath As String, ByVal version As UInteger, ByVal chunks As List(Of GlbChunkData))
        ' The total is the 12 header bytes plus, for each chunk, 8 header bytes and its data. For
        ' example, a 1000-byte JSON chunk and a 5000-byte BIN chunk give 12 + 1008 + 5008 = 6028.
        Dim totalLength As Long = 12L
        For Each chunk As GlbChunkData In chunks
            totalLength += 8 + chunk.Data.Length
        Next
        ' The GLB header stores the total length as a 32-bit unsigned value.
        If totalLength > 4294967295L Then Throw New InvalidDataException("GLB demasiado grande para escribirlo con cabecera GLB v2.")
        Dim tempPath As String = Path.Combine(Path.GetTempPath(), "privorix_glb_" & Guid.NewGuid().ToString("N") & ".glb")
        ' Writing to a fresh GUID-named temporary file means a failure partway through leaves the
        ' original GLB intact.
        Using stream As New FileStream(tempPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
            Using writer As New BinaryWriter(stream, Encoding.UTF8)
                writer.Write(1179937895UI)
                writer.Write(version)
                writer.Write(CUInt(totalLength))
                For Each chunk As GlbChunkData In chunks
                    writer.Write(CUInt(chunk.Data.Length))
                    writer.Write(chunk.ChunkType)
                    writer.Write(chunk.Data)
                Next
            End Using
        End Using
        ' The finished file replaces the original only after it has been written completely.
        ReplaceFileWithRetry(tempPath, glbPath)
    End Sub

    ''' <summary>
    ''' Makes up to 8 attempts to delete the destination and move the source onto it. The waits grow
    ''' between attempts, 150, 300 and so on up to 1200 ms, about 5.4 s in total. Only IOException
    ''' and UnauthorizedAccessException are retried, and any other exception propagates at once.
    ''' </summary>
    Private Sub ReplaceFileWithRetry(ByVal sourcePath As String, ByVal destinationPath As String)
        Dim lastError As Exception = Nothing
        For attempt As Integer = 1 To 8
            Try
                ' Delete and move are separate steps. If the move fails after the delete, the next
                ' attempt finds no destination and just moves.
                If File.Exists(destinationPath) Then File.Delete(destinationPath)
                File.Move(sourcePath, destinationPath)
                Return
            Catch ex As IOException
                lastError = ex
            Catch ex As UnauthorizedAccessException
                lastError = ex
            End Try
            Try
                Thread.Sleep(150 * attempt)
            Catch
            End Try
        Next
        ' The source file is left in place, and its path is given in the message and to the
        ' caller's catch block.
        Throw New IOException("No se pudo reemplazar el GLB de salida porque sigue bloqueado. Se ha dejado una copia temporal en: " & sourcePath, lastError)
    End Sub

    Public Function PadTo4(ByVal data As Byte()) As Byte()
        ' Uses the same arithmetic and space padding as PadJsonChunkBytes, and also logs the
        ' lengths with Debug.Print.
        Dim padding As Integer = (4 - data.Length Mod 4) Mod 4
        Debug.Print(String.Format("PadTo4: Longitud original: {0}, Padding necesario: {1}", data.Length, padding))
        If padding = 0 Then
            Debug.Print("PadTo4: No se necesita padding")
            Return data
        Else
            Dim padded(data.Length + padding - 1) As Byte
            Array.Copy(data, padded, data.Length)
            For index As Integer = data.Length To padded.Length - 1
                padded(index) = 32
            Next
            Debug.Print(String.Format("PadTo4: Nueva longitud: {0}", padded.Length))
            Return padded
        End If
    End Function

    ''' <summary>
    ''' Pads the list in place, with zero bytes by default. For example, 13 bytes get 3 more, to
    ''' reach 16. A Nothing list is ignored.
    ''' </summary>
    Private Sub PadByteListTo4(ByVal bytes As List(Of Byte), Optional ByVal paddingByte As Byte = 0)
        If bytes Is Nothing Then Return
        Dim padding As Integer = (4 - bytes.Count Mod 4) Mod 4
        For index As Integer = 1 To padding
            bytes.Add(paddingByte)
        Next
    End Sub

    ''' <summary>
    ''' Embeds each distinct texture once in binBytes and writes the resulting texture index into
    ''' each material's base colour, normal and metallic-roughness index. Buffer views are numbered
    ''' from firstBufferViewIndex, and images and textures from 0, so the image and texture index of
    ''' each resource are equal. Nothing materials are skipped.
    ''' </summary>
    Private Function PrepareTextureResources(ByVal orderedMaterials As List(Of MaterialDescriptor), ByVal binBytes As List(Of Byte), ByVal firstBufferViewIndex As Integer) As List(Of TextureResource)
        Dim resources As New List(Of TextureResource)()
        If orderedMaterials Is Nothing OrElse binBytes Is Nothing Then
            Return resources
        Else
            Dim resourceByPath As New Dictionary(Of String, TextureResource)(StringComparer.OrdinalIgnoreCase)
            Dim nextBufferViewIndex As Integer = firstBufferViewIndex
            Dim nextImageIndex As Integer = 0
            Dim nextTextureIndex As Integer = 0
            For Each material As MaterialDescriptor In orderedMaterials
                If material Is Nothing Then
                Else
                    Dim baseColorResource As TextureResource = GetOrCreateTextureResource(material.BaseColorTexturePath, resources, resourceByPath, binBytes, nextBufferViewIndex, nextImageIndex, nextTextureIndex)
                    ' If the texture cannot be read, the material's index property is left
                    ' unchanged.
                    If baseColorResource IsNot Nothing Then material.BaseColorTextureIndex = baseColorResource.TextureIndex
                    Dim normalResource As TextureResource = GetOrCreateTextureResource(material.NormalTexturePath, resources, resourceByPath, binBytes, nextBufferViewIndex, nextImageIndex, nextTextureIndex)
                    If normalResource IsNot Nothing Then material.NormalTextureIndex = normalResource.TextureIndex
                    Dim metallicRoughnessResource As TextureResource = GetOrCreateTextureResource(material.MetallicRoughnessTexturePath, resources, resourceByPath, binBytes, nextBufferViewIndex, nextImageIndex, nextTextureIndex)
                    If metallicRoughnessResource IsNot Nothing Then material.MetallicRoughnessTextureIndex = metallicRoughnessResource.TextureIndex
                End If
            Next
            Return resources
        End If
    End Function

    ''' <summary>
    ''' The counters are passed ByRef and advance only when a new image is embedded. A repeated path
    ''' returns the existing resource, and a failure returns Nothing, leaving the counters and the
    ''' buffer unchanged.
    ''' </summary>
    Private Function GetOrCreateTextureResource(ByVal texturePath As String, ByVal resources As List(Of TextureResource), ByVal resourceByPath As Dictionary(Of String, TextureResource), ByVal binBytes As List(Of Byte), ByRef nextBufferViewIndex As Integer, ByRef nextImageIndex As Integer, ByRef nextTextureIndex As Integer) As TextureResource
        If String.IsNullOrWhiteSpace(texturePath) Then Return Nothing
        ' Lookups use the normalised key, so different spellings that normalise the same share one
        ' resource. An empty key is treated as having no texture.
        Dim key As String = NormalizeTexturePathForKey(texturePath)
        If String.IsNullOrWhiteSpace(key) Then Return Nothing
        If resourceByPath.ContainsKey(key) Then Return resourceByPath(key)
        Dim mimeType As String = ""
        Dim imageBytes As Byte() = Nothing
        If Not TryReadTextureImageBytes(texturePath, mimeType, imageBytes) Then Return Nothing
        ' Aligning before recording the offset keeps every image start on a multiple of 4. For
        ' example, a 1001-byte buffer is padded to 1004, and the image starts there.
        PadByteListTo4(binBytes, 0)
        Dim resource As New TextureResource()
        resource.SourcePath = texturePath
        resource.MimeType = mimeType
        resource.Data = imageBytes
        resource.BufferOffset = binBytes.Count
        resource.BufferLength = imageBytes.Length
        resource.BufferViewIndex = nextBufferViewIndex
        resource.ImageIndex = nextImageIndex
        resource.TextureIndex = nextTextureIndex
        ' Every texture points at sampler 0.
        resource.SamplerIndex = 0
        binBytes.AddRange(imageBytes)
        ' Padding after the image keeps the next data appended to the buffer aligned.
        PadByteListTo4(binBytes, 0)
        resources.Add(resource)
        resourceByPath(key) = resource
        nextBufferViewIndex += 1
        nextImageIndex += 1
        nextTextureIndex += 1
        Return resource
    End Function

    ''' <summary>
    ''' glTF only embeds PNG and JPEG: those files are read as they are, any other image format is
    ''' converted to PNG. A missing or unreadable file returns False.
    ''' </summary>
    Private Function TryReadTextureImageBytes(ByVal texturePath As String, ByRef mimeType As String, ByRef imageBytes As Byte()) As Boolean
        mimeType = ""
        imageBytes = Nothing
        Try
            If String.IsNullOrWhiteSpace(texturePath) OrElse Not File.Exists(texturePath) Then Return False
            ' The format is chosen by the file extension, not by the file content. Any extension
            ' other than PNG or JPEG goes through System.Drawing.Bitmap, so a file it cannot
            ' decode ends in the Catch.
            Select Case Path.GetExtension(texturePath).ToLowerInvariant()
                Case ".png"
                    mimeType = "image/png"
                    imageBytes = File.ReadAllBytes(texturePath)
                Case ".jpg", ".jpeg"
                    mimeType = "image/jpeg"
                    imageBytes = File.ReadAllBytes(texturePath)
                Case Else
                    Using bmp As New System.Drawing.Bitmap(texturePath)
                        Using ms As New MemoryStream()
                            bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                            imageBytes = ms.ToArray()
                        End Using
                    End Using
                    mimeType = "image/png"
            End Select
            ' An empty file counts as unreadable.
            Return imageBytes IsNot Nothing AndAlso imageBytes.Length > 0
        Catch ex As Exception
            Debug.Print("No se pudo leer la textura '" & texturePath & "': " & ex.Message)
            ' The outputs are cleared again so a failure never returns partial data.
            mimeType = ""
            imageBytes = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A placeholder checker is a texture named "checker" or an image of only two colours, which
    ''' the appearance leaves in place of a missing picture. The answer is cached per path.
    ''' </summary>
    Private Function IsPlaceholderCheckerTexture(ByVal texturePath As String) As Boolean
        If String.IsNullOrWhiteSpace(texturePath) Then Return False
        Dim cached As Boolean
        ' The cache is checked before any file access, so each path is decoded at most once per
        ' instance.
        If PlaceholderCheckerTextureCache.TryGetValue(texturePath, cached) Then Return cached
        Dim isChecker As Boolean = Path.GetFileNameWithoutExtension(texturePath).IndexOf("checker", StringComparison.OrdinalIgnoreCase) >= 0
        If Not isChecker Then
            Try
                If File.Exists(texturePath) Then
                    Using bmp As New System.Drawing.Bitmap(texturePath)
                        Dim colours As New HashSet(Of Integer)()
                        ' Samples about 64 points per axis. For example, a 1024x512 image uses
                        ' steps of 16 and 8, giving 64x64 samples, and a 200-pixel width uses a
                        ' step of 3, giving 67 columns.
                        Dim stepX As Integer = Math.Max(1, bmp.Width \ 64)
                        Dim stepY As Integer = Math.Max(1, bmp.Height \ 64)
                        For y As Integer = 0 To bmp.Height - 1 Step stepY
                            For x As Integer = 0 To bmp.Width - 1 Step stepX
                                colours.Add(bmp.GetPixel(x, y).ToArgb())
                            Next
                        Next
                        ' Exactly two distinct ARGB values mark a checker. A single colour, three
                        ' or more colours, a missing file or a file that cannot be decoded all
                        ' give False.
                        isChecker = colours.Count = 2
                    End Using
                End If
            Catch
            End Try
        End If
        ' The result is stored whatever it is, so later calls for the same path return it without
        ' reading the file again.
        PlaceholderCheckerTextureCache(texturePath) = isChecker
        Return isChecker
    End Function

End Class
