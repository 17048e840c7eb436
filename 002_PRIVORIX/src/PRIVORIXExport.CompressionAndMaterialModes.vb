' Post-processes an exported GLB with external command-line tools, and moves material data between
' component records and material descriptors. The Draco and normalization steps each locate the
' tool with FindDracoCliPath, run it through CreateToolProcessStartInfo into a temporary file
' beside the GLB, and overwrite the original only when that output passes their checks. They
' report results through the shared fields LastCompressionStatusMessage, LastDracoWasApplied and
' LastGlbWasNormalized. The material helpers clamp colour and PBR values into 0..1, and apply two
' reduced-texture export modes to each component and its primitives. Assembly occurrence colours
' are read through several SolidWorks API routes and overlaid on a base appearance only when they
' differ from the part document's own values.
Imports System.Drawing
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Partial Public Class PRIVORIXExport
    ''' <summary>
    ''' Builds candidate node.exe paths in priority order: the PLOTT3D_NODE_EXE variable first, then
    ''' the tool's folder and up to three parents. It returns the full path of the first candidate
    ''' that exists, or an empty string if none does. Example: for C:\a\b\c\gltf-transform.cmd it
    ''' checks C:\a\b\c\node.exe, C:\a\b\node.exe, C:\a\node.exe and C:\node.exe after the variable.
    ''' </summary>
    Private Function ResolvePrivateNodeExePath(toolPath As String) As String
        Dim candidates As New List(Of String)()

        Try
            ' A failure reading the variable only drops this candidate; the folder search still
            ' runs.
            Dim envValue As String = Environment.GetEnvironmentVariable("PLOTT3D_NODE_EXE")
            If Not String.IsNullOrWhiteSpace(envValue) Then candidates.Add(envValue)
        Catch
        End Try

        Try
            Dim toolFolder As String = System.IO.Path.GetDirectoryName(toolPath)
            If Not String.IsNullOrWhiteSpace(toolFolder) Then
                ' Buscar node.exe en la carpeta de la herramienta y hasta tres
                ' carpetas por encima de ella.
                candidates.Add(System.IO.Path.Combine(toolFolder, "node.exe"))
                candidates.Add(System.IO.Path.Combine(toolFolder, "..", "node.exe"))
                candidates.Add(System.IO.Path.Combine(toolFolder, "..", "..", "node.exe"))
                candidates.Add(System.IO.Path.Combine(toolFolder, "..", "..", "..", "node.exe"))
            End If
        Catch
        End Try

        ' Case-insensitive de-duplication stops a path supplied by both the variable and the
        ' folder search from being probed twice.
        For Each candidate In candidates.Distinct(StringComparer.OrdinalIgnoreCase)
            Try
                ' GetFullPath collapses the ".." segments; a malformed candidate throws here and
                ' is skipped by the empty Catch.
                Dim fullPath As String = System.IO.Path.GetFullPath(candidate)
                If System.IO.File.Exists(fullPath) Then Return fullPath
            Catch
            End Try
        Next

        Return ""
    End Function

    Private Function ResolveGltfTransformCliJsPath(toolPath As String) As String
        ' Cuando la herramienta es el launcher de gltf-transform, buscamos el
        ' cli.js del paquete @gltf-transform/cli junto a él.
        Try
            Dim toolName As String = System.IO.Path.GetFileName(toolPath)
            If Not String.Equals(toolName, "gltf-transform.cmd", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(toolName, "gltf-transform", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(toolName, "gltf-transform.ps1", StringComparison.OrdinalIgnoreCase) Then
                Return ""
            End If

            Dim toolFolder As String = System.IO.Path.GetDirectoryName(toolPath)
            If String.IsNullOrWhiteSpace(toolFolder) Then Return ""

            Dim candidate As String = System.IO.Path.GetFullPath(
                System.IO.Path.Combine(toolFolder, "..", "@gltf-transform", "cli", "bin", "cli.js"))

            If System.IO.File.Exists(candidate) Then Return candidate
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Returns True only when the tool exits with code 0 and writes a non-empty output smaller than
    ''' the input; only then is glbPath overwritten. Every exit path sets
    ''' LastCompressionStatusMessage. LastDracoWasApplied is only ever set to True here, never
    ''' reset.
    ''' </summary>
    Private Function CompressGlbWithDraco(glbPath As String) As Boolean
        Try
            Dim dracoPath As String = FindDracoCliPath()
            If String.IsNullOrWhiteSpace(dracoPath) Then
                Debug.Print("Draco CLI no encontrado. Se omite compresión.")
                LastCompressionStatusMessage = "Draco no encontrado. El GLB se deja sin compresion Draco."
                Return False
            End If

            Dim glbInfo As New System.IO.FileInfo(glbPath)
            If Not glbInfo.Exists Then
                LastCompressionStatusMessage = "No existe el GLB temporal de entrada para aplicar Draco."
                Return False
            End If

            ' Example: C:\out\model.glb gets the temporary output C:\out\model.draco_tmp.glb. A
            ' leftover from an earlier run is deleted so the existence check after the tool
            ' reflects only this run.
            Dim tempOutputPath As String = System.IO.Path.Combine(glbInfo.DirectoryName,
                                                                   System.IO.Path.GetFileNameWithoutExtension(glbInfo.Name) & ".draco_tmp.glb")
            If System.IO.File.Exists(tempOutputPath) Then System.IO.File.Delete(tempOutputPath)

            ' Ejecutar Draco usando el método edgebreaker con encode-speed y
            ' decode-speed fijados en 8.
            Dim startInfo As ProcessStartInfo = CreateToolProcessStartInfo(
                dracoPath,
                $"draco ""{glbPath}"" ""{tempOutputPath}"" --method edgebreaker --encode-speed 8 --decode-speed 8")

            ' The argument line begins with "draco" and quotes both paths so folders containing
            ' spaces reach the tool intact.
            Using toolProcess As Process = Process.Start(startInfo)
                ' The error stream is read alongside the output, so a tool that fills its pipe
                ' does not block while the output is read to the end.
                Dim stdErrorTask As Threading.Tasks.Task(Of String) = toolProcess.StandardError.ReadToEndAsync()
                Dim stdOutput As String = toolProcess.StandardOutput.ReadToEnd()
                ' Blocks until the error stream reaches its end, which happens once the tool has
                ' closed both pipes.
                Dim stdError As String = stdErrorTask.Result
                ' Waiting after both streams are drained guarantees ExitCode is available on the
                ' next line.
                toolProcess.WaitForExit()

                ' On a non-zero exit the partial output is removed and the input GLB is left
                ' untouched.
                If toolProcess.ExitCode <> 0 Then
                    Debug.Print("Error comprimiendo GLB con Draco:")
                    Debug.Print(stdOutput)
                    Debug.Print(stdError)
                    LastCompressionStatusMessage = "La herramienta Draco devolvio un error. Revisar la salida de depuracion."
                    If System.IO.File.Exists(tempOutputPath) Then System.IO.File.Delete(tempOutputPath)
                    Return False
                End If
            End Using

            ' A zero exit code without an output file is still treated as a failure.
            If Not System.IO.File.Exists(tempOutputPath) Then
                LastCompressionStatusMessage = "Draco finalizo sin generar el archivo GLB comprimido."
                Return False
            End If

            Dim compressedInfo As New System.IO.FileInfo(tempOutputPath)
            ' Example: an input of 5,000,000 bytes and an output of 1,200,000 bytes replaces the
            ' GLB. An empty output, or one of 5,000,000 bytes or more, is discarded and the
            ' original kept.
            If compressedInfo.Length > 0 AndAlso compressedInfo.Length < glbInfo.Length Then
                ' Copy with overwrite replaces the original GLB in place; the temporary file is
                ' then deleted.
                System.IO.File.Copy(tempOutputPath, glbPath, True)
                System.IO.File.Delete(tempOutputPath)

                LastDracoWasApplied = True
                LastCompressionStatusMessage = $"Draco aplicado correctamente. Tamaño original: {glbInfo.Length} bytes. Tamaño comprimido: {compressedInfo.Length} bytes."
                Debug.Print($"Draco aplicado. Tamaño original: {glbInfo.Length} bytes. Tamaño comprimido: {compressedInfo.Length} bytes.")
                Return True
            End If

            System.IO.File.Delete(tempOutputPath)
            LastCompressionStatusMessage = "Draco se encontro, pero el archivo comprimido no mejoro el tamaño y se mantuvo el GLB original."
            Debug.Print("Draco no redujo el tamaño. Se conserva el GLB sin comprimir.")
            Return False

        Catch ex As Exception
            ' Any exception, including one from the tool lookup or the file operations, becomes a
            ' False result with the exception text in the status message.
            LastCompressionStatusMessage = "Error aplicando Draco: " & ex.Message
            Debug.Print("Error aplicando Draco: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Re-serializes the GLB with the tool's "copy" command, using the same tool lookup as the
    ''' Draco step. Unlike compression, any non-empty output replaces the original, even a larger
    ''' one, and LastGlbWasNormalized is set. Failures are only printed to the debug output; no
    ''' status message or return value reports them.
    ''' </summary>
    Private Sub NormalizeGlbWithGltfTransform(glbPath As String)
        Try
            Dim gltfTransformPath As String = FindDracoCliPath()
            If String.IsNullOrWhiteSpace(gltfTransformPath) Then
                Debug.Print("gltf-transform no encontrado. Se omite normalización.")
                Return
            End If

            Dim glbInfo As New System.IO.FileInfo(glbPath)
            If Not glbInfo.Exists Then Return

            ' Example: model.glb gets the temporary file model.normalized_tmp.glb in the same
            ' folder; a stale copy is removed first.
            Dim tempOutputPath As String = System.IO.Path.Combine(glbInfo.DirectoryName,
                                                                   System.IO.Path.GetFileNameWithoutExtension(glbInfo.Name) & ".normalized_tmp.glb")
            If System.IO.File.Exists(tempOutputPath) Then System.IO.File.Delete(tempOutputPath)

            ' Proceso de normalización con gltf-transform: la subcomanda "copy"
            ' re-serializa el GLB en un archivo temporal.
            Dim startInfo As ProcessStartInfo = CreateToolProcessStartInfo(
                gltfTransformPath,
                $"copy ""{glbPath}"" ""{tempOutputPath}""")

            Using toolProcess As Process = Process.Start(startInfo)
                Dim stdErrorTask As Threading.Tasks.Task(Of String) = toolProcess.StandardError.ReadToEndAsync()
                Dim stdOutput As String = toolProcess.StandardOutput.ReadToEnd()
                Dim stdError As String = stdErrorTask.Result
                toolProcess.WaitForExit()

                If toolProcess.ExitCode <> 0 Then
                    Debug.Print("Error normalizando GLB con gltf-transform copy:")
                    Debug.Print(stdOutput)
                    Debug.Print(stdError)
                    If System.IO.File.Exists(tempOutputPath) Then System.IO.File.Delete(tempOutputPath)
                    Return
                End If
            End Using

            If Not System.IO.File.Exists(tempOutputPath) Then Return

            Dim normalizedInfo As New System.IO.FileInfo(tempOutputPath)
            ' There is no size comparison here; only an empty output is rejected.
            If normalizedInfo.Length > 0 Then
                System.IO.File.Copy(tempOutputPath, glbPath, True)
                LastGlbWasNormalized = True
                Debug.Print($"GLB normalizado con gltf-transform. Tamaño original: {glbInfo.Length} bytes. Tamaño normalizado: {normalizedInfo.Length} bytes.")
            End If

            ' The temporary file is deleted whether or not it was copied over the GLB.
            System.IO.File.Delete(tempOutputPath)

        Catch ex As Exception
            Debug.Print("Error en la normalización del GLB: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The name falls back to "Material_" plus the component name when blank. Colour, alpha,
    ''' metallic and roughness are clamped to 0..1. HasDirectNameOverride always starts False.
    ''' ApplyNativeLikePbr runs last, so it sees the clamped values and the final texture paths.
    ''' </summary>
    Private Function CreateMaterialDescriptorFromComponent(compData As ComponentMeshData) As MaterialDescriptor
        Dim material As New MaterialDescriptor()
        material.Name = If(String.IsNullOrWhiteSpace(compData.MaterialName), $"Material_{compData.Name}", compData.MaterialName)
        material.R = Clamp01(compData.MaterialR)
        material.G = Clamp01(compData.MaterialG)
        material.B = Clamp01(compData.MaterialB)
        material.Alpha = Clamp01(compData.MaterialAlpha)
        material.Metallic = Clamp01(compData.MaterialMetallic)
        material.Roughness = Clamp01(compData.MaterialRoughness)
        material.HasCustomMaterial = compData.HasCustomMaterial
        material.ForceMetalAppearance = compData.MaterialIsMetal
        material.HasDirectColorOverride = compData.HasDirectColorOverride
        material.HasDirectNameOverride = False
        material.BaseColorTexturePath = compData.BaseColorTexturePath
        material.NormalTexturePath = compData.NormalTexturePath
        material.MetallicRoughnessTexturePath = compData.MetallicRoughnessTexturePath
        ' Flooring keeps scales positive: 0 or -2 becomes 0.000001, while 3 stays 3.
        material.TextureScaleU = Math.Max(0.000001, compData.TextureScaleU)
        material.TextureScaleV = Math.Max(0.000001, compData.TextureScaleV)
        material.DoubleSided = compData.MaterialDoubleSided
        ApplyNativeLikePbr(material)
        Return material
    End Function

    ''' <summary>
    ''' Aplica el modo GLB ligero: las texturas de color base se sustituyen por
    ''' un color representativo y se eliminan todas las texturas de los
    ''' componentes y de sus primitivas.
    ''' </summary>
    Private Sub AplicarModoGlbLigeroSinTexturas(componentData As List(Of ComponentMeshData))
        If componentData Is Nothing Then Return

        ' Counts visited primitives, including those whose Material is Nothing, because the helper
        ' returns early but the counter still advances.
        Dim materialesSimplificados As Integer = 0
        ' Passed ByRef to both the component-level and primitive-level conversions, so one total
        ' covers both levels.
        Dim texturasConvertidasAColor As Integer = 0

        For Each compData In componentData
            If compData Is Nothing Then Continue For

            ' The component's own fields are converted first. Each primitive's material is then
            ' converted from its own texture, so the component colour is not copied onto
            ' primitives.
            AplicarModoMaterialLigeroSinTexturasAComponente(compData, texturasConvertidasAColor)

            ' Primitives must not be Nothing; a missing list would throw here rather than be
            ' skipped.
            For Each prim In compData.Primitives
                If prim Is Nothing Then Continue For
                AplicarModoMaterialLigeroSinTexturas(prim.Material, texturasConvertidasAColor)
                materialesSimplificados += 1
            Next
        Next

        Debug.Print($"[GLB LIGERO] Materiales sin texturas aplicado. Primitivas/materiales: {materialesSimplificados}. Texturas convertidas a color medio: {texturasConvertidasAColor}.")
    End Sub

    ''' <summary>
    ''' The representative colour is sampled from BaseColorTexturePath before that path is cleared.
    ''' In the reverse order there would be no texture left to sample, and the texture's colour
    ''' would be lost. Scales are reset to 1.0. The name is rebuilt from the final values, so
    ''' components with the same look end up with the same name.
    ''' </summary>
    Private Sub AplicarModoMaterialLigeroSinTexturasAComponente(compData As ComponentMeshData, ByRef texturasConvertidasAColor As Integer)
        If compData Is Nothing Then Return

        AplicarColorRepresentativoDeTexturaLigera(compData, texturasConvertidasAColor)

        compData.BaseColorTexturePath = ""
        compData.NormalTexturePath = ""
        compData.MetallicRoughnessTexturePath = ""
        compData.TextureScaleU = 1.0
        compData.TextureScaleV = 1.0
        compData.MaterialName = CrearNombreMaterialLigeroSinTexturas(
            compData.MaterialR,
            compData.MaterialG,
            compData.MaterialB,
            compData.MaterialAlpha,
            compData.MaterialMetallic,
            compData.MaterialRoughness
        )
    End Sub

    ''' <summary>
    ''' Same order as the component version: sample the colour, then clear the paths. Texture
    ''' indices are also set to -1 so no stale index still points at a removed texture.
    ''' HasDirectNameOverride is cleared because the name is replaced by the generated one.
    ''' </summary>
    Private Sub AplicarModoMaterialLigeroSinTexturas(material As MaterialDescriptor,
                                                        ByRef texturasConvertidasAColor As Integer)
        If material Is Nothing Then Return

        AplicarColorRepresentativoDeTexturaLigera(material, texturasConvertidasAColor)

        material.BaseColorTexturePath = ""
        material.NormalTexturePath = ""
        material.MetallicRoughnessTexturePath = ""
        material.BaseColorTextureIndex = -1
        material.NormalTextureIndex = -1
        material.MetallicRoughnessTextureIndex = -1
        material.TextureScaleU = 1.0
        material.TextureScaleV = 1.0
        material.HasDirectNameOverride = False
        material.Name = CrearNombreMaterialLigeroSinTexturas(
            material.R,
            material.G,
            material.B,
            material.Alpha,
            material.Metallic,
            material.Roughness
        )
    End Sub

    ''' <summary>
    ''' Encodes the material's look into its name: RGB and alpha as two-digit hex of 0..255,
    ''' metallic and roughness as three-digit percentages. Example: r=1, g=0.5, b=0, alpha=1,
    ''' metallic=0.2, roughness=0.75 gives 255, 128 (CInt rounds 127.5 to even), 0, 255, 20, 75, so
    ''' "LigeroSinTexturas_FF8000_AFF_M020_R075". Equal inputs always yield equal names.
    ''' </summary>
    Private Function CrearNombreMaterialLigeroSinTexturas(r As Double,
                                                           g As Double,
                                                           b As Double,
                                                           alpha As Double,
                                                           metallic As Double,
                                                           roughness As Double) As String
        Dim rr As Integer = CInt(Clamp01(r) * 255.0)
        Dim gg As Integer = CInt(Clamp01(g) * 255.0)
        Dim bb As Integer = CInt(Clamp01(b) * 255.0)
        Dim aa As Integer = CInt(Clamp01(alpha) * 255.0)
        Dim mm As Integer = CInt(Clamp01(metallic) * 100.0)
        Dim roughnessPercent As Integer = CInt(Clamp01(roughness) * 100.0)

        ' The invariant culture keeps the generated name the same on every machine locale.
        Return String.Format(Globalization.CultureInfo.InvariantCulture,
                             "LigeroSinTexturas_{0:X2}{1:X2}{2:X2}_A{3:X2}_M{4:000}_R{5:000}",
                             rr, gg, bb, aa, mm, roughnessPercent)
    End Function

    ''' <summary>
    ''' Leaves the component untouched and returns False when there is no base-colour texture or no
    ''' colour can be read from it. Otherwise it scales the 0..255 channels to 0..1, marks the
    ''' material custom and increments the shared counter; alpha is not changed. Example: a colour
    ''' of (128, 64, 255) becomes 0.502, 0.251, 1.0.
    ''' </summary>
    Private Function AplicarColorRepresentativoDeTexturaLigera(compData As ComponentMeshData,
                                                               ByRef texturasConvertidasAColor As Integer) As Boolean
        Dim texturaColor As Color = Nothing
        If compData Is Nothing OrElse String.IsNullOrWhiteSpace(compData.BaseColorTexturePath) Then Return False

        If Not TryGetRepresentativeTextureColor(compData.BaseColorTexturePath, texturaColor) Then Return False

        compData.MaterialR = Clamp01(texturaColor.R / 255.0)
        compData.MaterialG = Clamp01(texturaColor.G / 255.0)
        compData.MaterialB = Clamp01(texturaColor.B / 255.0)
        compData.HasCustomMaterial = True
        texturasConvertidasAColor += 1
        Return True
    End Function

    ''' <summary>
    ''' Descriptor overload with the same rules: no texture or no readable colour means False with
    ''' nothing changed. Only R, G, B and HasCustomMaterial are written.
    ''' </summary>
    Private Function AplicarColorRepresentativoDeTexturaLigera(material As MaterialDescriptor,
                                                               ByRef texturasConvertidasAColor As Integer) As Boolean
        Dim texturaColor As Color = Nothing
        If material Is Nothing OrElse String.IsNullOrWhiteSpace(material.BaseColorTexturePath) Then Return False

        If Not TryGetRepresentativeTextureColor(material.BaseColorTexturePath, texturaColor) Then Return False

        material.R = Clamp01(texturaColor.R / 255.0)
        material.G = Clamp01(texturaColor.G / 255.0)
        material.B = Clamp01(texturaColor.B / 255.0)
        material.HasCustomMaterial = True
        texturasConvertidasAColor += 1
        Return True
    End Function

    ''' <summary>
    ''' Modo "Texturas color base sin mapas PBR": se conserva la textura de
    ''' color base y se eliminan normalTexture y metallicRoughnessTexture de los
    ''' componentes y de sus primitivas.
    ''' </summary>
    Private Sub AplicarModoTexturasColorBaseSinMapasPBR(componentData As List(Of ComponentMeshData))
        If componentData Is Nothing Then Return

        ' Counts visited primitives, including those whose Material is Nothing.
        Dim primitivasProcesadas As Integer = 0
        Dim texturasColorBaseConservadas As Integer = 0
        Dim mapasPbrEliminados As Integer = 0

        For Each compData In componentData
            If compData Is Nothing Then Continue For

            ' Counting happens before clearing, so the totals report the maps actually removed.
            ' The counters are shared with the primitive level, so a map present on both a
            ' component and its primitive is counted twice.
            If Not String.IsNullOrWhiteSpace(compData.BaseColorTexturePath) Then texturasColorBaseConservadas += 1
            If Not String.IsNullOrWhiteSpace(compData.NormalTexturePath) Then mapasPbrEliminados += 1
            If Not String.IsNullOrWhiteSpace(compData.MetallicRoughnessTexturePath) Then mapasPbrEliminados += 1

            ' Only the normal and metallic-roughness paths are cleared; the base-colour path and
            ' the texture scales stay as they were.
            compData.NormalTexturePath = ""
            compData.MetallicRoughnessTexturePath = ""

            For Each prim In compData.Primitives
                If prim Is Nothing Then Continue For
                AplicarModoMaterialTexturaColorBaseSinMapasPBR(prim.Material, texturasColorBaseConservadas, mapasPbrEliminados)
                primitivasProcesadas += 1
            Next
        Next

        Debug.Print($"[GLB COLOR BASE] Modo sin mapas PBR aplicado. Primitivas/materiales: {primitivasProcesadas}. Texturas color base conservadas: {texturasColorBaseConservadas}. Mapas PBR eliminados: {mapasPbrEliminados}.")
    End Sub

    ''' <summary>
    ''' Counts before clearing, then resets both PBR map paths and their indices to -1 together. The
    ''' base-colour path and BaseColorTextureIndex are left as they are.
    ''' </summary>
    Private Sub AplicarModoMaterialTexturaColorBaseSinMapasPBR(material As MaterialDescriptor,
                                                                ByRef texturasColorBaseConservadas As Integer,
                                                                ByRef mapasPbrEliminados As Integer)
        If material Is Nothing Then Return

        If Not String.IsNullOrWhiteSpace(material.BaseColorTexturePath) Then texturasColorBaseConservadas += 1
        If Not String.IsNullOrWhiteSpace(material.NormalTexturePath) Then mapasPbrEliminados += 1
        If Not String.IsNullOrWhiteSpace(material.MetallicRoughnessTexturePath) Then mapasPbrEliminados += 1

        material.NormalTexturePath = ""
        material.MetallicRoughnessTexturePath = ""
        material.NormalTextureIndex = -1
        material.MetallicRoughnessTextureIndex = -1
    End Sub

    ''' <summary>
    ''' Field-by-field copy, so later edits to the clone do not touch the source. Nothing in gives
    ''' Nothing out. A field added to MaterialDescriptor must also be copied here, or clones will
    ''' carry its default value.
    ''' </summary>
    Private Function CloneMaterial(material As MaterialDescriptor) As MaterialDescriptor
        If material Is Nothing Then Return Nothing

        Dim cloned As New MaterialDescriptor()
        cloned.Name = material.Name
        cloned.R = material.R
        cloned.G = material.G
        cloned.B = material.B
        cloned.Alpha = material.Alpha
        cloned.Metallic = material.Metallic
        cloned.Roughness = material.Roughness
        cloned.HasCustomMaterial = material.HasCustomMaterial
        cloned.ForceMetalAppearance = material.ForceMetalAppearance
        cloned.HasDirectColorOverride = material.HasDirectColorOverride
        cloned.HasDirectNameOverride = material.HasDirectNameOverride
        cloned.BaseColorTexturePath = material.BaseColorTexturePath
        cloned.NormalTexturePath = material.NormalTexturePath
        cloned.MetallicRoughnessTexturePath = material.MetallicRoughnessTexturePath
        cloned.BaseColorTextureIndex = material.BaseColorTextureIndex
        cloned.NormalTextureIndex = material.NormalTextureIndex
        cloned.MetallicRoughnessTextureIndex = material.MetallicRoughnessTextureIndex
        cloned.TextureScaleU = material.TextureScaleU
        cloned.TextureScaleV = material.TextureScaleV
        cloned.DoubleSided = material.DoubleSided
        Return cloned
    End Function

    ''' <summary>
    ''' Writes a descriptor back onto a component, clamping values to 0..1 and flooring texture
    ''' scales at 0.000001. HasCustomMaterial becomes True when any of the three override flags is
    ''' set. Texture indices have no counterpart on the component and are not carried over. A
    ''' Nothing argument leaves the component unchanged.
    ''' </summary>
    Private Sub ApplyMaterialDescriptorToComponent(compData As ComponentMeshData, material As MaterialDescriptor)
        If compData Is Nothing OrElse material Is Nothing Then Return

        compData.MaterialName = material.Name
        compData.MaterialR = Clamp01(material.R)
        compData.MaterialG = Clamp01(material.G)
        compData.MaterialB = Clamp01(material.B)
        compData.MaterialAlpha = Clamp01(material.Alpha)
        compData.MaterialMetallic = Clamp01(material.Metallic)
        compData.MaterialRoughness = Clamp01(material.Roughness)
        compData.HasCustomMaterial = material.HasCustomMaterial OrElse material.HasDirectColorOverride OrElse material.HasDirectNameOverride
        compData.HasDirectColorOverride = material.HasDirectColorOverride
        ' The threshold uses the unclamped Metallic: 0.95 or more marks the component as metal,
        ' while 0.94 does so only when ForceMetalAppearance is set.
        compData.MaterialIsMetal = material.ForceMetalAppearance OrElse material.Metallic >= 0.95
        compData.BaseColorTexturePath = material.BaseColorTexturePath
        compData.NormalTexturePath = material.NormalTexturePath
        compData.MetallicRoughnessTexturePath = material.MetallicRoughnessTexturePath
        compData.TextureScaleU = Math.Max(0.000001, material.TextureScaleU)
        compData.TextureScaleV = Math.Max(0.000001, material.TextureScaleV)
        compData.MaterialDoubleSided = material.DoubleSided
    End Sub

    ''' <summary>
    ''' Tries three late-bound routes in order: the MaterialPropertyValues property,
    ''' GetMaterialPropertyValues2, then GetMaterialPropertyValues, both methods for this
    ''' configuration. The first non-Nothing result is returned raw, and callers convert it.
    ''' CallByName resolves each member at run time, so a route that is missing or throws is skipped
    ''' by its empty Catch.
    ''' </summary>
    Private Function TryGetComponentOccurrenceMaterialPropertyValues(swComp As Component2) As Object
        If swComp Is Nothing Then Return Nothing

        Try
            Dim propsAsProperty As Object = CallByName(swComp, "MaterialPropertyValues", CallType.Get)
            If propsAsProperty IsNot Nothing Then Return propsAsProperty
        Catch
        End Try

        Try
            Dim propsAsGetMethod2 As Object = CallByName(swComp, "GetMaterialPropertyValues2", CallType.Method, swInConfigurationOpts_e.swThisConfiguration, Nothing)
            If propsAsGetMethod2 IsNot Nothing Then Return propsAsGetMethod2
        Catch
        End Try

        Try
            Dim propsAsGetMethod As Object = CallByName(swComp, "GetMaterialPropertyValues", CallType.Method, swInConfigurationOpts_e.swThisConfiguration, Nothing)
            If propsAsGetMethod IsNot Nothing Then Return propsAsGetMethod
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the values through the document's extension for this configuration; any exception, or
    ''' a missing model or extension, gives Nothing.
    ''' </summary>
    Private Function TryGetDocumentMaterialPropertyValues(swModel As ModelDoc2) As Double()
        Try
            If swModel Is Nothing OrElse swModel.Extension Is Nothing Then Return Nothing
            Return TryConvertToDoubleArray(swModel.Extension.GetMaterialPropertyValues(CInt(swInConfigurationOpts_e.swThisConfiguration), Nothing))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Accepts a result only when it converts to at least three values, enough for RGB; shorter
    ''' arrays fall through to the second member name and then to Nothing.
    ''' </summary>
    Private Function TryGetModelMaterialPropertyValues(swModel As ModelDoc2) As Double()
        If swModel Is Nothing Then Return Nothing

        Dim props As Double() = TryConvertToDoubleArray(TryGetMemberValue(swModel, "MaterialPropertyValues"))
        If props IsNot Nothing AndAlso props.Length >= 3 Then Return props

        props = TryConvertToDoubleArray(TryGetMemberValue(swModel, "MaterialPropertyValues2"))
        If props IsNot Nothing AndAlso props.Length >= 3 Then Return props

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when either the colour or the alpha was written; the two are extracted
    ''' independently, so one can change without the other. markAsDirectColor can only set
    ''' HasDirectColorOverride, never clear it.
    ''' </summary>
    Private Function ApplyMaterialPropertyValuesToComponent(compData As ComponentMeshData, props As Double(), markAsDirectColor As Boolean) As Boolean
        If compData Is Nothing OrElse props Is Nothing Then Return False

        Dim colorChanged As Boolean = False
        Dim r As Double = 0.0
        Dim g As Double = 0.0
        Dim b As Double = 0.0

        If TryExtractNormalizedRgbFromMaterialProperties(props, r, g, b) Then
            compData.MaterialR = r
            compData.MaterialG = g
            compData.MaterialB = b
            compData.HasCustomMaterial = True
            If markAsDirectColor Then compData.HasDirectColorOverride = True
            colorChanged = True
        End If

        Dim alpha As Double = 1.0
        If TryExtractAlphaFromMaterialProperties(props, alpha) Then
            compData.MaterialAlpha = alpha
            colorChanged = True
        End If

        Return colorChanged
    End Function

    ''' <summary>
    ''' The check is asymmetric: Nothing as the first array reports no difference, and Nothing as
    ''' the second reports a difference. The shared prefix is compared with a 0.000001 tolerance,
    ''' and if it matches, a length mismatch still counts as different. Example: [0.5,0.5,0.5]
    ''' against [0.5,0.5,0.5,0.1] gives True. An empty first array gives False.
    ''' </summary>
    Private Function MaterialPropertyValuesDiffer(firstProps As Double(), secondProps As Double()) As Boolean
        If firstProps Is Nothing Then Return False
        If secondProps Is Nothing Then Return True

        Dim len As Integer = Math.Min(firstProps.Length, secondProps.Length)
        If len = 0 Then Return False

        For i = 0 To len - 1
            If Math.Abs(firstProps(i) - secondProps(i)) > 0.000001 Then
                Return True
            End If
        Next

        Return firstProps.Length <> secondProps.Length
    End Function

    ''' <summary>
    ''' Returns the first render material for the model's display states whose entities target this
    ''' occurrence. If reading a material's entities throws, that material is returned anyway. Any
    ''' other failure gives Nothing.
    ''' </summary>
    Private Function GetWholeComponentRenderAppearance(swComp As Component2, swCompModel As ModelDoc2) As RenderMaterial
        Try
            If swComp Is Nothing Then Return Nothing

            Dim displayStateNames As Object = GetDisplayStateNamesForModel(swCompModel)
            Dim renderMaterialsVariant As Object = swComp.GetRenderMaterials2(1, displayStateNames)
            Dim renderMaterialsRaw As Object() = ConvertVariantArrayToObjectArray(renderMaterialsVariant)

            For Each rawMat In renderMaterialsRaw
                Dim renderMat = TryCast(rawMat, RenderMaterial)
                If renderMat Is Nothing Then Continue For

                Try
                    Dim entitiesRaw As Object() = ConvertVariantArrayToObjectArray(renderMat.GetEntities())
                    If AppearanceTargetsComponentOccurrence(entitiesRaw, swComp) Then
                        Return renderMat
                    End If
                Catch
                    Return renderMat
                End Try
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Starts from the occurrence's whole-component appearance, or from a default descriptor named
    ''' "AssemblyAppearance_" plus the component name when there is none. Occurrence RGB and alpha
    ''' are overlaid only when they differ from the part document's own values. The method succeeds
    ''' when an appearance was found or an overlay was applied. material is Nothing on every False
    ''' path.
    ''' </summary>
    Private Function TryCreateMaterialFromComponentOccurrence(swComp As Component2, compData As ComponentMeshData, ByRef material As MaterialDescriptor) As Boolean
        material = Nothing

        Try
            If swComp Is Nothing OrElse compData Is Nothing Then Return False

            Dim swCompModel As ModelDoc2 = CType(swComp.GetModelDoc2(), ModelDoc2)
            ' lookupData carries only the name, so the descriptor is built from a fresh record's
            ' defaults rather than from compData's current colour.
            Dim lookupData As New ComponentMeshData()
            lookupData.Name = compData.Name

            Dim wholeComponentMaterial As RenderMaterial = GetWholeComponentRenderAppearance(swComp, swCompModel)
            Dim occurrenceMaterial As MaterialDescriptor = Nothing
            If wholeComponentMaterial IsNot Nothing Then
                occurrenceMaterial = CreateMaterialDescriptorFromAppearance(wholeComponentMaterial, lookupData)
            Else
                occurrenceMaterial = CreateMaterialDescriptorFromComponent(lookupData)
                occurrenceMaterial.Name = "AssemblyAppearance_" & compData.Name
            End If

            Dim hasOccurrenceMaterial As Boolean = False
            Dim occurrencePropsRaw As Object = TryGetComponentOccurrenceMaterialPropertyValues(swComp)
            Dim occurrenceProps As Double() = TryConvertToDoubleArray(occurrencePropsRaw)

            ' If the document values cannot be read they are Nothing, and
            ' MaterialPropertyValuesDiffer then reports a difference, so the occurrence values are
            ' used.
            If occurrenceProps IsNot Nothing AndAlso MaterialPropertyValuesDiffer(occurrenceProps, TryGetDocumentMaterialPropertyValues(swCompModel)) Then
                Dim r As Double = 0.0
                Dim g As Double = 0.0
                Dim b As Double = 0.0
                If TryExtractNormalizedRgbFromMaterialProperties(occurrenceProps, r, g, b) Then
                    occurrenceMaterial.R = r
                    occurrenceMaterial.G = g
                    occurrenceMaterial.B = b
                    occurrenceMaterial.HasCustomMaterial = True
                    occurrenceMaterial.HasDirectColorOverride = True
                    hasOccurrenceMaterial = True
                End If

                Dim alpha As Double = 1.0
                If TryExtractAlphaFromMaterialProperties(occurrenceProps, alpha) Then
                    occurrenceMaterial.Alpha = alpha
                    hasOccurrenceMaterial = True
                End If
            End If

            ' A found appearance is enough for success even when no occurrence values were
            ' overlaid.
            If wholeComponentMaterial IsNot Nothing Then hasOccurrenceMaterial = True

            If Not hasOccurrenceMaterial Then
                Return False
            End If

            ' Name normalization and the PBR adjustment run only on the success path, after any
            ' overlay, so they see the final colour.
            occurrenceMaterial.Name = NormalizeMaterialName(occurrenceMaterial.Name, occurrenceMaterial)
            ApplyNativeLikePbr(occurrenceMaterial)
            material = occurrenceMaterial
            Return True
        Catch ex As Exception
            Debug.Print("Error leyendo material de ocurrencia de ensamblaje: " & ex.Message)
            material = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False with Color.Empty when the conversion throws; otherwise returns True with the
    ''' translated colour.
    ''' </summary>
    Private Function TryConvertOleColor(oleColor As Integer, ByRef color As Color) As Boolean
        Try
            color = ColorTranslator.FromOle(oleColor)
            Return True
        Catch
            color = Color.Empty
            Return False
        End Try
    End Function

End Class
