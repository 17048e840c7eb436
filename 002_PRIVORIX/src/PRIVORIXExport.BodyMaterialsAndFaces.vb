' Resolves a material for each SolidWorks body and face, and turns face tessellation into indexed
' mesh primitives grouped by material. BuildSafePartBodyMaterialLookup reads a part document ahead
' of time and builds tables of per-body materials, keyed by normalized body names and by body
' order. ProcessFaceByFace picks a body material in one of three modes: safe, component override
' that dominates, or entity resolution. It then picks each face's material, routes the face's
' triangles to the primitive for that material, and deduplicates vertices through
' GetOrAddPrimitiveVertex. PumpUiDuringGlbExport is called inside every body, face and triangle
' loop.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Partial Public Class PRIVORIXExport

    ' ==========================================================================
    ' MATERIALES Y GEOMETRIA
    ' ==========================================================================
    Private Function CreateSafeFallbackMaterialForUnstableComponent(componentName As String, fallbackMaterial As MaterialDescriptor) As MaterialDescriptor
        ' If CloneMaterial yields Nothing, a default descriptor is used instead, so this function
        ' never returns Nothing.
        Dim safeMaterial As MaterialDescriptor = CloneMaterial(fallbackMaterial)
        If safeMaterial Is Nothing Then safeMaterial = New MaterialDescriptor()

        ' The replacement applies only when the component name passes
        ' ContieneTextoInestableApariencias and the material is uninformative white. Otherwise the
        ' fallback's clone is returned unchanged. IsGenericSafeFallbackMaterial later recognizes
        ' this exact output by its name and colour, so the two must be changed together.
        If ContieneTextoInestableApariencias(componentName) AndAlso IsUninformativeWhiteMaterial(safeMaterial) Then
            safeMaterial.Name = "matterubber"
            safeMaterial.R = 0.298039
            safeMaterial.G = 0.298039
            safeMaterial.B = 0.298039
            safeMaterial.Alpha = 1.0
            safeMaterial.Metallic = 0.0
            safeMaterial.Roughness = 0.5
            safeMaterial.HasCustomMaterial = True
            safeMaterial.HasDirectColorOverride = True
            ' Texture paths are cleared and indices set to -1, so MaterialHasAnyTexture reports
            ' False for this material.
            safeMaterial.BaseColorTexturePath = ""
            safeMaterial.NormalTexturePath = ""
            safeMaterial.MetallicRoughnessTexturePath = ""
            safeMaterial.BaseColorTextureIndex = -1
            safeMaterial.NormalTextureIndex = -1
            safeMaterial.MetallicRoughnessTextureIndex = -1
        End If

        Return safeMaterial
    End Function

    ''' <summary>
    ''' Exceptions from ResolveEntityMaterial are logged and swallowed. A Nothing or uninformative
    ''' white result is passed through CreateSafeFallbackMaterialForUnstableComponent, using the
    ''' resolved material if there is one and otherwise the fallback. For a component that fails the
    ''' name check, a white result therefore comes back as white.
    ''' </summary>
    Private Function ResolveSafeBodyMaterial(swBody As Body2, fallbackMaterial As MaterialDescriptor, componentName As String) As MaterialDescriptor
        Dim resolvedMaterial As MaterialDescriptor = Nothing
        Try
            resolvedMaterial = ResolveEntityMaterial(swBody, fallbackMaterial)
        Catch innerEx As Exception
            Debug.Print($"  [PRIVORIX SEGURO] No se pudo leer material de cuerpo en {componentName}: {innerEx.Message}")
        End Try

        If resolvedMaterial Is Nothing OrElse IsUninformativeWhiteMaterial(resolvedMaterial) Then
            resolvedMaterial = CreateSafeFallbackMaterialForUnstableComponent(componentName, If(resolvedMaterial, fallbackMaterial))
        End If

        Return resolvedMaterial
    End Function

    ''' <summary>
    ''' Returns an empty lookup for Nothing inputs, non-part models, parts without bodies, or any
    ''' exception. Solid bodies are appended before sheet bodies. That order defines the ordinal
    ''' that TryGetSafePartBodyMaterial indexes, so callers must count bodies the same way.
    ''' </summary>
    Private Function BuildSafePartBodyMaterialLookup(swCompModel As ModelDoc2, compData As ComponentMeshData) As EntityAppearanceLookup
        Dim lookup As New EntityAppearanceLookup()
        If swCompModel Is Nothing OrElse compData Is Nothing Then Return lookup

        Try
            Dim swPartDoc As PartDoc = TryCast(swCompModel, PartDoc)
            If swPartDoc Is Nothing Then Return lookup

            Dim perPartBodies As New List(Of Body2)()
            AppendBodies(perPartBodies, DirectCast(swPartDoc.GetBodies2(CInt(swBodyType_e.swSolidBody), False), Object))
            AppendBodies(perPartBodies, DirectCast(swPartDoc.GetBodies2(CInt(swBodyType_e.swSheetBody), False), Object))
            If perPartBodies.Count = 0 Then Return lookup

            Dim fallbackDescriptor As MaterialDescriptor = CreateMaterialDescriptorFromComponent(compData)
            Dim partAppearanceLookup As EntityAppearanceLookup = BuildEntityAppearanceLookup(swCompModel, compData, False)

            For Each swPartBody In perPartBodies
                PumpUiDuringGlbExport(False)

                Dim bodyMaterial As MaterialDescriptor = Nothing
                Try
                    bodyMaterial = ResolveEntityMaterial(swPartBody, fallbackDescriptor)
                Catch innerEx As Exception
                    Debug.Print($"  [PRIVORIX SEGURO] No se pudo leer material del cuerpo de pieza en {compData.Name}: {innerEx.Message}")
                End Try

                ' Layering order: the entity material first, then the body's appearance, then the
                ' dominant face appearance. Each step goes through ChooseSafePartDocumentMaterial,
                ' so a later source wins only under that function's rules.
                Dim bodyAppearanceMaterial As MaterialDescriptor = TryGetEntityAppearanceMaterial(swCompModel, swPartBody, partAppearanceLookup)
                If bodyAppearanceMaterial IsNot Nothing Then
                    bodyMaterial = ChooseSafePartDocumentMaterial(bodyMaterial, bodyAppearanceMaterial)
                End If

                Dim dominantFaceMaterial As MaterialDescriptor = TryGetDominantFaceAppearanceMaterialForBody(swPartBody, swCompModel, partAppearanceLookup)
                If dominantFaceMaterial IsNot Nothing Then
                    bodyMaterial = ChooseSafePartDocumentMaterial(bodyMaterial, dominantFaceMaterial)
                End If

                If bodyMaterial Is Nothing OrElse IsUninformativeWhiteMaterial(bodyMaterial) Then
                    ' A Nothing placeholder is added instead of skipping the body, so entry i
                    ' stays aligned with body i.
                    lookup.SafeBodyMaterialsInOrder.Add(Nothing)
                Else
                    lookup.SafeBodyMaterialsInOrder.Add(CloneMaterial(bodyMaterial))
                    ' Every name variant of the body maps to the same material, and
                    ' StorePreferredEntityMaterial settles any key that is already present.
                    For Each candidateKey In GetBodyMaterialLookupKeys(swPartBody)
                        StorePreferredEntityMaterial(lookup.SafeBodyMaterialsByName, candidateKey, bodyMaterial)
                    Next
                End If
            Next

            If lookup.SafeBodyMaterialsByName.Count > 0 OrElse lookup.SafeBodyMaterialsInOrder.Any(Function(item) item IsNot Nothing) Then
                Debug.Print($"  [PRIVORIX SEGURO] Materiales por cuerpo recuperados desde pieza para {compData.Name}: nombres={lookup.SafeBodyMaterialsByName.Count}, orden={lookup.SafeBodyMaterialsInOrder.Count}")
            End If
        Catch ex As Exception
            Debug.Print("Error creando lookup seguro de materiales por cuerpo: " & ex.Message)
        End Try

        Return lookup
    End Function

    ''' <summary>
    ''' Name keys are tried first, in the order GetBodyMaterialLookupKeys produces them; the ordinal
    ''' is the fallback. A negative ordinal, such as ProcessFaceByFace's default of -1, disables the
    ''' ordinal lookup, and Nothing means neither path found a material.
    ''' </summary>
    Private Function TryGetSafePartBodyMaterial(swBody As Body2, lookup As EntityAppearanceLookup, bodyOrdinal As Integer) As MaterialDescriptor
        If swBody Is Nothing OrElse lookup Is Nothing Then Return Nothing

        For Each bodyKey In GetBodyMaterialLookupKeys(swBody)
            Dim material As MaterialDescriptor = Nothing
            If lookup.SafeBodyMaterialsByName.TryGetValue(bodyKey, material) AndAlso material IsNot Nothing Then
                Return CloneMaterial(material)
            End If
        Next

        If bodyOrdinal >= 0 AndAlso bodyOrdinal < lookup.SafeBodyMaterialsInOrder.Count Then
            Dim material As MaterialDescriptor = lookup.SafeBodyMaterialsInOrder(bodyOrdinal)
            If material IsNot Nothing Then
                Return CloneMaterial(material)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Decision order: a missing appearance keeps the base; a missing or white base takes the
    ''' appearance; a textured appearance beats an untextured base. Otherwise priority decides and
    ''' ties go to the appearance. Example: both have priority 2 and no textures, so the appearance
    ''' is returned.
    ''' </summary>
    Private Function ChooseSafePartDocumentMaterial(baseMaterial As MaterialDescriptor, appearanceMaterial As MaterialDescriptor) As MaterialDescriptor
        If appearanceMaterial Is Nothing Then Return CloneMaterial(baseMaterial)
        If baseMaterial Is Nothing OrElse IsUninformativeWhiteMaterial(baseMaterial) Then Return CloneMaterial(appearanceMaterial)

        If MaterialHasAnyTexture(appearanceMaterial) AndAlso Not MaterialHasAnyTexture(baseMaterial) Then
            Return CloneMaterial(appearanceMaterial)
        End If

        If GetMaterialAppearancePriority(appearanceMaterial) >= GetMaterialAppearancePriority(baseMaterial) Then
            Return CloneMaterial(appearanceMaterial)
        End If

        Return CloneMaterial(baseMaterial)
    End Function

    ''' <summary>
    ''' Each face with a resolvable appearance casts one vote under its BuildMaterialKey, and faces
    ''' with equal keys share one entry. The highest count wins, and priority breaks ties. Example:
    ''' four faces red and two textured wood gives red, whatever wood's priority.
    ''' </summary>
    Private Function TryGetDominantFaceAppearanceMaterialForBody(swBody As Body2, swModel As ModelDoc2, lookup As EntityAppearanceLookup) As MaterialDescriptor
        If swBody Is Nothing OrElse lookup Is Nothing Then Return Nothing
        ' With no face entries and no face materials in the lookup, no face can resolve an
        ' appearance, so the face walk is skipped.
        If lookup.FaceEntries.Count = 0 AndAlso lookup.FaceMaterials.Count = 0 Then Return Nothing

        Dim votes As New Dictionary(Of String, MaterialVote)(StringComparer.Ordinal)
        Dim swFace As Face2 = Nothing

        Try
            swFace = DirectCast(swBody.GetFirstFace(), Face2)
        Catch
            Return Nothing
        End Try

        Do While swFace IsNot Nothing
            PumpUiDuringGlbExport(False)
            ' A face whose lookup throws is skipped silently. A failure to advance to the next
            ' face ends the walk and keeps the votes gathered so far.
            Try
                Dim faceMaterial As MaterialDescriptor = TryGetEntityAppearanceMaterial(swModel, swFace, lookup)
                If faceMaterial IsNot Nothing Then
                    Dim voteKey As String = BuildMaterialKey(faceMaterial)
                    Dim vote As MaterialVote = Nothing
                    If Not votes.TryGetValue(voteKey, vote) Then
                        vote = New MaterialVote() With {
                            .Material = CloneMaterial(faceMaterial),
                            .Priority = GetMaterialAppearancePriority(faceMaterial)
                        }
                        votes(voteKey) = vote
                    End If
                    vote.Count += 1
                End If
            Catch
            End Try

            Try
                swFace = DirectCast(swFace.GetNextFace(), Face2)
            Catch
                Exit Do
            End Try
        Loop

        If votes.Count = 0 Then Return Nothing

        Dim dominantVote As MaterialVote = votes.Values.OrderByDescending(Function(item) item.Count).ThenByDescending(Function(item) item.Priority).FirstOrDefault()
        If dominantVote Is Nothing Then Return Nothing
        Return CloneMaterial(dominantVote.Material)
    End Function

    ''' <summary>
    ''' Candidate keys come from several name-like members, read through TryGetMemberValue and
    ''' TryInvokeMember. Nothing results are ignored by AddBodyMaterialLookupKey. Key order matters
    ''' because TryGetSafePartBodyMaterial stops at the first match.
    ''' </summary>
    Private Function GetBodyMaterialLookupKeys(swBody As Body2) As List(Of String)
        Dim keys As New List(Of String)()
        If swBody Is Nothing Then Return keys

        AddBodyMaterialLookupKey(keys, TryGetMemberValue(swBody, "Name"))
        AddBodyMaterialLookupKey(keys, TryGetMemberValue(swBody, "Name2"))
        AddBodyMaterialLookupKey(keys, TryInvokeMember(swBody, "GetName"))
        AddBodyMaterialLookupKey(keys, TryInvokeMember(swBody, "GetName2"))
        AddBodyMaterialLookupKey(keys, TryInvokeMember(swBody, "GetSelectionId"))

        Return keys
    End Function

    ''' <summary>
    ''' Adds the normalized key, then the part after the last slash, then the part before the first
    ''' @, skipping duplicates. Example: " Body\Cut1@Part " becomes "body/cut1@part", then the leaf
    ''' "cut1@part", then the prefix "body/cut1". The prefix is taken from the full key, not from
    ''' the leaf.
    ''' </summary>
    Private Sub AddBodyMaterialLookupKey(keys As List(Of String), rawValue As Object)
        If keys Is Nothing OrElse rawValue Is Nothing Then Return

        Dim rawText As String = Convert.ToString(rawValue, CultureInfo.InvariantCulture)
        Dim normalizedKey As String = NormalizeBodyMaterialLookupKey(rawText)
        If String.IsNullOrWhiteSpace(normalizedKey) OrElse keys.Contains(normalizedKey) Then Return

        keys.Add(normalizedKey)

        Dim lastSlashIndex As Integer = normalizedKey.LastIndexOf("/"c)
        ' A key ending in a slash yields no leaf, and an @ at index 0 yields no prefix.
        If lastSlashIndex >= 0 AndAlso lastSlashIndex < normalizedKey.Length - 1 Then
            Dim leaf As String = normalizedKey.Substring(lastSlashIndex + 1)
            If Not String.IsNullOrWhiteSpace(leaf) AndAlso Not keys.Contains(leaf) Then
                keys.Add(leaf)
            End If
        End If

        Dim atIndex As Integer = normalizedKey.IndexOf("@"c)
        If atIndex > 0 Then
            Dim prefix As String = normalizedKey.Substring(0, atIndex)
            If Not String.IsNullOrWhiteSpace(prefix) AndAlso Not keys.Contains(prefix) Then
                keys.Add(prefix)
            End If
        End If
    End Sub

    Private Function NormalizeBodyMaterialLookupKey(rawName As String) As String
        If String.IsNullOrWhiteSpace(rawName) Then Return ""
        ' Trimming, slash unification and invariant lowercasing make keys from different members
        ' and path styles compare equal.
        Return rawName.Trim().Replace("\"c, "/"c).ToLowerInvariant()
    End Function

    Private Function MaterialHasAnyTexture(material As MaterialDescriptor) As Boolean
        If material Is Nothing Then Return False
        Return Not String.IsNullOrWhiteSpace(material.BaseColorTexturePath) OrElse
               Not String.IsNullOrWhiteSpace(material.NormalTexturePath) OrElse
               Not String.IsNullOrWhiteSpace(material.MetallicRoughnessTexturePath)
    End Function

    ''' <summary>
    ''' Matches only the CreateSafeFallbackMaterialForUnstableComponent output for a flagged
    ''' component. It must be untextured, have that normalized name, and keep each colour channel
    ''' within 0.02 of the value set there.
    ''' </summary>
    Private Function IsGenericSafeFallbackMaterial(material As MaterialDescriptor, componentName As String) As Boolean
        If material Is Nothing OrElse Not ContieneTextoInestableApariencias(componentName) Then Return False
        If MaterialHasAnyTexture(material) Then Return False

        Return NormalizeMaterialIdentifier(material.Name) = "matterubber" AndAlso
               Math.Abs(material.R - 0.298039) <= 0.02 AndAlso
               Math.Abs(material.G - 0.298039) <= 0.02 AndAlso
               Math.Abs(material.B - 0.298039) <= 0.02
    End Function

    ''' <summary>
    ''' Decision order: a missing part-body material keeps the current one. A missing, white or
    ''' generic fallback current material takes the part material. A current direct colour override
    ''' is kept. A textured part material beats an untextured current one. Finally, a strictly
    ''' higher part priority wins. Unlike ChooseSafePartDocumentMaterial, a tie keeps the current
    ''' material.
    ''' </summary>
    Private Function ChooseSafeModeBodyMaterial(currentBodyMaterial As MaterialDescriptor, partBodyMaterial As MaterialDescriptor, componentName As String) As MaterialDescriptor
        If partBodyMaterial Is Nothing Then Return CloneMaterial(currentBodyMaterial)
        If currentBodyMaterial Is Nothing OrElse IsUninformativeWhiteMaterial(currentBodyMaterial) OrElse IsGenericSafeFallbackMaterial(currentBodyMaterial, componentName) Then
            Return CloneMaterial(partBodyMaterial)
        End If

        If currentBodyMaterial.HasDirectColorOverride AndAlso Not IsGenericSafeFallbackMaterial(currentBodyMaterial, componentName) Then
            Return CloneMaterial(currentBodyMaterial)
        End If

        If MaterialHasAnyTexture(partBodyMaterial) AndAlso Not MaterialHasAnyTexture(currentBodyMaterial) Then
            Return CloneMaterial(partBodyMaterial)
        End If

        If GetMaterialAppearancePriority(partBodyMaterial) > GetMaterialAppearancePriority(currentBodyMaterial) Then
            Return CloneMaterial(partBodyMaterial)
        End If

        Return CloneMaterial(currentBodyMaterial)
    End Function

    ''' <summary>
    ''' The "R" round-trip format gives distinct floats distinct text, so only bit-identical
    ''' positions and normals merge. A shared position with different normals stays as separate
    ''' vertices.
    ''' </summary>
    Private Function BuildVertexKey(x As Single, y As Single, z As Single, nx As Single, ny As Single, nz As Single) As String
        Return String.Format(CultureInfo.InvariantCulture,
                             "{0:R}|{1:R}|{2:R}|{3:R}|{4:R}|{5:R}",
                             x, y, z, nx, ny, nz)
    End Function

    Private Function GetOrAddPrimitiveVertex(primitive As PrimitiveMeshData, x As Single, y As Single, z As Single, nx As Single, ny As Single, nz As Single) As UInteger
        Dim vertexKey As String = BuildVertexKey(x, y, z, nx, ny, nz)
        Dim existingIndex As UInteger = 0
        If primitive.VertexLookup.TryGetValue(vertexKey, existingIndex) Then
            Return existingIndex
        End If

        ' Positions hold three floats per vertex, so the count divided by 3 is the next index.
        ' Normals and Texcoords are appended in step, so one index addresses all three lists.
        Dim newIndex As UInteger = CUInt(primitive.Vertices.Count \ 3)
        Dim texU As Single
        Dim texV As Single
        primitive.Vertices.Add(x)
        primitive.Vertices.Add(y)
        primitive.Vertices.Add(z)
        primitive.Normals.Add(nx)
        primitive.Normals.Add(ny)
        primitive.Normals.Add(nz)
        ComputeGeneratedTexcoord(primitive, x, y, z, nx, ny, nz, texU, texV)
        primitive.Texcoords.Add(texU)
        primitive.Texcoords.Add(texV)
        primitive.VertexLookup(vertexKey) = newIndex
        Return newIndex
    End Function

    ''' <summary>
    ''' Projects onto the plane of the normal's dominant axis. Ties favour Z, then Y. V is negated,
    ''' and scales are clamped to at least 0.000001 so zero or negative scales cannot divide by
    ''' zero. Example: normal (0.2, 0.9, 0.1), scale 0.5 and point (1, 2, 3) select the Y branch and
    ''' give u=2, v=-6.
    ''' </summary>
    Private Sub ComputeGeneratedTexcoord(primitive As PrimitiveMeshData, x As Single, y As Single, z As Single, nx As Single, ny As Single, nz As Single, ByRef u As Single, ByRef v As Single)
        Dim scaleU As Double = 1.0
        Dim scaleV As Double = 1.0
        If primitive IsNot Nothing AndAlso primitive.Material IsNot Nothing Then
            scaleU = Math.Max(0.000001, primitive.Material.TextureScaleU)
            scaleV = Math.Max(0.000001, primitive.Material.TextureScaleV)
        End If

        Dim absNx As Single = Math.Abs(nx)
        Dim absNy As Single = Math.Abs(ny)
        Dim absNz As Single = Math.Abs(nz)

        If absNz >= absNx AndAlso absNz >= absNy Then
            u = CSng(x / scaleU)
            v = CSng(-y / scaleV)
        ElseIf absNy >= absNx Then
            u = CSng(x / scaleU)
            v = CSng(-z / scaleV)
        Else
            u = CSng(y / scaleU)
            v = CSng(-z / scaleV)
        End If
    End Sub

    ''' <summary>
    ''' The component material is a CloneMaterial of the lookup's override when there is one,
    ''' otherwise it is built from compData.
    ''' </summary>
    Private Sub ProcessFaceByFace(swBody As Body2, compData As ComponentMeshData, Optional swModel As ModelDoc2 = Nothing, Optional appearanceLookup As EntityAppearanceLookup = Nothing, Optional safeMaterialOnly As Boolean = False, Optional resolveFaceMaterialProperties As Boolean = True, Optional bodyOrdinal As Integer = -1)
        Dim swFace As Face2 = DirectCast(swBody.GetFirstFace(), Face2)
        Dim hasComponentOverride As Boolean = appearanceLookup IsNot Nothing AndAlso appearanceLookup.ComponentMaterialOverride IsNot Nothing
        Dim overrideDominatesEntityMaterials As Boolean = hasComponentOverride AndAlso appearanceLookup.ComponentMaterialOverrideDominatesEntityMaterials
        Dim componentMaterial As MaterialDescriptor
        If hasComponentOverride Then
            componentMaterial = CloneMaterial(appearanceLookup.ComponentMaterialOverride)
        Else
            componentMaterial = CreateMaterialDescriptorFromComponent(compData)
        End If

        Dim bodyMaterial As MaterialDescriptor
        ' Safe mode resolves the body without letting exceptions escape, then compares it with the
        ' safe per-body tables in appearanceLookup through ChooseSafeModeBodyMaterial.
        If safeMaterialOnly Then
            bodyMaterial = ResolveSafeBodyMaterial(swBody, componentMaterial, compData.Name)
            bodyMaterial = ChooseSafeModeBodyMaterial(bodyMaterial, TryGetSafePartBodyMaterial(swBody, appearanceLookup, bodyOrdinal), compData.Name)
        ElseIf overrideDominatesEntityMaterials Then
            bodyMaterial = CloneMaterial(componentMaterial)
            Dim bodyAppearanceMaterial As MaterialDescriptor = TryGetEntityAppearanceMaterial(swModel, swBody, appearanceLookup)
            If bodyAppearanceMaterial IsNot Nothing Then
                bodyMaterial = CloneMaterial(bodyAppearanceMaterial)
            End If
        Else
            ' In the default mode, the body's entity material falls back to the component
            ' material. A non-dominating override is reconciled through
            ' ChooseMoreSpecificMaterial, and a body appearance replaces either result.
            bodyMaterial = ResolveEntityMaterial(swBody, componentMaterial)
            If hasComponentOverride Then
                bodyMaterial = ChooseMoreSpecificMaterial(componentMaterial, bodyMaterial)
            End If

            Dim bodyAppearanceMaterial As MaterialDescriptor = TryGetEntityAppearanceMaterial(swModel, swBody, appearanceLookup)
            If bodyAppearanceMaterial IsNot Nothing Then
                bodyMaterial = CloneMaterial(bodyAppearanceMaterial)
            End If
        End If

        Do While Not swFace Is Nothing
            PumpUiDuringGlbExport(False)

            Try
                Dim faceMaterial As MaterialDescriptor
                ' In safe mode every face takes the body material and no per-face lookups run.
                If safeMaterialOnly Then
                    faceMaterial = CloneMaterial(bodyMaterial)
                Else
                    ' A face appearance replaces the face material even when the override
                    ' dominates or face property resolution is turned off.
                    If overrideDominatesEntityMaterials OrElse Not resolveFaceMaterialProperties Then
                        faceMaterial = CloneMaterial(bodyMaterial)
                    Else
                        faceMaterial = ResolveEntityMaterial(swFace, bodyMaterial)
                    End If
                    Dim faceAppearanceMaterial As MaterialDescriptor = TryGetEntityAppearanceMaterial(swModel, swFace, appearanceLookup)
                    If faceAppearanceMaterial IsNot Nothing Then
                        faceMaterial = CloneMaterial(faceAppearanceMaterial)
                    End If
                End If
                ' Faces with equal materials share one primitive through GetOrCreatePrimitive, so
                ' a body can spread its triangles over several primitives.
                Dim primitive As PrimitiveMeshData = GetOrCreatePrimitive(compData, faceMaterial)

                ' The result is a flat array of nine floats per triangle: three vertices, each
                ' with x, y and z.
                Dim faceTriangles As Object = swFace.GetTessTriangles(True)

                ' Only Single arrays are meshed. DBNull and other types are logged and skipped,
                ' and Nothing is skipped without a message.
                If Not faceTriangles Is Nothing AndAlso faceTriangles IsNot System.DBNull.Value AndAlso TypeOf faceTriangles Is Single() Then
                    Dim triangles() As Single = CType(faceTriangles, Single())
                    ' The face advance is repeated here because Continue Do jumps past the advance
                    ' at the bottom of the loop.
                    If triangles.Length = 0 Then
                        swFace = DirectCast(swFace.GetNextFace(), Face2)
                        Continue Do
                    End If

                    ' The normalized face normal is the default for every vertex and is used when
                    ' the tessellation normals are missing or too short.
                    Dim faceSingleNormal As Double() = TryGetFaceNormal(swFace)
                    Dim faceNormalX As Single = CSng(faceSingleNormal(0))
                    Dim faceNormalY As Single = CSng(faceSingleNormal(1))
                    Dim faceNormalZ As Single = CSng(faceSingleNormal(2))
                    NormalizeNormalVector(faceNormalX, faceNormalY, faceNormalZ)

                    Dim faceTessNormals() As Single = TryGetFaceTessNormals(swFace, triangles.Length)
                    For i As Integer = 0 To triangles.Length - 1 Step 9
                        If i Mod (100 * 9) = 0 Then PumpUiDuringGlbExport(False)
                        Dim n1x As Single = faceNormalX
                        Dim n1y As Single = faceNormalY
                        Dim n1z As Single = faceNormalZ
                        Dim n2x As Single = faceNormalX
                        Dim n2y As Single = faceNormalY
                        Dim n2z As Single = faceNormalZ
                        Dim n3x As Single = faceNormalX
                        Dim n3y As Single = faceNormalY
                        Dim n3z As Single = faceNormalZ
                        ' The length is checked per triangle, so a short normals array gives
                        ' tessellation normals to the leading triangles and the face normal to the
                        ' rest.
                        If Not faceTessNormals Is Nothing AndAlso faceTessNormals.Length >= i + 9 Then
                            n1x = faceTessNormals(i)
                            n1y = faceTessNormals(i + 1)
                            n1z = faceTessNormals(i + 2)
                            n2x = faceTessNormals(i + 3)
                            n2y = faceTessNormals(i + 4)
                            n2z = faceTessNormals(i + 5)
                            n3x = faceTessNormals(i + 6)
                            n3y = faceTessNormals(i + 7)
                            n3z = faceTessNormals(i + 8)
                            NormalizeNormalVector(n1x, n1y, n1z)
                            NormalizeNormalVector(n2x, n2y, n2z)
                            NormalizeNormalVector(n3x, n3y, n3z)
                        End If

                        ' The three indices are added in tessellation order, which keeps the
                        ' triangle's winding.
                        primitive.Indices.Add(GetOrAddPrimitiveVertex(primitive, triangles(i), triangles(i + 1), triangles(i + 2), n1x, n1y, n1z))
                        primitive.Indices.Add(GetOrAddPrimitiveVertex(primitive, triangles(i + 3), triangles(i + 4), triangles(i + 5), n2x, n2y, n2z))
                        primitive.Indices.Add(GetOrAddPrimitiveVertex(primitive, triangles(i + 6), triangles(i + 7), triangles(i + 8), n3x, n3y, n3z))
                    Next
                ElseIf faceTriangles Is System.DBNull.Value Then
                    Debug.Print("Cara omitida: GetTessTriangles devolvió DBNull.")
                ElseIf Not faceTriangles Is Nothing Then
                    Debug.Print("Cara omitida: GetTessTriangles devolvió un tipo no soportado: " & faceTriangles.GetType().FullName)
                End If
            Catch ex As Exception
                Debug.Print($"Error procesando cara: {ex.Message}")
            End Try

            swFace = DirectCast(swFace.GetNextFace(), Face2)
        Loop
    End Sub

End Class
