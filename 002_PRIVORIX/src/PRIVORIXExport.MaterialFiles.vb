' Works out how a material should render by finding its P2M appearance file and, if there is one,
' a matching DSPBR file under SOLIDWORKS data folders, then reading their quoted key/value lines
' into a P2mProperties object. TryParseP2mProperties is the entry point: it checks a per-material
' cache, finds the P2M path either directly or through a name catalog, falls back to
' TryResolveP2mPropertiesFromCatalog, and finally lays the DSPBR values over the result. The
' catalog lookups build normalized name keys plus aliases. Each candidate root folder is scanned
' at most once into the shared P2mFileByName or DspbrFileByName dictionaries. Lookups try exact
' keys first, then a looser containment match. P2mPropertiesCache and the scanned-root sets hold
' state across calls, so repeated lookups skip disk work.
Imports System.IO
Imports System.Web.Script.Serialization
Imports Microsoft.Win32
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Partial Public Class PRIVORIXExport

    ''' <summary>
    ''' Every outcome is cached under the lookup key, and a miss is stored as Nothing. Both the
    ''' cache write and the returned value go through CloneP2mProperties.
    ''' </summary>
    Private Function TryParseP2mProperties(materialFilePath As String, Optional materialName As String = "") As P2mProperties
        Dim cacheKey = GetP2mLookupCacheKey(materialFilePath, materialName)
        If String.IsNullOrWhiteSpace(cacheKey) Then
            Return Nothing
        End If

        ' ContainsKey is also true for a cached Nothing, so an earlier miss returns at once
        ' without searching the disk again.
        If P2mPropertiesCache.ContainsKey(cacheKey) Then
            Return CloneP2mProperties(P2mPropertiesCache(cacheKey))
        End If

        ' The given path is tried first. Only when it is blank or missing does the catalog search
        ' run, using the file name and the material name.
        Dim resolvedP2mPath = NormalizeMaterialFileCacheKey(materialFilePath)
        If String.IsNullOrWhiteSpace(resolvedP2mPath) OrElse Not System.IO.File.Exists(resolvedP2mPath) Then
            resolvedP2mPath = TryFindP2mFile(materialFilePath, materialName)
        End If

        ' With no P2M file found, the properties come from TryResolveP2mPropertiesFromCatalog. The
        ' DSPBR merge then still locates its roots from the original materialFilePath.
        If String.IsNullOrWhiteSpace(resolvedP2mPath) OrElse Not System.IO.File.Exists(resolvedP2mPath) Then
            Dim solidWorksProperties = TryResolveP2mPropertiesFromCatalog(materialFilePath, materialName)
            If solidWorksProperties IsNot Nothing Then
                MergeDspbrPropertiesIntoP2m(solidWorksProperties, materialFilePath, materialName)
                P2mPropertiesCache(cacheKey) = CloneP2mProperties(solidWorksProperties)
                Return CloneP2mProperties(solidWorksProperties)
            End If
            ' A failed lookup is cached so that later calls for the same key return Nothing
            ' straight away.
            P2mPropertiesCache(cacheKey) = Nothing
            Return Nothing
        End If

        Try
            Dim properties As New P2mProperties()
            ' Metal detection is based on folder names only. For example,
            ' "D:/X/data/graphics/Materials/Metals/steel.p2m" becomes
            ' "d:\x\data\graphics\materials\metals\steel.p2m", which contains "\metals\", so the
            ' flag is True.
            Dim normalizedPath = resolvedP2mPath.Replace("/"c, "\"c).ToLowerInvariant()
            properties.IsMetalMaterial = normalizedPath.Contains("\materials\metals\") OrElse normalizedPath.Contains("\materials\metal\") OrElse normalizedPath.Contains("\metals\") OrElse normalizedPath.Contains("\metal\")
            ' Each trimmed line is matched by its quoted key prefix. The closing quote in the
            ' prefix keeps "roughness" from matching a longer key that starts the same way. When a
            ' key appears more than once, the later line overwrites the earlier value.
            For Each line In System.IO.File.ReadLines(resolvedP2mPath)
                Dim trimmed = line.Trim()
                If String.IsNullOrWhiteSpace(trimmed) Then
                    Continue For
                End If

                ' ShaderName is the first name MergeDspbrPropertiesIntoP2m uses when it looks for
                ' a DSPBR file.
                If trimmed.StartsWith(Chr(34) & "sw_shader" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    properties.ShaderName = ExtractTrailingMaterialSettingValue(trimmed)
                ElseIf trimmed.StartsWith(Chr(34) & "roughness" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    properties.Roughness = ParseTrailingDouble(trimmed)
                ElseIf trimmed.StartsWith(Chr(34) & "reflectivity" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    properties.Reflectivity = ParseTrailingDouble(trimmed)
                ElseIf trimmed.StartsWith(Chr(34) & "specular_factor" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    properties.SpecularFactor = ParseTrailingDouble(trimmed)
                ElseIf trimmed.StartsWith(Chr(34) & "initTextureWidth" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    properties.TextureWidth = ParseTrailingDouble(trimmed)
                ElseIf trimmed.StartsWith(Chr(34) & "initTextureHeight" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    properties.TextureHeight = ParseTrailingDouble(trimmed)
                ElseIf trimmed.StartsWith(Chr(34) & "doubleSided" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    properties.DoubleSided = ParseOnOffSetting(trimmed)
                ElseIf trimmed.StartsWith(Chr(34) & "col1" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    ' If the triple cannot be parsed, the base color channels are left as they
                    ' are.
                    Dim color = ParseTrailingDoubleTriple(trimmed)
                    If color IsNot Nothing Then
                        properties.BaseColorR = color(0)
                        properties.BaseColorG = color(1)
                        properties.BaseColorB = color(2)
                    End If
                ElseIf trimmed.StartsWith("color texture", StringComparison.OrdinalIgnoreCase) Then
                    Dim textureRelativePath = ExtractQuotedValue(trimmed)
                    Dim textureFullPath = ResolveMaterialTexturePath(resolvedP2mPath, textureRelativePath)
                    If Not String.IsNullOrWhiteSpace(textureFullPath) Then
                        If trimmed.IndexOf("color_texname", StringComparison.OrdinalIgnoreCase) >= 0 Then
                            properties.BaseColorTexturePath = textureFullPath
                        ElseIf trimmed.IndexOf("bump", StringComparison.OrdinalIgnoreCase) >= 0 OrElse trimmed.IndexOf("normal", StringComparison.OrdinalIgnoreCase) >= 0 Then
                            properties.NormalTexturePath = textureFullPath
                        End If
                    End If
                End If
            Next

            ' The merge runs after the P2M is fully read, so DSPBR values replace P2M roughness,
            ' reflectivity, textures and sidedness. Base color is the exception: it is only filled
            ' in when still unset.
            MergeDspbrPropertiesIntoP2m(properties, resolvedP2mPath, materialName)
            P2mPropertiesCache(cacheKey) = CloneP2mProperties(properties)
            Return CloneP2mProperties(properties)
        Catch ex As Exception
            Debug.Print($"Error leyendo P2M '{resolvedP2mPath}': {ex.Message}")
        End Try

        P2mPropertiesCache(cacheKey) = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' The P2M shader name is preferred as the DSPBR lookup name. If that finds nothing, the
    ''' material name is tried, but only when it differs from the shader name ignoring case.
    ''' </summary>
    Private Sub MergeDspbrPropertiesIntoP2m(p2m As P2mProperties, materialFilePath As String, materialName As String)
        If p2m Is Nothing Then
            Return
        End If

        Dim shaderName = If(String.IsNullOrWhiteSpace(p2m.ShaderName), materialName, p2m.ShaderName)
        Dim dspbrPath = TryFindDspbrFile(materialFilePath, shaderName)
        If String.IsNullOrWhiteSpace(dspbrPath) AndAlso Not String.Equals(shaderName, materialName, StringComparison.OrdinalIgnoreCase) Then
            dspbrPath = TryFindDspbrFile(materialFilePath, materialName)
        End If

        If String.IsNullOrWhiteSpace(dspbrPath) OrElse Not System.IO.File.Exists(dspbrPath) Then
            Return
        End If

        Try
            For Each line In System.IO.File.ReadLines(dspbrPath)
                Dim trimmed = line.Trim()
                If String.IsNullOrWhiteSpace(trimmed) Then
                    Continue For
                End If

                ' A resolved albedo texture always replaces any base color texture taken from the
                ' P2M.
                If trimmed.StartsWith(Chr(34) & "albedoTexture" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    Dim resolvedTexture = ResolveDspbrTexturePath(dspbrPath, ExtractQuotedValue(trimmed))
                    If Not String.IsNullOrWhiteSpace(resolvedTexture) Then
                        p2m.BaseColorTexturePath = resolvedTexture
                    End If
                ElseIf trimmed.StartsWith(Chr(34) & "albedo" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    Dim color = ParseTrailingDoubleTriple(trimmed)
                    ' The DSPBR albedo is applied only when all three channels are empty, so a P2M
                    ' col1 color takes priority.
                    If color IsNot Nothing AndAlso Not p2m.BaseColorR.HasValue AndAlso Not p2m.BaseColorG.HasValue AndAlso Not p2m.BaseColorB.HasValue Then
                        p2m.BaseColorR = color(0)
                        p2m.BaseColorG = color(1)
                        p2m.BaseColorB = color(2)
                    End If
                ElseIf trimmed.StartsWith(Chr(34) & "normal" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    Dim resolvedNormal = ResolveDspbrTexturePath(dspbrPath, ExtractQuotedValue(trimmed))
                    If Not String.IsNullOrWhiteSpace(resolvedNormal) Then
                        p2m.NormalTexturePath = resolvedNormal
                    End If
                ElseIf trimmed.StartsWith(Chr(34) & "roughnessTexture" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    Dim resolvedRoughnessTexture = ResolveDspbrTexturePath(dspbrPath, ExtractQuotedValue(trimmed))
                    If Not String.IsNullOrWhiteSpace(resolvedRoughnessTexture) Then
                        p2m.MetallicRoughnessTexturePath = resolvedRoughnessTexture
                    End If
                ElseIf trimmed.StartsWith(Chr(34) & "roughness" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    p2m.Roughness = ParseTrailingDouble(trimmed)
                ElseIf trimmed.StartsWith(Chr(34) & "metallic" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    ' The metallic value is stored in Reflectivity, replacing the P2M reflectivity
                    ' whenever the key is present.
                    p2m.Reflectivity = ParseTrailingDouble(trimmed)
                ElseIf trimmed.StartsWith(Chr(34) & "thinWalled" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    ' This numeric flag maps to DoubleSided with a 0.5 threshold: 1 gives True and
                    ' 0.3 gives False. An unparsable value leaves DoubleSided unchanged.
                    Dim isThinWalled = ParseTrailingDouble(trimmed)
                    If isThinWalled.HasValue Then
                        p2m.DoubleSided = isThinWalled.Value >= 0.5
                    End If
                End If
            Next
        Catch ex As Exception
            Debug.Print($"Error leyendo DSPBR '{dspbrPath}': {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Roots are visited in order, and each is indexed once before its lookup. DspbrFileByName
    ''' collects entries from every root scanned so far, so a lookup can return a file from an
    ''' earlier root. Exact keys are tried in key order before the loose match. An empty string
    ''' means nothing was found.
    ''' </summary>
    Private Function TryFindDspbrFile(materialFilePath As String, materialName As String) As String
        Dim candidateKeys = BuildMaterialLookupKeys(materialFilePath, materialName)
        If candidateKeys.Count = 0 Then
            Return ""
        End If

        For Each dspbrRoot In GetDspbrRootCandidates(materialFilePath)
            If String.IsNullOrWhiteSpace(dspbrRoot) OrElse Not System.IO.Directory.Exists(dspbrRoot) Then
                Continue For
            End If

            EnsureDspbrCatalogScanned(dspbrRoot)

            For Each candidateKey In candidateKeys
                If DspbrFileByName.ContainsKey(candidateKey) Then
                    Return DspbrFileByName(candidateKey)
                End If
            Next

            Dim compatibleMatch = TryFindMaterialFileByCompatibleKey(candidateKeys, DspbrFileByName)
            If Not String.IsNullOrWhiteSpace(compatibleMatch) Then
                Return compatibleMatch
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' This mirrors TryFindDspbrFile. Here P2mFileByName holds both file-name keys and sw_shader
    ''' keys, so a material name can match a P2M by its shader entry.
    ''' </summary>
    Private Function TryFindP2mFile(materialFilePath As String, materialName As String) As String
        Dim candidateKeys = BuildMaterialLookupKeys(materialFilePath, materialName)
        If candidateKeys.Count = 0 Then
            Return ""
        End If

        For Each p2mRoot In GetP2mRootCandidates(materialFilePath)
            If String.IsNullOrWhiteSpace(p2mRoot) OrElse Not System.IO.Directory.Exists(p2mRoot) Then
                Continue For
            End If

            EnsureP2mCatalogScanned(p2mRoot)

            For Each candidateKey In candidateKeys
                If P2mFileByName.ContainsKey(candidateKey) Then
                    Return P2mFileByName(candidateKey)
                End If
            Next

            Dim compatibleMatch = TryFindMaterialFileByCompatibleKey(candidateKeys, P2mFileByName)
            If Not String.IsNullOrWhiteSpace(compatibleMatch) Then
                Return compatibleMatch
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Keys derived from the file name come before those from the material name. Blanks are dropped
    ''' and duplicates are removed ignoring case while keeping first-seen order, so exact lookups
    ''' try the file name's forms first.
    ''' </summary>
    Private Function BuildMaterialLookupKeys(materialFilePath As String, materialName As String) As List(Of String)
        Dim keys As New List(Of String)()

        If Not String.IsNullOrWhiteSpace(materialFilePath) Then
            Try
                ' The Try keeps a path that GetFileNameWithoutExtension rejects from stopping the
                ' material-name keys from being added.
                keys.Add(NormalizeMaterialIdentifier(System.IO.Path.GetFileNameWithoutExtension(materialFilePath)))
            Catch
            End Try
        End If

        If Not String.IsNullOrWhiteSpace(materialName) Then
            keys.Add(NormalizeMaterialIdentifier(materialName))
        End If

        Dim expandedKeys As New List(Of String)()
        For Each key In keys
            expandedKeys.AddRange(BuildMaterialIdentifierAliases(key))
        Next

        Return expandedKeys.
            Where(Function(key) Not String.IsNullOrWhiteSpace(key)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Example: "brushedaluminium3d" yields "brushedaluminium3d", "brushedaluminium" (3d removed)
    ''' and "brushedaluminum". Replace and Contains here compare ordinally with case, so only
    ''' lowercase forms trigger the rewrites.
    ''' </summary>
    Private Function BuildMaterialIdentifierAliases(normalizedKey As String) As List(Of String)
        Dim aliases As New List(Of String)()

        If String.IsNullOrWhiteSpace(normalizedKey) Then
            Return aliases
        End If

        aliases.Add(normalizedKey)

        Dim typoAlias = normalizedKey.Replace("eproxy", "epoxy")
        aliases.Add(typoAlias)

        AddMaterialAlias(aliases, RemoveTerminalMaterialSuffix(normalizedKey, "2d"))
        AddMaterialAlias(aliases, RemoveTerminalMaterialSuffix(normalizedKey, "3d"))
        AddMaterialAlias(aliases, RemoveTerminalMaterialSuffix(typoAlias, "2d"))
        AddMaterialAlias(aliases, RemoveTerminalMaterialSuffix(typoAlias, "3d"))

        If typoAlias.Contains("carbonfiber") AndAlso typoAlias.Contains("epoxy") Then
            AddMaterialAlias(aliases, "carbonfiberepoxy")
        End If

        If normalizedKey.Contains("polishedpine") Then
            AddMaterialAlias(aliases, "polishedpine")
        End If

        If normalizedKey.Contains("unfinishedpine") Then
            AddMaterialAlias(aliases, "unfinishedpine")
        End If

        If normalizedKey.Contains("brushedaluminum") OrElse normalizedKey.Contains("brushedaluminium") Then
            AddMaterialAlias(aliases, "brushedaluminum")
        End If

        Return aliases.
            Where(Function(key) Not String.IsNullOrWhiteSpace(key)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Duplicates are checked ignoring case, and blank aliases are skipped.
    ''' </summary>
    Private Sub AddMaterialAlias(aliases As List(Of String), aliasKey As String)
        If aliases Is Nothing OrElse String.IsNullOrWhiteSpace(aliasKey) Then
            Return
        End If

        If Not aliases.Contains(aliasKey, StringComparer.OrdinalIgnoreCase) Then
            aliases.Add(aliasKey)
        End If
    End Sub

    ''' <summary>
    ''' The suffix is removed only when something remains. "pine3d" becomes "pine", while "3d" alone
    ''' is returned unchanged. The ending check ignores case.
    ''' </summary>
    Private Function RemoveTerminalMaterialSuffix(normalizedKey As String, suffix As String) As String
        If String.IsNullOrWhiteSpace(normalizedKey) OrElse String.IsNullOrWhiteSpace(suffix) Then
            Return normalizedKey
        End If

        If normalizedKey.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) AndAlso normalizedKey.Length > suffix.Length Then
            Return normalizedKey.Substring(0, normalizedKey.Length - suffix.Length)
        End If

        Return normalizedKey
    End Function

    ''' <summary>
    ''' This is the fallback used when no exact key hits. The first candidate, in key order, whose
    ''' semantic form equals a stored key, contains it, or is contained in it wins. Equality ignores
    ''' case, but containment is ordinal and case-sensitive. Example: "carbonfiberepoxy" matches a
    ''' stored "carbonfiberepoxyweave".
    ''' </summary>
    Private Function TryFindMaterialFileByCompatibleKey(candidateKeys As List(Of String), fileByKey As Dictionary(Of String, String)) As String
        If candidateKeys Is Nothing OrElse fileByKey Is Nothing OrElse fileByKey.Count = 0 Then
            Return ""
        End If

        For Each candidateKey In candidateKeys
            Dim semanticCandidate = NormalizeMaterialSemanticKey(candidateKey)
            ' The 8-character minimum stops short keys such as "steel" from matching many stored
            ' names through containment.
            If semanticCandidate.Length < 8 Then
                Continue For
            End If

            For Each item In fileByKey
                Dim semanticStoredKey = NormalizeMaterialSemanticKey(item.Key)
                If semanticStoredKey.Length < 8 Then
                    Continue For
                End If

                If String.Equals(semanticCandidate, semanticStoredKey, StringComparison.OrdinalIgnoreCase) OrElse
                   semanticCandidate.Contains(semanticStoredKey) OrElse
                   semanticStoredKey.Contains(semanticCandidate) Then
                    Return item.Value
                End If
            Next
        Next

        Return ""
    End Function

    ''' <summary>
    ''' The semantic form fixes the typo, then strips "2d", then "3d". Example: "eproxyresin3d"
    ''' becomes "epoxyresin".
    ''' </summary>
    Private Function NormalizeMaterialSemanticKey(normalizedKey As String) As String
        If String.IsNullOrWhiteSpace(normalizedKey) Then
            Return ""
        End If

        Dim semanticKey = normalizedKey.Replace("eproxy", "epoxy")
        semanticKey = RemoveTerminalMaterialSuffix(semanticKey, "2d")
        semanticKey = RemoveTerminalMaterialSuffix(semanticKey, "3d")
        Return semanticKey
    End Function

    ''' <summary>
    ''' The order is: the data root inferred from the material path, the standard Program Files and
    ''' Program Files (x86) installs, then every "C:\SolidWorks*" folder. Because the final Distinct
    ''' ignores case, the two "Materials" spellings collapse into one entry.
    ''' </summary>
    Private Function GetP2mRootCandidates(materialFilePath As String) As List(Of String)
        Dim candidateRoots As New List(Of String)()

        Dim solidWorksDataRoot = TryGetSolidWorksDataRoot(materialFilePath)
        If Not String.IsNullOrWhiteSpace(solidWorksDataRoot) Then
            candidateRoots.Add(System.IO.Path.Combine(solidWorksDataRoot, "graphics", "Materials"))
            candidateRoots.Add(System.IO.Path.Combine(solidWorksDataRoot, "graphics", "materials"))
        End If

        Try
            candidateRoots.Add(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "SOLIDWORKS Corp", "SOLIDWORKS", "data", "graphics", "Materials"))
        Catch
        End Try

        Try
            candidateRoots.Add(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "SOLIDWORKS Corp", "SOLIDWORKS", "data", "graphics", "Materials"))
        Catch
        End Try

        Try
            ' Errors from listing C:\ are swallowed so that the roots already collected are still
            ' returned.
            For Each solidWorksInstallDir In System.IO.Directory.EnumerateDirectories("C:\", "SolidWorks*", System.IO.SearchOption.TopDirectoryOnly)
                candidateRoots.Add(System.IO.Path.Combine(solidWorksInstallDir, "SOLIDWORKS", "data", "graphics", "Materials"))
            Next
        Catch
        End Try

        ' GetFullPath lets the same folder written in different forms dedupe to one entry. A path
        ' it rejects is kept as written. Order is preserved.
        Return candidateRoots.
            Where(Function(rootPath) Not String.IsNullOrWhiteSpace(rootPath)).
            Select(Function(rootPath)
                       Try
                           Return System.IO.Path.GetFullPath(rootPath)
                       Catch
                           Return rootPath
                       End Try
                   End Function).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Each normalized root is recorded before enumeration, so a scan that fails partway keeps its
    ''' partial entries and is never retried. The first file seen for a key wins, because existing
    ''' keys are never overwritten.
    ''' </summary>
    Private Sub EnsureP2mCatalogScanned(p2mRoot As String)
        If String.IsNullOrWhiteSpace(p2mRoot) Then
            Return
        End If

        Dim normalizedRoot As String
        Try
            normalizedRoot = System.IO.Path.GetFullPath(p2mRoot)
        Catch
            normalizedRoot = p2mRoot
        End Try

        If P2mCatalogScannedRoots.Contains(normalizedRoot) Then
            Return
        End If

        P2mCatalogScannedRoots.Add(normalizedRoot)

        Try
            For Each filePath In System.IO.Directory.EnumerateFiles(normalizedRoot, "*.p2m", System.IO.SearchOption.AllDirectories)
                Dim fileNameKey = NormalizeMaterialIdentifier(System.IO.Path.GetFileNameWithoutExtension(filePath))
                If Not String.IsNullOrWhiteSpace(fileNameKey) AndAlso Not P2mFileByName.ContainsKey(fileNameKey) Then
                    P2mFileByName.Add(fileNameKey, filePath)
                End If

                ' Each P2M is read during indexing so it can also be found by its sw_shader name.
                Dim shaderName = TryReadP2mShaderName(filePath)
                Dim shaderKey = NormalizeMaterialIdentifier(shaderName)
                If Not String.IsNullOrWhiteSpace(shaderKey) AndAlso Not P2mFileByName.ContainsKey(shaderKey) Then
                    P2mFileByName.Add(shaderKey, filePath)
                End If
            Next
        Catch ex As Exception
            Debug.Print($"Error indexando materiales P2M en '{normalizedRoot}': {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' The search stops at the first sw_shader line. A missing file, a read error or no such line
    ''' all give an empty string.
    ''' </summary>
    Private Function TryReadP2mShaderName(p2mPath As String) As String
        If String.IsNullOrWhiteSpace(p2mPath) OrElse Not System.IO.File.Exists(p2mPath) Then
            Return ""
        End If

        Try
            For Each line In System.IO.File.ReadLines(p2mPath)
                Dim trimmed = line.Trim()
                If trimmed.StartsWith(Chr(34) & "sw_shader" & Chr(34), StringComparison.OrdinalIgnoreCase) Then
                    Return ExtractTrailingMaterialSettingValue(trimmed)
                End If
            Next
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' This uses the same root order as GetP2mRootCandidates, but with a single "dspbr" folder
    ''' under each data root.
    ''' </summary>
    Private Function GetDspbrRootCandidates(materialFilePath As String) As List(Of String)
        Dim candidateRoots As New List(Of String)()

        Dim solidWorksDataRoot = TryGetSolidWorksDataRoot(materialFilePath)
        If Not String.IsNullOrWhiteSpace(solidWorksDataRoot) Then
            candidateRoots.Add(System.IO.Path.Combine(solidWorksDataRoot, "dspbr"))
        End If

        Try
            candidateRoots.Add(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "SOLIDWORKS Corp", "SOLIDWORKS", "data", "dspbr"))
        Catch
        End Try

        Try
            candidateRoots.Add(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "SOLIDWORKS Corp", "SOLIDWORKS", "data", "dspbr"))
        Catch
        End Try

        Try
            For Each solidWorksInstallDir In System.IO.Directory.EnumerateDirectories("C:\", "SolidWorks*", System.IO.SearchOption.TopDirectoryOnly)
                candidateRoots.Add(System.IO.Path.Combine(solidWorksInstallDir, "SOLIDWORKS", "data", "dspbr"))
            Next
        Catch
        End Try

        Return candidateRoots.
            Where(Function(rootPath) Not String.IsNullOrWhiteSpace(rootPath)).
            Select(Function(rootPath)
                       Try
                           Return System.IO.Path.GetFullPath(rootPath)
                       Catch
                           Return rootPath
                       End Try
                   End Function).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' The search stops at the first "\data\" segment, and the trailing backslash is dropped.
    ''' Example: "D:\X\data\graphics\m.p2m" has the marker at index 4, and Substring(0, 4 + 6 - 1)
    ''' gives "D:\X\data". A path without the marker, or one GetFullPath rejects, returns an empty
    ''' string.
    ''' </summary>
    Private Function TryGetSolidWorksDataRoot(sourcePath As String) As String
        If String.IsNullOrWhiteSpace(sourcePath) Then
            Return ""
        End If

        Try
            Dim normalizedPath = System.IO.Path.GetFullPath(sourcePath).Replace("/"c, "\"c)
            Dim marker = "\data\"
            Dim markerIndex = normalizedPath.IndexOf(marker, StringComparison.OrdinalIgnoreCase)
            If markerIndex < 0 Then
                Return ""
            End If

            Return normalizedPath.Substring(0, markerIndex + marker.Length - 1)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' DSPBR files are indexed by file name only. Unlike P2M files, no shader key is read from
    ''' them.
    ''' </summary>
    Private Sub EnsureDspbrCatalogScanned(dspbrRoot As String)
        If String.IsNullOrWhiteSpace(dspbrRoot) Then
            Return
        End If

        Dim normalizedDspbrRoot As String
        Try
            normalizedDspbrRoot = System.IO.Path.GetFullPath(dspbrRoot)
        Catch
            normalizedDspbrRoot = dspbrRoot
        End Try

        If DspbrCatalogScannedRoots.Contains(normalizedDspbrRoot) Then
            Return
        End If

        DspbrCatalogScannedRoots.Add(normalizedDspbrRoot)

        Try
            For Each filePath In System.IO.Directory.EnumerateFiles(normalizedDspbrRoot, "*.dspbr", System.IO.SearchOption.AllDirectories)
                Dim fileNameKey = NormalizeMaterialIdentifier(System.IO.Path.GetFileNameWithoutExtension(filePath))
                If Not String.IsNullOrWhiteSpace(fileNameKey) AndAlso Not DspbrFileByName.ContainsKey(fileNameKey) Then
                    DspbrFileByName.Add(fileNameKey, filePath)
                End If
            Next
        Catch ex As Exception
            Debug.Print($"Error indexando materiales DSPBR en '{normalizedDspbrRoot}': {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' The checks run in this order: a rooted path that exists, then data\dspbr\textures, then the
    ''' data root itself, then the DSPBR file's own folder. The first existing file is returned as a
    ''' full path, and an empty string means none exists.
    ''' </summary>
    Private Function ResolveDspbrTexturePath(dspbrPath As String, textureFileName As String) As String
        If String.IsNullOrWhiteSpace(textureFileName) Then
            Return ""
        End If

        If System.IO.Path.IsPathRooted(textureFileName) AndAlso System.IO.File.Exists(textureFileName) Then
            Return textureFileName
        End If

        Dim solidWorksDataRoot = TryGetSolidWorksDataRoot(dspbrPath)
        Dim candidatePaths As New List(Of String)()

        If Not String.IsNullOrWhiteSpace(solidWorksDataRoot) Then
            candidatePaths.Add(System.IO.Path.Combine(solidWorksDataRoot, "dspbr", "textures", textureFileName))
            candidatePaths.Add(System.IO.Path.Combine(solidWorksDataRoot, textureFileName))
        End If

        Try
            candidatePaths.Add(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(dspbrPath), textureFileName))
        Catch
        End Try

        For Each candidate In candidatePaths
            Try
                Dim fullPath = System.IO.Path.GetFullPath(candidate)
                If System.IO.File.Exists(fullPath) Then
                    Return fullPath
                End If
            Catch
            End Try
        Next

        Return ""
    End Function

End Class
