' Resolves appearance data for exported components by looking materials up in a JSON material
' catalog, merging P2M presets into component data, and assigning glTF-style metallic and
' roughness values from material-name keywords. It also prepares the material, accessor and
' buffer-view numbering for the exported meshes, and runs text-level cleanup and checks on the
' generated JSON. The three catalog dictionaries are shared state: IndexMaterialCatalogRecord
' fills them, and TryFindMaterialCatalogRecord reads them once EnsureMaterialCatalogLoaded
' succeeds. On the export side, per-material primitives are gathered with GetOrCreatePrimitive
' before BuildMaterialTable and AssignAccessorAndBufferViewIndices number them, and
' GetNextBufferViewIndex only means something after that numbering has run.
Option Strict Off
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Math
Imports System.Security.AccessControl
Imports System.Security.Principal

Partial Public Class PRIVORIXExport


    ''' <summary>Detecta JSON de catálogo de materiales por firma textual mínima.</summary>
    Private Function IsLikelyMaterialCatalogJson(candidatePath As String) As Boolean
        ' Any failure while opening or reading the file, such as a missing, locked or unreadable
        ' file, lands in the Catch and counts as "not a catalog", so callers can probe arbitrary
        ' JSON files.
        Try
            ' The True flag lets the reader detect the encoding from a byte-order mark and fall
            ' back to UTF-8 when there is none.
            Using reader As New StreamReader(candidatePath, Encoding.UTF8, True)
                ' Only the first 4096 characters are examined, so both signature keys must appear
                ' near the top of the file; a catalog whose "materials" key comes later is
                ' rejected.
                Dim chunkSize As Integer = 4096
                Dim buffer(chunkSize - 1) As Char
                ' A short file fills fewer characters, and the string is built from that count
                ' only, so the unused tail of the buffer is never searched.
                Dim read = reader.ReadBlock(buffer, 0, buffer.Length)
                Dim content = New String(buffer, 0, read)

                ' Firma mínima de catálogo: contiene bloque materials y metadatos típicos del catálogo.
                Dim hasMaterialsBlock = content.IndexOf("""materials""", StringComparison.OrdinalIgnoreCase) >= 0
                ' Keys are matched with their surrounding quotes, so "sourceRoot" does not match
                ' inside "sourceRoots"; that is why both spellings are tested.
                Dim hasCatalogMetadata = content.IndexOf("""catalogType""", StringComparison.OrdinalIgnoreCase) >= 0 _
                                      OrElse content.IndexOf("""sourceRoots""", StringComparison.OrdinalIgnoreCase) >= 0 _
                                      OrElse content.IndexOf("""sourceRoot""", StringComparison.OrdinalIgnoreCase) >= 0

                ' Both conditions are required: a file that has "materials" but none of the
                ' metadata keys returns False.
                Return hasMaterialsBlock AndAlso hasCatalogMetadata
            End Using
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Adds one record to the three lookup dictionaries that TryFindMaterialCatalogRecord reads; a
    ''' record without Properties is skipped entirely, so every indexed record carries Properties.
    ''' </summary>
    Private Sub IndexMaterialCatalogRecord(record As MaterialCatalogRecord)
        If record Is Nothing OrElse record.Properties Is Nothing Then
            Return
        End If

        If Not String.IsNullOrWhiteSpace(record.NormalizedRelativePath) Then
            ' The relative path is a unique key: the first record indexed for a path wins and
            ' later duplicates are dropped silently, whereas the file-name and shader-name indexes
            ' keep every record.
            If Not MaterialCatalogByRelativePath.ContainsKey(record.NormalizedRelativePath) Then
                MaterialCatalogByRelativePath(record.NormalizedRelativePath) = record
            End If
        End If

        If Not String.IsNullOrWhiteSpace(record.NormalizedFileName) Then
            If Not MaterialCatalogByFileName.ContainsKey(record.NormalizedFileName) Then
                MaterialCatalogByFileName(record.NormalizedFileName) = New List(Of MaterialCatalogRecord)()
            End If
            ' The list keeps records in indexing order, and that order decides which record
            ' ChooseBestMaterialCatalogRecord returns when nothing matches more closely.
            MaterialCatalogByFileName(record.NormalizedFileName).Add(record)
        End If

        If Not String.IsNullOrWhiteSpace(record.NormalizedShaderName) Then
            If Not MaterialCatalogByShaderName.ContainsKey(record.NormalizedShaderName) Then
                MaterialCatalogByShaderName(record.NormalizedShaderName) = New List(Of MaterialCatalogRecord)()
            End If
            MaterialCatalogByShaderName(record.NormalizedShaderName).Add(record)
        End If
    End Sub


    ''' <summary>
    ''' Returns a copy of the matched record's properties so the caller can modify the result
    ''' without altering the cached catalog entry; returns Nothing when no record matches.
    ''' </summary>
    Private Function TryResolveP2mPropertiesFromCatalog(materialFilePath As String, materialName As String) As P2mProperties
        Dim match = TryFindMaterialCatalogRecord(materialFilePath, materialName)
        If match Is Nothing OrElse match.Properties Is Nothing Then
            Return Nothing
        End If

        Return CloneP2mProperties(match.Properties)
    End Function

    Private Function TryFindMaterialCatalogRecord(materialFilePath As String, materialName As String) As MaterialCatalogRecord
        ' The loader is consulted before every lookup; when it reports False, the dictionaries are
        ' not read at all.
        If Not EnsureMaterialCatalogLoaded() Then
            Return Nothing
        End If

        ' The search runs from most to least specific: relative path first, then file name, then
        ' shader name, and the first hit at any stage ends it. Path candidates arrive with the
        ' part after the last "materials" folder first, so that form is preferred over longer
        ' suffixes.
        For Each candidateRelativePath In GetRelativeMaterialCatalogPathCandidates(materialFilePath)
            If MaterialCatalogByRelativePath.ContainsKey(candidateRelativePath) Then
                Return MaterialCatalogByRelativePath(candidateRelativePath)
            End If
        Next

        Dim normalizedMaterialName = NormalizeMaterialIdentifier(materialName)
        ' File-name candidates come from the path first and from the material name second; for
        ' each one, all records sharing that file name are narrowed down by the material name.
        For Each candidateFileName In GetMaterialFileNameCandidates(materialFilePath, materialName)
            Dim match = ChooseBestMaterialCatalogRecord(
                GetMaterialCatalogCandidates(MaterialCatalogByFileName, candidateFileName),
                normalizedMaterialName)
            If match IsNot Nothing Then
                Return match
            End If
        Next

        ' The shader index is keyed by the normalized material name, so this stage is skipped when
        ' the name normalizes to blank.
        If Not String.IsNullOrWhiteSpace(normalizedMaterialName) Then
            Dim shaderMatch = ChooseBestMaterialCatalogRecord(
                GetMaterialCatalogCandidates(MaterialCatalogByShaderName, normalizedMaterialName),
                normalizedMaterialName)
            If shaderMatch IsNot Nothing Then
                Return shaderMatch
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, for a missing index, a blank key or an absent key;
    ''' ChooseBestMaterialCatalogRecord treats Nothing as no match.
    ''' </summary>
    Private Function GetMaterialCatalogCandidates(index As Dictionary(Of String, List(Of MaterialCatalogRecord)), key As String) As List(Of MaterialCatalogRecord)
        If index Is Nothing OrElse String.IsNullOrWhiteSpace(key) OrElse Not index.ContainsKey(key) Then
            Return Nothing
        End If

        Return index(key)
    End Function

    ''' <summary>
    ''' Picks one record among several that share a key. An exact shader-name match beats a
    ''' file-base-name match, and if neither matches, the first indexed record is returned, so a
    ''' non-empty list never yields Nothing.
    ''' </summary>
    Private Function ChooseBestMaterialCatalogRecord(
        candidates As List(Of MaterialCatalogRecord),
        normalizedMaterialName As String) As MaterialCatalogRecord

        If candidates Is Nothing OrElse candidates.Count = 0 Then
            Return Nothing
        End If

        ' With a single candidate there is nothing to disambiguate, and with a blank name there is
        ' nothing to compare against, so the first record is returned directly.
        If candidates.Count = 1 OrElse String.IsNullOrWhiteSpace(normalizedMaterialName) Then
            Return candidates(0)
        End If

        For Each candidate In candidates
            ' Example: if "steel.p2m" indexes records with shader names "steel" and "brushed
            ' steel" and the material name is "brushed steel", the second record is returned even
            ' though it was indexed later.
            If String.Equals(candidate.NormalizedShaderName, normalizedMaterialName, StringComparison.OrdinalIgnoreCase) Then
                Return candidate
            End If
        Next

        For Each candidate In candidates
            If String.Equals(candidate.NormalizedFileBaseName, normalizedMaterialName, StringComparison.OrdinalIgnoreCase) Then
                Return candidate
            End If
        Next

        Return candidates(0)
    End Function

    ''' <summary>
    ''' Builds relative-path keys in priority order without duplicates. Example: for a normalized
    ''' path "c:\data\materials\metal\steel.p2m" the candidates are "metal\steel.p2m", then
    ''' "data\materials\metal\steel.p2m", "materials\metal\steel.p2m" and "steel.p2m"; the repeated
    ''' "metal\steel.p2m" suffix is skipped.
    ''' </summary>
    Private Function GetRelativeMaterialCatalogPathCandidates(materialFilePath As String) As List(Of String)
        Dim result As New List(Of String)()
        Dim normalizedPath = NormalizeMaterialFileCacheKey(materialFilePath)
        If String.IsNullOrWhiteSpace(normalizedPath) Then
            Return result
        End If

        Dim slashPath = normalizedPath.Replace("/"c, "\"c).Trim()
        Dim materialsSegment As String = "\materials\"
        ' LastIndexOf picks the innermost "materials" folder when the path contains several, and
        ' case is ignored; the segment needs a backslash on both sides, so a path that merely ends
        ' in "materials" does not match.
        Dim materialsIndex = slashPath.LastIndexOf(materialsSegment, StringComparison.OrdinalIgnoreCase)

        If materialsIndex >= 0 Then
            Dim relativeAfterMaterials = slashPath.Substring(materialsIndex + materialsSegment.Length)
            Dim normalizedRelativeAfterMaterials = NormalizeMaterialCatalogRelativePath(relativeAfterMaterials)
            If Not String.IsNullOrWhiteSpace(normalizedRelativeAfterMaterials) Then
                result.Add(normalizedRelativeAfterMaterials)
            End If
        End If

        Dim parts = slashPath.Split(New Char() {"\"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim startIndex = 0
        ' A leading drive part such as "c:" is skipped so that no candidate starts with a drive;
        ' every other starting position, down to the bare file name, produces a suffix.
        If parts.Length > 0 AndAlso parts(0).EndsWith(":", StringComparison.Ordinal) Then
            startIndex = 1
        End If

        For i = startIndex To parts.Length - 1
            ' Each suffix goes through the same normalization as the materials-folder candidate,
            ' so all candidates are lowercase and have no leading or trailing backslashes.
            Dim suffix = NormalizeMaterialCatalogRelativePath(String.Join("\", parts.Skip(i)))
            If Not String.IsNullOrWhiteSpace(suffix) AndAlso Not result.Contains(suffix, StringComparer.OrdinalIgnoreCase) Then
                result.Add(suffix)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Example: " /Metal/Steel.P2M " is trimmed, gets backslashes, loses its edge backslash and is
    ''' lowercased, giving "metal\steel.p2m". Blank input gives "".
    ''' </summary>
    Private Function NormalizeMaterialCatalogRelativePath(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        Dim normalized = value.Trim().Replace("/"c, "\"c)
        normalized = normalized.Trim("\"c)
        Return normalized.ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Builds file-name keys for MaterialCatalogByFileName: the file name from the path first, then
    ''' one derived from the material name, without repeats.
    ''' </summary>
    Private Function GetMaterialFileNameCandidates(materialFilePath As String, materialName As String) As List(Of String)
        Dim result As New List(Of String)()

        If Not String.IsNullOrWhiteSpace(materialFilePath) Then
            ' If extracting the file name from the path throws, the empty Catch only leaves out
            ' the path-based candidate; the name-based one is still tried.
            Try
                Dim fromPath = NormalizeMaterialFileNameKey(Path.GetFileName(materialFilePath))
                If Not String.IsNullOrWhiteSpace(fromPath) Then
                    result.Add(fromPath)
                End If
            Catch
            End Try
        End If

        If Not String.IsNullOrWhiteSpace(materialName) Then
            Dim rawName = materialName.Trim()
            If Not String.IsNullOrWhiteSpace(rawName) Then
                ' A name without an extension gets ".p2m" so it can match catalog file names. A
                ' name containing a dot already counts as having an extension, so "Steel 1.5"
                ' stays "steel 1.5".
                If String.IsNullOrWhiteSpace(Path.GetExtension(rawName)) Then
                    rawName &= ".p2m"
                End If

                Dim fromName = NormalizeMaterialFileNameKey(rawName)
                ' When the name-derived key equals the path-derived key, only the path-derived one
                ' is kept.
                If Not String.IsNullOrWhiteSpace(fromName) AndAlso Not result.Contains(fromName, StringComparer.OrdinalIgnoreCase) Then
                    result.Add(fromName)
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reduces a value to its lowercase file-name part; if extracting the file name throws, the
    ''' whole trimmed value is lowercased instead.
    ''' </summary>
    Private Function NormalizeMaterialFileNameKey(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        Try
            Return Path.GetFileName(value.Trim()).ToLowerInvariant()
        Catch
            Return value.Trim().ToLowerInvariant()
        End Try
    End Function

    ''' <summary>
    ''' Steps run in order, and later ones overwrite earlier ones.
    ''' ApplyKnownMaterialCalibrationToComponent runs last on both the parsed and the unparsed path,
    ''' so its adjustments take precedence over everything set here.
    ''' </summary>
    Private Sub ApplyP2mPropertiesToComponent(compData As ComponentMeshData, materialFilePath As String)
        ' The metal flag from the path is set before parsing, so it survives even when no P2M data
        ' is found.
        If IsMetalAppearancePath(materialFilePath) Then
            compData.MaterialIsMetal = True
        End If

        Dim p2m = TryParseP2mProperties(materialFilePath, compData.MaterialName)
        If p2m Is Nothing Then
            ApplyKnownMaterialCalibrationToComponent(compData, materialFilePath)
            Return
        End If

        If Not String.IsNullOrWhiteSpace(p2m.ShaderName) Then
            ' A non-blank shader name replaces the component's material name; a blank one keeps
            ' the existing name.
            compData.MaterialName = p2m.ShaderName
        End If

        If p2m.IsMetalMaterial Then
            compData.MaterialIsMetal = True
            ' Metallic is set to 1 here, but a Reflectivity value further down can still lower it.
            compData.MaterialMetallic = 1.0R
        End If

        If p2m.Roughness.HasValue Then
            compData.MaterialRoughness = Clamp01(p2m.Roughness.Value)
        End If

        ' Color is taken only when all three channels are present; a partial color is ignored, and
        ' each channel is clamped to 0..1.
        If p2m.BaseColorR.HasValue AndAlso p2m.BaseColorG.HasValue AndAlso p2m.BaseColorB.HasValue Then
            ' P2M is a material preset, so it must not override the exact color stored in SLDPRT.
            If Not compData.HasDirectColorOverride Then
                compData.MaterialR = Clamp01(p2m.BaseColorR.Value)
                compData.MaterialG = Clamp01(p2m.BaseColorG.Value)
                compData.MaterialB = Clamp01(p2m.BaseColorB.Value)
            End If
            ' HasCustomMaterial is set even when a direct color override keeps the component's own
            ' RGB.
            compData.HasCustomMaterial = True
        End If

        ' A placeholder checker texture is never assigned; it is only logged by the ElseIf branch.
        If Not String.IsNullOrWhiteSpace(p2m.BaseColorTexturePath) AndAlso Not IsPlaceholderCheckerTexture(p2m.BaseColorTexturePath) Then
            compData.BaseColorTexturePath = p2m.BaseColorTexturePath
            ' In glTF the base color factor multiplies the texture, so when P2M supplies a texture
            ' but no complete color, the color is set to white to leave the texture untinted. A
            ' direct color override still keeps its own color.
            If Not compData.HasDirectColorOverride AndAlso (Not p2m.BaseColorR.HasValue OrElse Not p2m.BaseColorG.HasValue OrElse Not p2m.BaseColorB.HasValue) Then
                compData.MaterialR = 1.0R
                compData.MaterialG = 1.0R
                compData.MaterialB = 1.0R
            End If
            compData.HasCustomMaterial = True
        ElseIf Not String.IsNullOrWhiteSpace(p2m.BaseColorTexturePath) Then
            System.Diagnostics.Debug.Print("Textura base checker placeholder ignorada en componente: " & p2m.BaseColorTexturePath)
        End If

        If Not String.IsNullOrWhiteSpace(p2m.NormalTexturePath) Then
            compData.NormalTexturePath = p2m.NormalTexturePath
        End If

        If Not String.IsNullOrWhiteSpace(p2m.MetallicRoughnessTexturePath) Then
            compData.MetallicRoughnessTexturePath = p2m.MetallicRoughnessTexturePath
        End If

        ' Only positive dimensions become texture scales; zero or negative values leave the
        ' previous scale in place.
        If p2m.TextureWidth.HasValue AndAlso p2m.TextureWidth.Value > 0.0R Then
            compData.TextureScaleU = p2m.TextureWidth.Value
        End If

        If p2m.TextureHeight.HasValue AndAlso p2m.TextureHeight.Value > 0.0R Then
            compData.TextureScaleV = p2m.TextureHeight.Value
        End If

        If p2m.DoubleSided.HasValue Then
            compData.MaterialDoubleSided = p2m.DoubleSided.Value
        End If

        ' Example: a metal preset with Reflectivity 0.4 ends with metallic 0.4 after being set to
        ' 1 above. A non-metal preset without Reflectivity gets 0, and a metal preset without it
        ' keeps 1.
        If p2m.Reflectivity.HasValue Then
            compData.MaterialMetallic = Clamp01(p2m.Reflectivity.Value)
        ElseIf Not p2m.IsMetalMaterial Then
            compData.MaterialMetallic = 0.0R
        End If

        ApplyKnownMaterialCalibrationToComponent(compData, materialFilePath)

    End Sub


    ''' <summary>
    ''' Walks model, configuration manager and active configuration, and returns the configuration's
    ''' display-state result as a late-bound Object. It returns Nothing if any link is missing or
    ''' any call throws.
    ''' </summary>
    Private Function GetDisplayStateNamesForModel(swModel As ModelDoc2) As Object
        Try
            If swModel Is Nothing Then Return Nothing
            Dim configManager = swModel.ConfigurationManager
            If configManager Is Nothing Then Return Nothing
            Dim activeConfig = configManager.ActiveConfiguration
            If activeConfig Is Nothing Then Return Nothing
            Return activeConfig.GetDisplayStates()
        Catch
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Normalizes the base color, applies calibration and the native metal base color, then sets
    ''' metallic and roughness by keyword. The first matching category returns, so the order of the
    ''' If blocks decides which keyword wins.
    ''' </summary>
    Private Sub ApplyNativeLikePbr(material As MaterialDescriptor)
        ' The lowercase name drives every keyword test below; a Nothing name becomes an empty
        ' string.
        Dim profile = If(material.Name, String.Empty).ToLowerInvariant()

        material.R = NormalizeBaseColorChannel(material.R)
        material.G = NormalizeBaseColorChannel(material.G)
        material.B = NormalizeBaseColorChannel(material.B)
        ApplyKnownMaterialCalibrationToMaterial(material, "")
        ApplySolidWorksNativeMetalBaseColor(material)

        ' A forced metal appearance ends processing with metallic 1 and keeps whatever roughness
        ' the earlier calls left.
        If material.ForceMetalAppearance Then
            material.Metallic = 1.0R
            Return
        End If

        Dim isPlastic = profile.Contains("plastic")
        Dim isWood = profile.Contains("wood") OrElse profile.Contains("cherry")
        Dim isConcrete = profile.Contains("concrete") OrElse profile.Contains("stone") OrElse profile.Contains("wet")
        Dim isGlass = profile.Contains("glass") OrElse profile.Contains("clear")
        Dim hasTextureBaseColor = Not String.IsNullOrWhiteSpace(material.BaseColorTexturePath)
        Dim hasMetallicRoughnessTexture = Not String.IsNullOrWhiteSpace(material.MetallicRoughnessTexturePath)
        Dim isFabric = profile.Contains("fabric") OrElse profile.Contains("cloth") OrElse profile.Contains("cotton") OrElse profile.Contains("textile")
        ' Matching is by substring, so partial words count: "alum" matches both "aluminum" and
        ' "aluminium", and "galv" matches "galvanized".
        Dim isMetal = profile.Contains("metal") OrElse profile.Contains("steel") OrElse profile.Contains("inox") OrElse profile.Contains("stainless") OrElse profile.Contains("iron") OrElse profile.Contains("bronze") OrElse profile.Contains("brass") OrElse profile.Contains("chrome") OrElse profile.Contains("alum") OrElse profile.Contains("copper") OrElse profile.Contains("zinc") OrElse profile.Contains("galv")
        Dim isExactColorMaterial = String.IsNullOrWhiteSpace(material.Name) OrElse
                                    String.Equals(profile, "color", StringComparison.OrdinalIgnoreCase) OrElse
                                    profile.StartsWith("assemblyappearance_") OrElse
                                    profile.StartsWith("material_") OrElse
                                    profile.StartsWith("default_") OrElse
                                    profile.StartsWith("error_") OrElse
                                    profile.StartsWith("color_")

        ' Textured and fabric materials are checked before every other keyword: metallic becomes
        ' 0, and a roughness at either extreme becomes 0.7 unless a metallic-roughness texture
        ' supplies it. Example: "cherry fabric" lands here, not in the wood branch.
        If hasTextureBaseColor OrElse isFabric Then
            material.Metallic = 0.0R
            If Not hasMetallicRoughnessTexture AndAlso (material.Roughness <= 0.05R OrElse material.Roughness > 0.95R) Then
                material.Roughness = 0.7R
            End If
            Return
        End If

        If isPlastic Then
            material.Metallic = 0.0R
            ' Roughness in the range above 0.05 and up to 0.95 is kept; only the extremes are
            ' replaced by a gloss-grade value. Example: "plastic high gloss" with roughness 1.0
            ' becomes 0.18, and "satin plastic" at 0.0 becomes 0.35.
            If material.Roughness <= 0.05R OrElse material.Roughness > 0.95R Then
                If profile.Contains("low gloss") Then
                    material.Roughness = 0.65R
                ElseIf profile.Contains("medium gloss") Then
                    material.Roughness = 0.45R
                ElseIf profile.Contains("high gloss") OrElse profile.Contains("polished") Then
                    material.Roughness = 0.18R
                ElseIf profile.Contains("satin") Then
                    material.Roughness = 0.35R
                Else
                    material.Roughness = 0.5R
                End If
            End If
            Return
        End If

        ' This check comes before wood and concrete, so "material_wood" gets roughness 0.2 instead
        ' of 0.19. Metal and glass names skip it and reach their own branches even when they have
        ' a direct color override.
        If (material.HasDirectColorOverride OrElse isExactColorMaterial) AndAlso Not isMetal AndAlso Not isGlass Then
            material.Metallic = 0.0R
            material.Roughness = 0.2R
            Return
        End If

        If isWood Then
            material.Metallic = 0.0R
            material.Roughness = 0.19R
            Return
        End If

        If isConcrete Then
            material.Metallic = 0.0R
            material.Roughness = 0.14R
            Return
        End If

        ' "clear" also counts as glass, so such names get metallic 0.5 and roughness 0.08.
        If isGlass Then
            material.Metallic = 0.5R
            material.Roughness = 0.08R
            Return
        End If

        ' The metal branch only lowers a roughness above 0.25 to 0.18. A name matching no category
        ' leaves metallic and roughness as the earlier calls set them.
        If isMetal Then
            material.Metallic = 1.0R
            If material.Roughness > 0.25R Then
                material.Roughness = 0.18R
            End If
        End If
    End Sub

    ''' <summary>
    ''' Triangles with equal material keys share one primitive per component. Keys are rebuilt for
    ''' each existing primitive on every call, and a new primitive stores a clone, so later edits to
    ''' the caller's descriptor do not reach it.
    ''' </summary>
    Private Function GetOrCreatePrimitive(compData As ComponentMeshData, material As MaterialDescriptor) As PrimitiveMeshData
        Dim materialKey = BuildMaterialKey(material)

        For Each primitive In compData.Primitives
            If BuildMaterialKey(primitive.Material) = materialKey Then
                Return primitive
            End If
        Next

        Dim newPrimitive As New PrimitiveMeshData()
        newPrimitive.Material = CloneMaterial(material)
        compData.Primitives.Add(newPrimitive)
        Return newPrimitive
    End Function

    ''' <summary>
    ''' True when any of the three texture paths is set, meaning the primitive needs UV coordinates.
    ''' </summary>
    Private Function PrimitiveNeedsTexcoords(primitive As PrimitiveMeshData) As Boolean
        If primitive Is Nothing OrElse primitive.Material Is Nothing Then Return False
        Return Not String.IsNullOrWhiteSpace(primitive.Material.BaseColorTexturePath) OrElse
               Not String.IsNullOrWhiteSpace(primitive.Material.NormalTexturePath) OrElse
               Not String.IsNullOrWhiteSpace(primitive.Material.MetallicRoughnessTexturePath)
    End Function

    ''' <summary>
    ''' Recomputes axis-aligned bounds from a flat x,y,z list. Resetting to sentinel values first
    ''' keeps stale bounds out; with no vertices, the minimums stay at Single.MaxValue and the
    ''' maximums at Single.MinValue.
    ''' </summary>
    Private Sub UpdatePrimitiveBounds(primitive As PrimitiveMeshData)
        primitive.MinX = Single.MaxValue
        primitive.MinY = Single.MaxValue
        primitive.MinZ = Single.MaxValue
        primitive.MaxX = Single.MinValue
        primitive.MaxY = Single.MinValue
        primitive.MaxZ = Single.MinValue

        ' Each vertex occupies three consecutive floats, hence the step of 3.
        For i = 0 To primitive.Vertices.Count - 1 Step 3
            Dim x = primitive.Vertices(i)
            Dim y = primitive.Vertices(i + 1)
            Dim z = primitive.Vertices(i + 2)

            If x < primitive.MinX Then primitive.MinX = x
            If y < primitive.MinY Then primitive.MinY = y
            If z < primitive.MinZ Then primitive.MinZ = z

            If x > primitive.MaxX Then primitive.MaxX = x
            If y > primitive.MaxY Then primitive.MaxY = y
            If z > primitive.MaxZ Then primitive.MaxZ = z
        Next
    End Sub

    ''' <summary>
    ''' Builds a deduplicated material list with indices in order of first appearance, and writes
    ''' the index back into every primitive's own descriptor. Example: keys A, B, A give indices 0,
    ''' 1, 0 and a table of two entries.
    ''' </summary>
    Private Function BuildMaterialTable(meshInfos As List(Of MeshInfo)) As List(Of MaterialDescriptor)
        Dim result As New List(Of MaterialDescriptor)()
        Dim lookup As New Dictionary(Of String, Integer)()

        For Each meshInfo In meshInfos
            For Each primitiveInfo In meshInfo.PrimitiveInfos
                Dim material = primitiveInfo.Primitive.Material
                Dim materialKey = BuildMaterialKey(material)

                If Not lookup.ContainsKey(materialKey) Then
                    material.MaterialIndex = result.Count
                    lookup.Add(materialKey, material.MaterialIndex)
                    result.Add(CloneMaterial(material))
                    ' The table entry's index is set explicitly after cloning so it equals the
                    ' index stored on the primitive's descriptor.
                    result(result.Count - 1).MaterialIndex = material.MaterialIndex
                Else
                    material.MaterialIndex = lookup(materialKey)
                End If
            Next
        Next

        ' Empty input still yields one default material, so index 0 exists even when there are no
        ' primitives.
        If result.Count = 0 Then
            result.Add(New MaterialDescriptor())
        End If

        Return result
    End Function

    ''' <summary>
    ''' Numbers accessors and buffer views sequentially across all primitives. Accessors go indices,
    ''' positions, normals, then optional texcoords; buffer views go positions, normals, optional
    ''' texcoords, then indices. Example: a primitive with UVs followed by one without gets
    ''' accessors 0–3 and 4–6, and buffer views 0–3 (indices at 3) and 4–6 (indices at 6).
    ''' </summary>
    Private Sub AssignAccessorAndBufferViewIndices(meshInfos As List(Of MeshInfo))
        Dim accessorCounter As Integer = 0
        Dim bufferViewCounter As Integer = 0

        For Each meshInfo In meshInfos
            For Each primitiveInfo In meshInfo.PrimitiveInfos
                primitiveInfo.IndexAccessorIndex = accessorCounter
                accessorCounter += 1
                primitiveInfo.PositionAccessorIndex = accessorCounter
                accessorCounter += 1
                primitiveInfo.NormalAccessorIndex = accessorCounter
                accessorCounter += 1
                ' -1 marks a primitive without a texcoord accessor; the same convention applies to
                ' the texcoord buffer view below.
                primitiveInfo.TexcoordAccessorIndex = -1

                If primitiveInfo.HasTexcoords Then
                    primitiveInfo.TexcoordAccessorIndex = accessorCounter
                    accessorCounter += 1
                End If

                primitiveInfo.PositionBufferViewIndex = bufferViewCounter
                bufferViewCounter += 1

                primitiveInfo.NormalBufferViewIndex = bufferViewCounter
                bufferViewCounter += 1

                primitiveInfo.TexcoordBufferViewIndex = -1
                If primitiveInfo.HasTexcoords Then
                    primitiveInfo.TexcoordBufferViewIndex = bufferViewCounter
                    bufferViewCounter += 1
                End If

                primitiveInfo.IndexBufferViewIndex = bufferViewCounter
                bufferViewCounter += 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns one past the highest buffer-view index assigned, which is the next free slot after
    ''' the geometry views; it is 0 for null or empty input. It must run after
    ''' AssignAccessorAndBufferViewIndices.
    ''' </summary>
    Private Function GetNextBufferViewIndex(meshInfos As List(Of MeshInfo)) As Integer
        Dim maxIndex As Integer = 0

        If meshInfos Is Nothing Then Return maxIndex

        For Each meshInfo In meshInfos
            If meshInfo Is Nothing OrElse meshInfo.PrimitiveInfos Is Nothing Then Continue For

            For Each primitiveInfo In meshInfo.PrimitiveInfos
                maxIndex = Math.Max(maxIndex, primitiveInfo.PositionBufferViewIndex + 1)
                maxIndex = Math.Max(maxIndex, primitiveInfo.NormalBufferViewIndex + 1)

                ' The texcoord view counts only when the primitive has texcoords and the index is
                ' not the -1 marker.
                If primitiveInfo.HasTexcoords AndAlso primitiveInfo.TexcoordBufferViewIndex >= 0 Then
                    maxIndex = Math.Max(maxIndex, primitiveInfo.TexcoordBufferViewIndex + 1)
                End If

                maxIndex = Math.Max(maxIndex, primitiveInfo.IndexBufferViewIndex + 1)
            Next
        Next

        Return maxIndex
    End Function

    ''' <summary>
    ''' For each component, the first meshInfo in list order supplies the mesh index. A node whose
    ''' component has no mesh gets -1, and a node without ComponentData keeps its current MeshIndex.
    ''' </summary>
    Private Sub SyncNodeMeshIndices(hierarchicalNodes As List(Of HierarchicalNode), meshInfos As List(Of MeshInfo))
        Dim componentToMeshIndex As New Dictionary(Of ComponentMeshData, Integer)()

        For i = 0 To meshInfos.Count - 1
            If meshInfos(i).ComponentData IsNot Nothing AndAlso Not componentToMeshIndex.ContainsKey(meshInfos(i).ComponentData) Then
                componentToMeshIndex.Add(meshInfos(i).ComponentData, i)
            End If
        Next

        For Each node In hierarchicalNodes
            If node.ComponentData IsNot Nothing Then
                If componentToMeshIndex.ContainsKey(node.ComponentData) Then
                    node.MeshIndex = componentToMeshIndex(node.ComponentData)
                Else
                    node.MeshIndex = -1 ' No mesh asociado
                End If
            End If
        Next
    End Sub


    ''' <summary>Escapes special characters in JSON strings</summary>
    Private Function EscapeJsonString(ByVal value As String) As String
        ' Backslashes are escaped before quotes; the reverse order would double the backslash
        ' added for each quote. Example: a"b\c becomes a\"b\\c, and Nothing gives "".
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\\").Replace("""", "\""")
    End Function

    ''' <summary>
    ''' Tidies generated JSON text: it unifies line breaks, strips control characters and blank
    ''' lines, and trims anything after the last closing brace.
    ''' </summary>
    Private Function CleanJsonString(ByVal json As String) As String
        Try
            ' All line endings become LF so a single split handles CRLF, CR and LF text alike.
            json = json.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)

            Dim lines = json.Split(New String() {vbLf}, StringSplitOptions.None)
            Dim cleanedLines As New List(Of String)

            For Each line In lines
                ' Limpiar línea
                Dim cleaned = line
                cleaned = cleaned.Replace(vbTab, "  ")
                ' Tabs are turned into spaces first so they survive this filter, which drops every
                ' other control character.
                cleaned = New String(cleaned.Where(Function(ch) Not Char.IsControl(ch) OrElse ch = " "c).ToArray())

                If Not String.IsNullOrWhiteSpace(cleaned) Then
                    cleanedLines.Add(cleaned)
                End If
            Next

            Dim result As String = String.Join(vbLf, cleanedLines)
            result = result.Trim()

            ' --- CORRECCIÓN: Asegurar que el JSON termine correctamente ---
            If result.EndsWith(",}") Then
                result = result.Substring(0, result.Length - 2) & "}"
                Debug.Print("CORREGIDO: Removida coma antes de llave de cierre")
            End If

            ' Text after the last "}" is cut off; text containing no "}" at all is returned
            ' unchanged.
            If Not result.EndsWith("}") Then
                Dim lastBraceIndex = result.LastIndexOf("}")
                If lastBraceIndex >= 0 Then
                    result = result.Substring(0, lastBraceIndex + 1)
                    Debug.Print("CORREGIDO: Cortado en última llave válida")
                End If
            End If
            ' --- FIN CORRECCIÓN ---

            ' Verificar que no hay caracteres extra después del JSON
            Dim lastCurly = result.LastIndexOf("}")
            If lastCurly >= 0 AndAlso lastCurly < result.Length - 1 Then
                result = result.Substring(0, lastCurly + 1)
                Debug.Print("CORREGIDO: Removidos caracteres después de }")
            End If

            ' Log para diagnóstico
            Debug.Print($"JSON limpio termina con: '{result.Substring(Math.Max(0, result.Length - 20))}'")

            Return result
        Catch ex As Exception
            Debug.Print("Error limpiando JSON: " & ex.Message)
            Return json
        End Try
    End Function


    ''' <summary>Valida la estructura JSON antes de escribir el archivo</summary>
    Private Sub ValidateJsonStructure(ByVal json As String)
        ' Returns normally when the checks pass; otherwise it throws an Exception whose message is
        ' prefixed with "Error en validación JSON: ".
        Try
            ' --- Validaciones básicas de estructura ---
            If Not json.Contains("""asset"":") Then Throw New Exception("Falta sección 'asset' en JSON")
            If Not json.Contains("""scenes"":") Then Throw New Exception("Falta sección 'scenes' en JSON")
            If Not json.Contains("""nodes"":") Then Throw New Exception("Falta sección 'nodes' en JSON")
            If Not json.Contains("""meshes"":") Then Throw New Exception("Falta sección 'meshes' en JSON")
            If Not json.Contains("""accessors"":") Then Throw New Exception("Falta sección 'accessors' en JSON")
            If Not json.Contains("""bufferViews"":") Then Throw New Exception("Falta sección 'bufferViews' en JSON")
            If Not json.Contains("""buffers"":") Then Throw New Exception("Falta sección 'buffers' en JSON")

            ' --- Validaciones de estructura de corchetes ---
            Dim curlyCount = 0
            Dim bracketCount = 0
            Dim inString = False
            Dim escaped = False

            For Each c In json
                If escaped Then
                    escaped = False
                ElseIf inString Then
                    If c = "\"c Then
                        escaped = True
                    ElseIf c = """"c Then
                        inString = False
                    End If
                Else
                    If c = """"c Then
                        inString = True
                    ElseIf c = "{"c Then
                        curlyCount += 1
                    ElseIf c = "}"c Then
                        curlyCount -= 1
                        If curlyCount < 0 Then
                            Throw New Exception("JSON mal formateado: llave de cierre inesperada")
                        End If
                    ElseIf c = "["c Then
                        bracketCount += 1
                    ElseIf c = "]"c Then
                        bracketCount -= 1
                        If bracketCount < 0 Then
                            Throw New Exception("JSON mal formateado: corchete de cierre inesperado")
                        End If
                    End If
                End If
            Next

            ' Verificar balance final
            If inString Then Throw New Exception("JSON mal formateado: cadena sin cerrar")
            If curlyCount <> 0 Then Throw New Exception($"JSON mal formateado: llaves desbalanceadas ({curlyCount})")
            If bracketCount <> 0 Then Throw New Exception($"JSON mal formateado: corchetes desbalanceados ({bracketCount})")

            ' --- Log de éxito ---
            Debug.Print("Validación de estructura JSON: OK")

        Catch ex As Exception
            ' Every failure, including the checks above and a null input, is rethrown as a new
            ' Exception carrying only the prefixed message.
            Throw New Exception("Error en validación JSON: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Imprime la estructura de nodos para debug</summary>
    Private Sub PrintNodeStructureDebug(ByVal json As String)
        ' Prints the text from the "asset" key up to the "meshes" key, and never throws. If
        ' "meshes" appears before "asset", the negative length makes Substring throw, and the
        ' Catch logs it.
        Try
            Debug.Print("=== ESTRUCTURA DE NODOS GLB GENERADO ===")

            ' Buscar y imprimir la sección de nodos
            Dim nodesStart = json.IndexOf("""asset"":")
            Dim nodesEnd = json.IndexOf("""meshes"":")

            If nodesStart >= 0 AndAlso nodesEnd >= 0 Then
                Dim nodesSection = json.Substring(nodesStart, nodesEnd - nodesStart)
                Debug.Print(nodesSection)
                Debug.Print("=== FIN ESTRUCTURA NODOS ===")
            Else
                Debug.Print("No se pudo extraer la sección de nodos")
            End If

        Catch ex As Exception
            Debug.Print("Error imprimiendo debug de nodos: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Example: "Asm\Sub1\\Part-1/" becomes "Asm/Sub1/Part-1". The loop is needed because a single
    ''' Replace pass turns "///" into "//".
    ''' </summary>
    Private Function NormalizeComponentOccurrenceName(componentName As String) As String
        Dim normalized = (If(componentName, "")).Trim().Replace("\"c, "/"c)
        While normalized.Contains("//")
            normalized = normalized.Replace("//", "/")
        End While
        Return normalized.Trim("/"c)
    End Function

    ''' <summary>
    ''' Counts path levels: "Asm/Sub1/Part-1" gives 3, a name without any slash gives 1, and a blank
    ''' or null name gives 0.
    ''' </summary>
    Private Function GetComponentOccurrenceNameDepth(componentName As String) As Integer
        Dim normalized = NormalizeComponentOccurrenceName(componentName)
        If String.IsNullOrWhiteSpace(normalized) Then
            Return 0
        End If
        Return normalized.Count(Function(ch) ch = "/"c) + 1
    End Function

End Class
