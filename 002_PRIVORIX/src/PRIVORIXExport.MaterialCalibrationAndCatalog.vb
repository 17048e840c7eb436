' Resolves texture files for material definitions, classifies material files as metal by folder,
' and applies hard-coded roughness, metallic and base-color calibrations chosen by a normalized
' material name. A set of line parsers reads quoted strings, trailing numbers, number triples and
' on/off flags out of single material setting lines. The JSON material catalog is loaded at most
' once per the MaterialCatalogLoadAttempted flag into three lookup dictionaries, so callers must
' go through EnsureMaterialCatalogLoaded before reading them. GetKnownMaterialCalibration feeds
' both calibration appliers, which overwrite the base color only when no custom or direct color is
' already set.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Web.Script.Serialization

Partial Public Class PRIVORIXExport

    ''' <summary>
    ''' Returns the first existing file among a fixed candidate order, or "" when none exists, so
    ''' callers can test the result with IsNullOrWhiteSpace.
    ''' </summary>
    Private Function ResolveMaterialTexturePath(materialFilePath As String, texturePath As String) As String
        If String.IsNullOrWhiteSpace(texturePath) Then Return ""
        ' A rooted path that exists is returned exactly as given, without the GetFullPath
        ' normalization that relative hits get below.
        If Path.IsPathRooted(texturePath) AndAlso File.Exists(texturePath) Then Return texturePath

        Dim dataRoot = TryGetSolidWorksDataRoot(materialFilePath)
        Dim candidates As New List(Of String)

        ' An empty or malformed material path makes this throw; the catch only drops the "next to
        ' the material file" candidate, and the data-root candidates are still tried.
        Try
            candidates.Add(Path.Combine(Path.GetDirectoryName(materialFilePath), texturePath))
        Catch
        End Try

        ' Candidates are tried in order: beside the material file, the data root, its graphics
        ' folder, then graphics\Materials, so a texture beside the material file wins over a
        ' same-named one under the data root.
        If Not String.IsNullOrWhiteSpace(dataRoot) Then
            candidates.Add(Path.Combine(dataRoot, texturePath))
            candidates.Add(Path.Combine(dataRoot, "graphics", texturePath))
            candidates.Add(Path.Combine(dataRoot, "graphics", "Materials", texturePath))
        End If

        For Each candidate In candidates
            ' GetFullPath can throw for invalid characters; one bad candidate is skipped instead
            ' of ending the search.
            Try
                Dim fullPath = Path.GetFullPath(candidate)
                If File.Exists(fullPath) Then Return fullPath
            Catch
            End Try
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Results are cached per normalized path, so each distinct path string is classified once; an
    ''' empty key returns False without touching the cache.
    ''' </summary>
    Private Function IsMetalAppearancePath(materialFilePath As String) As Boolean
        Dim cacheKey = NormalizeMaterialFileCacheKey(materialFilePath)
        If String.IsNullOrWhiteSpace(cacheKey) Then Return False

        If MetalAppearancePathCache.ContainsKey(cacheKey) Then
            Return MetalAppearancePathCache(cacheKey)
        End If

        ' Slashes are unified and the path lowercased so "C:/Lib/Materials/Metals/steel.p2m" still
        ' matches; any folder named metal or metals anywhere in the path qualifies.
        Dim lowerPath = cacheKey.Replace("/"c, "\"c).ToLowerInvariant()
        Dim result = lowerPath.Contains("\materials\metals\") OrElse
                     lowerPath.Contains("\materials\metal\") OrElse
                     lowerPath.Contains("\metals\") OrElse
                     lowerPath.Contains("\metal\")

        MetalAppearancePathCache(cacheKey) = result
        Return result
    End Function

    ''' <summary>
    ''' GetFullPath makes relative and absolute spellings of one file share a key, but it keeps
    ''' letter case, so paths differing only in case give different keys.
    ''' </summary>
    Private Function NormalizeMaterialFileCacheKey(materialFilePath As String) As String
        If String.IsNullOrWhiteSpace(materialFilePath) Then Return ""

        Try
            Return Path.GetFullPath(materialFilePath.Trim())
        Catch
            ' Fallback for paths GetFullPath rejects: the trimmed text with forward slashes turned
            ' to backslashes, so the key is still stable.
            Return materialFilePath.Trim().Replace("/"c, "\"c)
        End Try
    End Function

    ''' <summary>
    ''' Returns the input unchanged when it cannot be parsed; for a root such as "C:\" the framework
    ''' call returns Nothing rather than "".
    ''' </summary>
    Private Function GetSafeDirectoryName(filePath As String) As String
        If String.IsNullOrWhiteSpace(filePath) Then Return ""

        Try
            Return Path.GetDirectoryName(filePath)
        Catch
            Return filePath
        End Try
    End Function

    Private Function NormalizeMaterialIdentifier(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""

        ' Lowercases and drops every non letter or digit, e.g. "Satin-Finish Aluminium" becomes
        ' "satinfinishaluminium", which is the form the Select Case labels below expect.
        Dim chars = value.ToLowerInvariant().Where(Function(ch) Char.IsLetterOrDigit(ch)).ToArray()
        Return New String(chars)
    End Function

    ''' <summary>
    ''' Tries the material name first, then the material file's base name; the first identifier that
    ''' matches a case wins, and Nothing means no calibration applies.
    ''' </summary>
    Private Function GetKnownMaterialCalibration(materialName As String, materialFilePath As String) As KnownMaterialCalibration
        Dim identifiers As New List(Of String)

        If Not String.IsNullOrWhiteSpace(materialName) Then
            identifiers.Add(NormalizeMaterialIdentifier(materialName))
        End If

        If Not String.IsNullOrWhiteSpace(materialFilePath) Then
            Try
                identifiers.Add(NormalizeMaterialIdentifier(Path.GetFileNameWithoutExtension(materialFilePath)))
            Catch
            End Try
        End If

        ' Blank identifiers are filtered out and duplicates removed, so a name equal to the file
        ' base name is matched only once.
        For Each identifier In identifiers.Where(Function(k) Not String.IsNullOrWhiteSpace(k)).Distinct()
            Select Case identifier
                Case "carbonsteel", "castcarbonsteel"
                    Return New KnownMaterialCalibration With {
                        .Roughness = 0.1,
                        .Metallic = 1.0,
                        .ForceMetalAppearance = True
                    }
                Case "satinfinishstainlesssteel", "stainlesssteel"
                    Return New KnownMaterialCalibration With {
                        .Roughness = 0.25,
                        .Metallic = 1.0,
                        .ForceMetalAppearance = True
                    }
                Case "satinfinishaluminum", "satinfinishaluminium"
                    ' Aluminum variants that also carry a base color fill BaseColorR/G/B; the
                    ' other cases leave them unset, so the appliers keep the existing color.
                    Return New KnownMaterialCalibration With {
                        .Roughness = 0.25,
                        .Metallic = 1.0,
                        .ForceMetalAppearance = True,
                        .BaseColorR = 0.250980406999588,
                        .BaseColorG = 0.250980406999588,
                        .BaseColorB = 0.250980406999588
                    }
                Case "brushedaluminum", "brushedaluminium", "brushedaluminumcoarse", "brushedaluminiumcoarse"
                    Return New KnownMaterialCalibration With {
                        .Roughness = 0.4,
                        .Metallic = 1.0,
                        .ForceMetalAppearance = True,
                        .BaseColorR = 0.250980406999588,
                        .BaseColorG = 0.250980406999588,
                        .BaseColorB = 0.250980406999588
                    }
                Case "aluminum", "aluminium"
                    Return New KnownMaterialCalibration With {
                        .Roughness = 0.25,
                        .Metallic = 1.0,
                        .ForceMetalAppearance = True
                    }
                Case "mattesteel"
                    Return New KnownMaterialCalibration With {
                        .Roughness = 0.5,
                        .Metallic = 1.0,
                        .ForceMetalAppearance = True
                    }
                Case "defaultplastic"
                    Return New KnownMaterialCalibration With {
                        .Roughness = 0.2,
                        .Metallic = 0.0,
                        .ForceMetalAppearance = False
                    }
                Case "polishedsteel"
                    Return New KnownMaterialCalibration With {
                        .Roughness = 0.1,
                        .Metallic = 1.0,
                        .ForceMetalAppearance = True
                    }
            End Select
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Copies a calibration onto component mesh data; each field is written only when the
    ''' calibration sets it.
    ''' </summary>
    Private Sub ApplyKnownMaterialCalibrationToComponent(compData As ComponentMeshData, materialFilePath As String)
        If compData Is Nothing Then Return

        Dim calibration = GetKnownMaterialCalibration(compData.MaterialName, materialFilePath)
        If calibration Is Nothing Then Return

        If calibration.Roughness.HasValue Then
            compData.MaterialRoughness = Clamp01(calibration.Roughness.Value)
        End If

        If calibration.Metallic.HasValue Then
            compData.MaterialMetallic = Clamp01(calibration.Metallic.Value)
        End If

        ' This can only set the metal flag, never clear it, so a non-metal calibration such as
        ' defaultplastic leaves an earlier True in place.
        If calibration.ForceMetalAppearance.GetValueOrDefault(False) Then
            compData.MaterialIsMetal = True
        End If

        ' All three channels must be present and no custom color may exist yet; setting
        ' HasCustomMaterial afterwards stops later passes from overwriting this color.
        If calibration.BaseColorR.HasValue AndAlso calibration.BaseColorG.HasValue AndAlso calibration.BaseColorB.HasValue AndAlso Not compData.HasCustomMaterial Then
            compData.MaterialR = Clamp01(calibration.BaseColorR.Value)
            compData.MaterialG = Clamp01(calibration.BaseColorG.Value)
            compData.MaterialB = Clamp01(calibration.BaseColorB.Value)
            compData.HasCustomMaterial = True
        End If
    End Sub

    ''' <summary>
    ''' Same rules as the component version, applied to a material descriptor.
    ''' </summary>
    Private Sub ApplyKnownMaterialCalibrationToMaterial(material As MaterialDescriptor, materialFilePath As String)
        If material Is Nothing Then Return

        Dim calibration = GetKnownMaterialCalibration(material.Name, materialFilePath)
        If calibration Is Nothing Then Return

        If calibration.Roughness.HasValue Then
            material.Roughness = Clamp01(calibration.Roughness.Value)
        End If

        If calibration.Metallic.HasValue Then
            material.Metallic = Clamp01(calibration.Metallic.Value)
        End If

        If calibration.ForceMetalAppearance.GetValueOrDefault(False) Then
            material.ForceMetalAppearance = True
        End If

        ' Unlike the component version, a direct color override also blocks the calibrated color.
        If calibration.BaseColorR.HasValue AndAlso calibration.BaseColorG.HasValue AndAlso calibration.BaseColorB.HasValue AndAlso
           Not material.HasCustomMaterial AndAlso Not material.HasDirectColorOverride Then
            material.R = Clamp01(calibration.BaseColorR.Value)
            material.G = Clamp01(calibration.BaseColorG.Value)
            material.B = Clamp01(calibration.BaseColorB.Value)
            material.HasCustomMaterial = True
        End If
    End Sub

    ''' <summary>
    ''' Detects the light, slightly blue gray assigned to aluminum appearances: R and G at least
    ''' 0.78, B at least 0.85, with B &gt;= G &gt;= R.
    ''' </summary>
    Private Function LooksLikeSolidWorksDefaultLightAluminumColor(material As MaterialDescriptor) As Boolean
        If material Is Nothing Then Return False
        ' Near-white colors are excluded first: (0.97, 0.97, 0.98) returns False here, while
        ' (0.80, 0.82, 0.88) passes all checks below and (0.85, 0.85, 0.80) fails on B.
        If material.R >= 0.96 AndAlso material.G >= 0.96 AndAlso material.B >= 0.96 Then Return False

        Return material.R >= 0.78 AndAlso
               material.G >= 0.78 AndAlso
               material.B >= 0.85 AndAlso
               material.B >= material.G AndAlso
               material.G >= material.R
    End Function

    ''' <summary>
    ''' Only satin and brushed aluminum names are changed, and only when the color looks like the
    ''' light default; it checks the name alone, not the file path.
    ''' </summary>
    Private Sub ApplySolidWorksNativeMetalBaseColor(material As MaterialDescriptor)
        If material Is Nothing Then Return

        Dim identifier = NormalizeMaterialIdentifier(material.Name)
        Select Case identifier
            Case "satinfinishaluminum", "satinfinishaluminium"
                If LooksLikeSolidWorksDefaultLightAluminumColor(material) Then
                    material.R = 0.250980406999588
                    material.G = 0.250980406999588
                    material.B = 0.250980406999588
                    ' Unlike the calibration appliers, this replaces the color even when
                    ' HasCustomMaterial is already set, then marks it as custom.
                    material.HasCustomMaterial = True
                End If
            Case "brushedaluminum", "brushedaluminium", "brushedaluminumcoarse", "brushedaluminiumcoarse"
                If LooksLikeSolidWorksDefaultLightAluminumColor(material) Then
                    material.R = 0.250980406999588
                    material.G = 0.250980406999588
                    material.B = 0.250980406999588
                    material.HasCustomMaterial = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Returns the text between the third and fourth double quotes; for "Key" "Value" the quotes
    ''' sit at 0, 4, 6 and 12, giving Value. Fewer than four quotes give "".
    ''' </summary>
    Private Function ExtractQuotedValue(line As String) As String
        Dim positions As New List(Of Integer)
        For i = 0 To line.Length - 1
            If line(i) = """"c Then positions.Add(i)
        Next
        If positions.Count >= 4 Then
            Return line.Substring(positions(2) + 1, positions(3) - positions(2) - 1).Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Prefers a fully quoted second value, then falls back to everything after the first quote
    ''' found past position 0.
    ''' </summary>
    Private Function ExtractTrailingMaterialSettingValue(line As String) As String
        If String.IsNullOrWhiteSpace(line) Then Return ""

        Dim quotedValue = ExtractQuotedValue(line)
        If Not String.IsNullOrWhiteSpace(quotedValue) Then Return quotedValue

        ' Searching from index 1 skips a quote at the very start, so for "Key" value the match is
        ' the quote at 4 and the result is value.
        Dim firstQuoteIndex = line.IndexOf(""""c, 1)
        If firstQuoteIndex >= 0 AndAlso firstQuoteIndex + 1 < line.Length Then
            Return line.Substring(firstQuoteIndex + 1).Trim().Trim(""""c)
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Parses only the last space or tab separated token with invariant culture, so "roughness
    ''' 0.35" gives 0.35 regardless of the machine's decimal separator.
    ''' </summary>
    Private Function ParseTrailingDouble(line As String) As Double?
        Dim tokens = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        If tokens.Length = 0 Then Return Nothing

        Dim tokenValue = tokens(tokens.Length - 1).Trim()
        Dim parsedValue As Double
        If Double.TryParse(tokenValue, NumberStyles.Float, CultureInfo.InvariantCulture, parsedValue) Then
            Return parsedValue
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Collects the first three numeric tokens anywhere in the line, skipping text tokens and
    ''' stripping quotes; "color" 0.2 0.3 0.4 1.0 gives {0.2, 0.3, 0.4}. Fewer than three numbers
    ''' gives Nothing.
    ''' </summary>
    Private Function ParseTrailingDoubleTriple(line As String) As Double()
        Dim tokens = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        Dim values As New List(Of Double)

        For Each token In tokens
            Dim cleanedToken = token.Trim().Trim(""""c)
            Dim parsedValue As Double
            If Double.TryParse(cleanedToken, NumberStyles.Float, CultureInfo.InvariantCulture, parsedValue) Then
                values.Add(parsedValue)
                If values.Count = 3 Then
                    Return values.ToArray()
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' On checks run before off checks and use substring matching, so a line containing both " on"
    ''' and " off" returns True, as does any line ending in the letters "on".
    ''' </summary>
    Private Function ParseOnOffSetting(line As String) As Boolean?
        If String.IsNullOrWhiteSpace(line) Then Return Nothing

        Dim lowerLine = line.ToLowerInvariant()
        If lowerLine.Contains(" on") OrElse lowerLine.EndsWith("on", StringComparison.OrdinalIgnoreCase) OrElse lowerLine.Contains(" true") Then
            Return True
        End If

        If lowerLine.Contains(" off") OrElse lowerLine.EndsWith("off", StringComparison.OrdinalIgnoreCase) OrElse lowerLine.Contains(" false") Then
            Return False
        End If

        ' With no keyword, a trailing number decides: "enabled 1" gives True and "enabled 0.3"
        ' gives False; anything else gives Nothing.
        Dim numericValue = ParseTrailingDouble(line)
        If numericValue.HasValue Then
            Return numericValue.Value >= 0.5
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a new instance with the same fourteen property values, so assigning a property on the
    ''' result leaves the source unchanged.
    ''' </summary>
    Private Function CloneP2mProperties(source As P2mProperties) As P2mProperties
        If source Is Nothing Then Return Nothing

        Return New P2mProperties With {
            .ShaderName = source.ShaderName,
            .Roughness = source.Roughness,
            .Reflectivity = source.Reflectivity,
            .SpecularFactor = source.SpecularFactor,
            .IsMetalMaterial = source.IsMetalMaterial,
            .BaseColorTexturePath = source.BaseColorTexturePath,
            .NormalTexturePath = source.NormalTexturePath,
            .MetallicRoughnessTexturePath = source.MetallicRoughnessTexturePath,
            .TextureWidth = source.TextureWidth,
            .TextureHeight = source.TextureHeight,
            .DoubleSided = source.DoubleSided,
            .BaseColorR = source.BaseColorR,
            .BaseColorG = source.BaseColorG,
            .BaseColorB = source.BaseColorB
        }
    End Function

    Private Function GetP2mLookupCacheKey(materialFilePath As String, materialName As String) As String
        Dim normalizedPath = NormalizeMaterialFileCacheKey(materialFilePath)
        If Not String.IsNullOrWhiteSpace(normalizedPath) Then Return normalizedPath

        Dim normalizedName = NormalizeMaterialIdentifier(materialName)
        If Not String.IsNullOrWhiteSpace(normalizedName) Then
            Return "@name:" & normalizedName
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Runs the load only once: the attempted flag is set before any work, so a missing, empty or
    ''' failing catalog is not retried and later calls return the stored result.
    ''' </summary>
    Private Function EnsureMaterialCatalogLoaded() As Boolean
        If MaterialCatalogLoadAttempted Then Return MaterialCatalogLoaded

        MaterialCatalogLoadAttempted = True
        Dim catalogPath = FindMaterialCatalogJsonPath()
        If String.IsNullOrWhiteSpace(catalogPath) Then
            Debug.Print("Catálogo JSON de materiales no encontrado en la carpeta del addin.")
            Return False
        End If

        Try
            Dim serializer As New JavaScriptSerializer With {
                .MaxJsonLength = Integer.MaxValue
            }

            ' JavaScriptSerializer's default length limit is raised so large catalogs are not
            ' rejected.
            Dim jsonText = File.ReadAllText(catalogPath, Encoding.UTF8)
            Dim catalogFile = serializer.Deserialize(Of MaterialCatalogFileDto)(jsonText)
            If catalogFile Is Nothing OrElse catalogFile.materials Is Nothing OrElse catalogFile.materials.Count = 0 Then
                Debug.Print("Catálogo JSON de materiales vacío o inválido: " & catalogPath)
                Return False
            End If

            ' The dictionaries are cleared only after a non-empty catalog has been deserialized,
            ' so a bad file never empties previously indexed data.
            MaterialCatalogByRelativePath.Clear()
            MaterialCatalogByFileName.Clear()
            MaterialCatalogByShaderName.Clear()

            For Each pair In catalogFile.materials
                Dim entry = pair.Value
                If entry Is Nothing Then Continue For

                ' Id and RelativePath fall back to the entry's dictionary key when the JSON leaves
                ' them blank.
                Dim record As New MaterialCatalogRecord With {
                    .Id = If(String.IsNullOrWhiteSpace(entry.id), pair.Key, entry.id),
                    .RelativePath = If(String.IsNullOrWhiteSpace(entry.relativePath), pair.Key, entry.relativePath)
                }
                record.NormalizedRelativePath = NormalizeMaterialCatalogRelativePath(record.RelativePath)

                Dim fileName = entry.fileName
                ' Without an explicit fileName the name is taken from the relative path; a path
                ' the framework rejects leaves it as given.
                If String.IsNullOrWhiteSpace(fileName) AndAlso Not String.IsNullOrWhiteSpace(record.RelativePath) Then
                    Try
                        fileName = Path.GetFileName(record.RelativePath)
                    Catch
                    End Try
                End If
                record.FileName = fileName
                record.NormalizedFileName = NormalizeMaterialFileNameKey(record.FileName)

                Dim fileBaseName = ""
                If Not String.IsNullOrWhiteSpace(record.FileName) Then
                    Try
                        fileBaseName = Path.GetFileNameWithoutExtension(record.FileName)
                    Catch
                    End Try
                End If
                record.NormalizedFileBaseName = NormalizeMaterialIdentifier(fileBaseName)

                record.ShaderName = If(entry.shaderName, "")
                record.NormalizedShaderName = NormalizeMaterialIdentifier(record.ShaderName)
                ' Only shader, roughness, reflectivity, specular factor and metal flag come from
                ' the catalog; texture paths, texture size, double-sided and base color stay at
                ' their defaults.
                record.Properties = New P2mProperties With {
                    .ShaderName = If(entry.shaderName, ""),
                    .Roughness = entry.roughness,
                    .Reflectivity = entry.reflectivity,
                    .SpecularFactor = entry.specularFactor,
                    .IsMetalMaterial = entry.isMetal
                }
                IndexMaterialCatalogRecord(record)
            Next

            MaterialCatalogFilePath = catalogPath
            ' Loading counts as successful if indexing put at least one record into any of the
            ' three dictionaries.
            MaterialCatalogLoaded = MaterialCatalogByRelativePath.Count > 0 OrElse
                                    MaterialCatalogByFileName.Count > 0 OrElse
                                    MaterialCatalogByShaderName.Count > 0
            Debug.Print($"Catálogo JSON de materiales cargado: {MaterialCatalogFilePath} ({catalogFile.materialCount} materiales declarados)")
            Return MaterialCatalogLoaded
        Catch ex As Exception
            Debug.Print($"Error cargando catálogo JSON de materiales '{catalogPath}': {ex.Message}")
            Return False
        End Try
    End Function

    Private Sub MaybeBreakOnMaterialCatalogLoad(catalogLoaded As Boolean)
    End Sub

    ''' <summary>
    ''' Two passes: first the exact preferred name in every root, then any *material*.json or
    ''' *catalog*.json file, so the preferred file in a later root beats a wildcard match in an
    ''' earlier one.
    ''' </summary>
    Private Function FindMaterialCatalogJsonPath() As String
        Dim preferredNames As String() = {"solidworks-material-catalog.json"}

        For Each rootFolder In GetMaterialCatalogSearchRoots()
            For Each preferredName In preferredNames
                Try
                    Dim candidatePath = Path.Combine(rootFolder, preferredName)
                    ' A file with the right name is still used only if it passes
                    ' IsLikelyMaterialCatalogJson.
                    If File.Exists(candidatePath) AndAlso IsLikelyMaterialCatalogJson(candidatePath) Then
                        Return candidatePath
                    End If
                Catch
                End Try
            Next
        Next

        For Each rootFolder In GetMaterialCatalogSearchRoots()
            Try
                ' A file matching both patterns is listed once, and candidates are sorted
                ' case-insensitively so the choice does not depend on directory enumeration order.
                Dim candidates = Directory.EnumerateFiles(rootFolder, "*material*.json", SearchOption.TopDirectoryOnly).
                    Concat(Directory.EnumerateFiles(rootFolder, "*catalog*.json", SearchOption.TopDirectoryOnly)).
                    Distinct(StringComparer.OrdinalIgnoreCase)

                For Each candidatePath In candidates.OrderBy(Function(candidate) candidate, StringComparer.OrdinalIgnoreCase)
                    If IsLikelyMaterialCatalogJson(candidatePath) Then
                        Return candidatePath
                    End If
                Next
            Catch
            End Try
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Roots are gathered in priority order: the executing assembly's folder, the application base
    ''' directory, then the current directory.
    ''' </summary>
    Private Function GetMaterialCatalogSearchRoots() As List(Of String)
        Dim roots As New List(Of String)

        Try
            Dim assemblyLocation = Assembly.GetExecutingAssembly().Location
            If Not String.IsNullOrWhiteSpace(assemblyLocation) Then
                roots.Add(Path.GetDirectoryName(assemblyLocation))
            End If
        Catch
        End Try

        Try
            roots.Add(AppDomain.CurrentDomain.BaseDirectory)
        Catch
        End Try

        Try
            roots.Add(Environment.CurrentDirectory)
        Catch
        End Try

        ' Blank entries are dropped and paths normalized before case-insensitive de-duplication,
        ' so a folder reached two ways is searched once, at its first position.
        Return roots.
            Where(Function(rootPath) Not String.IsNullOrWhiteSpace(rootPath)).
            Select(Function(rootPath)
                       Try
                           Return Path.GetFullPath(rootPath)
                       Catch
                           Return rootPath
                       End Try
                   End Function).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function
End Class
