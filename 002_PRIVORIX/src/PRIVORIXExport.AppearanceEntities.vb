' Converts SolidWorks appearances (RenderMaterial) into MaterialDescriptor values and indexes them
' by the faces and bodies they are applied to, so a face or body can later be mapped to its
' appearance. BuildEntityAppearanceLookupFromAppearances drives the flow. Each appearance is built
' by CreateMaterialDescriptorFromAppearance (colour, PBR values, then P2m file properties), and
' its entities are mapped into the component's context. Each entity is stored as a live entity
' entry and, when a persist reference is available, under a Base64 key.
' TryGetEntityAppearanceMaterial reads that lookup, first by live identity through swApp.IsSame
' and then by persist key, and returns clones. The other helpers handle variant-array conversion,
' a one-shot debug hook for one appearance file, and face normals.
Option Strict On
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports System.Linq
Imports System.IO
Imports System.Globalization
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Collections.Concurrent
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Partial Public Class PRIVORIXExport

    ''' <summary>
    ''' Builds one lookup from every RenderMaterial in the appearances variant; items of other types
    ''' are skipped. Each appearance's entities are added one by one, so an entity named by several
    ''' appearances gets several entries, and the readers settle between them by priority.
    ''' </summary>
    Private Function BuildEntityAppearanceLookupFromAppearances(swModel As ModelDoc2, compData As ComponentMeshData, appearances As Object, debugName As String, Optional swComp As Component2 = Nothing, Optional usarAparienciaComponenteComoBase As Boolean = False, Optional includeFacePersistReferences As Boolean = False) As EntityAppearanceLookup
        Dim lookup As New EntityAppearanceLookup()
        ' The API may hand back Nothing, a typed array or an Object(); all three are normalised
        ' here, and Nothing yields an empty lookup at once.
        Dim appearanceArray = ConvertVariantArrayToObjectArray(appearances)
        If appearanceArray.Length = 0 Then Return lookup

        For Each appearance In appearanceArray
            Dim swAppearance = TryCast(appearance, RenderMaterial)
            If swAppearance Is Nothing Then Continue For

            ' The descriptor is built once per appearance and shared by all its entities;
            ' AddAppearanceEntityToLookup clones it per entry so entries never share an instance.
            Dim appearanceMaterial = CreateMaterialDescriptorFromAppearance(swAppearance, compData)
            ' Starts empty so a failing GetEntities call leaves the appearance with no entities
            ' rather than aborting the whole loop.
            Dim appearanceEntities = Array.Empty(Of Object)()
            Try
                appearanceEntities = ConvertVariantArrayToObjectArray(CType(swAppearance, IRenderMaterial).GetEntities())
            Catch ex As Exception
                Debug.Print("No se pudieron resolver entidades de apariencia: " & ex.Message)
            End Try

            ' When several appearances target the component occurrence, each one overwrites the
            ' override, so the last matching appearance in the array wins.
            If usarAparienciaComponenteComoBase AndAlso AppearanceTargetsComponentOccurrence(appearanceEntities, swComp) Then
                lookup.ComponentMaterialOverride = CloneMaterial(appearanceMaterial)
                lookup.ComponentMaterialOverrideDominatesEntityMaterials = True
            End If

            ' Face persist keys are only computed when there are at most 128 appearances; above
            ' that, faces are indexed only by live entity, while bodies still always get keys.
            Dim shouldIncludeFacePersistReferences = includeFacePersistReferences AndAlso appearanceArray.Length <= 128

            For Each appearanceEntity In appearanceEntities
                AddAppearanceEntityToLookup(lookup, swModel, appearanceEntity, appearanceMaterial, swComp, shouldIncludeFacePersistReferences)
            Next
        Next

        ' Only logs when at least one face or body entry was recorded; a component-level override
        ' alone prints nothing.
        If lookup.BodyEntries.Count > 0 OrElse lookup.FaceEntries.Count > 0 Then
            Debug.Print($"Overrides de apariencia detectados en {debugName}: cuerpos={lookup.BodyEntries.Count}, caras={lookup.FaceEntries.Count}")
        End If

        Return lookup
    End Function

    ''' <summary>
    ''' An appearance counts as applied to the occurrence either when it lists no entities at all
    ''' (with a component given) or when one listed Component2 matches swComp.
    ''' </summary>
    Private Function AppearanceTargetsComponentOccurrence(entities As Object(), swComp As Component2) As Boolean
        If swComp Is Nothing Then Return False
        ' An empty entity list is taken as a component-wide appearance, so it returns True; with
        ' no swComp the earlier check already returned False.
        If entities Is Nothing OrElse entities.Length = 0 Then Return True

        For Each entity In entities
            If entity Is Nothing Then Continue For
            If TypeOf entity Is Component2 Then
                Try
                    ' First tries identity through swApp.IsSame, where a result of 1 counts as the
                    ' same object; any COM error falls through to the name comparison.
                    If swApp IsNot Nothing AndAlso swApp.IsSame(entity, swComp) = 1 Then Return True
                Catch
                End Try
                Try
                    Dim entityComponent = CType(entity, Component2)
                    ' Fallback match on Name2, ignoring case, for entities that IsSame does not
                    ' recognise as the same occurrence.
                    If String.Equals(entityComponent.Name2, swComp.Name2, StringComparison.OrdinalIgnoreCase) Then Return True
                Catch
                End Try
            End If
        Next

        Return False
    End Function


    ''' <summary>
    ''' Only Face2 and Body2 entities are recorded; any other entity type, or a null lookup, entity
    ''' or material, is ignored.
    ''' </summary>
    Private Sub AddAppearanceEntityToLookup(lookup As EntityAppearanceLookup, swModel As ModelDoc2, entity As Object, material As MaterialDescriptor, Optional swComp As Component2 = Nothing, Optional includeFacePersistReferences As Boolean = False)
        If lookup Is Nothing OrElse entity Is Nothing OrElse material Is Nothing Then Exit Sub

        ' Maps the entity into swComp's context so it can later be compared with faces and bodies
        ' read from that component; if no mapping is found the original entity is used.
        Dim entityToCompare = ConvertEntityToContext(swComp, entity)
        If entityToCompare Is Nothing Then entityToCompare = entity

        If TypeOf entityToCompare Is Face2 Then
            Dim faceMaterial = CloneMaterial(material)
            ' The live entity entry is always added; the persist-key copy below is optional and
            ' only set up when the caller allows it.
            lookup.FaceEntries.Add(New EntityAppearanceEntry() With {.Entity = entityToCompare, .Material = faceMaterial})
            If includeFacePersistReferences Then
                Dim persistReference = GetEntityPersistReferenceKey(swModel, entityToCompare)
                If Not String.IsNullOrWhiteSpace(persistReference) Then
                    ' Passes the shared material, not faceMaterial; StorePreferredEntityMaterial
                    ' makes its own clone if it keeps it.
                    StorePreferredEntityMaterial(lookup.FaceMaterials, persistReference, material)
                End If
            End If
        ElseIf TypeOf entityToCompare Is Body2 Then
            Dim bodyMaterial = CloneMaterial(material)
            lookup.BodyEntries.Add(New EntityAppearanceEntry() With {.Entity = entityToCompare, .Material = bodyMaterial})
            ' Body keys are stored whatever includeFacePersistReferences says, so bodies can still
            ' be found by key when live identity fails.
            Dim persistReference = GetEntityPersistReferenceKey(swModel, entityToCompare)
            If Not String.IsNullOrWhiteSpace(persistReference) Then
                StorePreferredEntityMaterial(lookup.BodyMaterials, persistReference, material)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps one material per key, replacing the stored one only when the new material has a
    ''' strictly higher appearance priority. On a tie the first stored material stays, e.g. two
    ''' appearances of equal priority on one body leave the earlier one in place.
    ''' </summary>
    Private Sub StorePreferredEntityMaterial(target As Dictionary(Of String, MaterialDescriptor), key As String, material As MaterialDescriptor)
        If target Is Nothing OrElse String.IsNullOrWhiteSpace(key) OrElse material Is Nothing Then Exit Sub

        Dim existing As MaterialDescriptor = Nothing
        If target.TryGetValue(key, existing) AndAlso
           GetMaterialAppearancePriority(existing) >= GetMaterialAppearancePriority(material) Then
            Exit Sub
        End If

        ' Stores a clone so later changes to the caller's shared descriptor do not reach the
        ' dictionary.
        target(key) = CloneMaterial(material)
    End Sub

    ''' <summary>
    ''' Tries two SolidWorks correspondence calls in order, swallowing their errors, and falls back
    ''' to the entity as given. With no component there is no context to convert into, so the entity
    ''' is returned unchanged.
    ''' </summary>
    Private Function ConvertEntityToContext(swComp As Component2, entity As Object) As Object
        If entity Is Nothing Then Return Nothing
        If swComp Is Nothing Then Return entity

        Try
            Dim correspondingByMethod = swComp.GetCorrespondingEntity(entity)
            If correspondingByMethod IsNot Nothing Then Return correspondingByMethod
        Catch
        End Try

        Try
            Dim corresponding = swComp.GetCorresponding(entity)
            If corresponding IsNot Nothing Then Return corresponding
        Catch
        End Try

        Return entity
    End Function

    ''' <summary>
    ''' Normalises COM variant results: Nothing becomes an empty array, an Object() is returned as
    ''' the same instance, and a scalar is wrapped in a one-element array.
    ''' </summary>
    Private Function ConvertVariantArrayToObjectArray(value As Object) As Object()
        If value Is Nothing Then Return Array.Empty(Of Object)()

        Dim objectArray = TryCast(value, Object())
        If objectArray IsNot Nothing Then Return objectArray

        Dim sourceArray = TryCast(value, Array)
        If sourceArray Is Nothing Then Return New Object() {value}

        ' Other one-dimensional arrays are copied element by element into a new Object(), e.g. an
        ' Integer() {3, 7} becomes an Object() holding the boxed values 3 and 7.
        Dim result(sourceArray.Length - 1) As Object
        For index As Integer = 0 To sourceArray.Length - 1
            result(index) = sourceArray.GetValue(index)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Starts from the component's own material with every override flag cleared, then layers
    ''' appearance data on top. Each read sits in its own Try so one failing property keeps the
    ''' values already set. The outer Catch returns whatever was built before an error in the later
    ''' steps.
    ''' </summary>
    Private Function CreateMaterialDescriptorFromAppearance(swAppearance As RenderMaterial, compData As ComponentMeshData) As MaterialDescriptor
        Dim material = CreateMaterialDescriptorFromComponent(compData)
        material.HasCustomMaterial = False
        material.HasDirectColorOverride = False
        material.HasDirectNameOverride = False

        If swAppearance Is Nothing Then Return material

        Try
            Dim appearanceFile = ""
            Try
                appearanceFile = CType(swAppearance, IRenderMaterial).FileName
            Catch
            End Try

            ' The appearance file name minus extension becomes the material name, e.g. chrome.p2m
            ' gives chrome; without a file an empty name turns into Appearance_ plus the component
            ' name.
            If Not String.IsNullOrWhiteSpace(appearanceFile) Then
                material.Name = Path.GetFileNameWithoutExtension(appearanceFile)
                material.HasDirectNameOverride = True
            ElseIf String.IsNullOrWhiteSpace(material.Name) Then
                material.Name = $"Appearance_{compData.Name}"
            End If

            Dim displayColor As Color
            Try
                ' Channels are scaled from bytes to 0..1, e.g. R=128 gives about 0.502. The
                ' primary, secondary and tertiary blocks below run only while HasCustomMaterial is
                ' still False, so the first source that succeeds sets the colour.
                If TryResolveAppearanceDisplayColor(swAppearance, displayColor) Then
                    material.R = Clamp01(displayColor.R / 255.0)
                    material.G = Clamp01(displayColor.G / 255.0)
                    material.B = Clamp01(displayColor.B / 255.0)
                    material.HasCustomMaterial = True
                    material.HasDirectColorOverride = True
                End If
            Catch
            End Try

            Try
                If Not material.HasCustomMaterial Then
                    ' PrimaryColor is an OLE colour integer; this block only runs if the display
                    ' colour could not be resolved. Secondary and tertiary are then reached only
                    ' when this read or conversion throws.
                    Dim oleColor = CType(swAppearance, IRenderMaterial).PrimaryColor
                    Dim primaryColor = ColorTranslator.FromOle(oleColor)
                    material.R = Clamp01(primaryColor.R / 255.0)
                    material.G = Clamp01(primaryColor.G / 255.0)
                    material.B = Clamp01(primaryColor.B / 255.0)
                    material.HasCustomMaterial = True
                    material.HasDirectColorOverride = True
                End If
            Catch
            End Try

            Try
                If Not material.HasCustomMaterial Then
                    Dim oleColor = CType(swAppearance, IRenderMaterial).SecondaryColor
                    Dim secondaryColor = ColorTranslator.FromOle(oleColor)
                    material.R = Clamp01(secondaryColor.R / 255.0)
                    material.G = Clamp01(secondaryColor.G / 255.0)
                    material.B = Clamp01(secondaryColor.B / 255.0)
                    material.HasCustomMaterial = True
                    material.HasDirectColorOverride = True
                End If
            Catch
            End Try

            Try
                If Not material.HasCustomMaterial Then
                    Dim oleColor = CType(swAppearance, IRenderMaterial).TertiaryColor
                    Dim tertiaryColor = ColorTranslator.FromOle(oleColor)
                    material.R = Clamp01(tertiaryColor.R / 255.0)
                    material.G = Clamp01(tertiaryColor.G / 255.0)
                    material.B = Clamp01(tertiaryColor.B / 255.0)
                    material.HasCustomMaterial = True
                    material.HasDirectColorOverride = True
                End If
            Catch
            End Try

            Try
                ' MetallicScale is clamped to 0..1 here but can still be replaced by
                ' ApplyP2mPropertiesToMaterial below.
                material.Metallic = Clamp01(CType(swAppearance, IRenderMaterial).MetallicScale)
            Catch
            End Try


            Try
                Dim alpha As Double = 1.0
                ' Alpha stays at the component value unless an alpha can be extracted from the
                ' appearance.
                If TryExtractAlphaFromAppearance(swAppearance, alpha) Then
                    material.Alpha = alpha
                End If
            Catch
            End Try

            Try
                material.Roughness = Clamp01(CType(swAppearance, IRenderMaterial).Roughness)
            Catch
            End Try

            ' Runs after the colour steps so HasDirectColorOverride can stop P2m base colours from
            ' replacing the appearance colour. Name normalisation follows because a P2m shader
            ' name may have replaced the name.
            ApplyP2mPropertiesToMaterial(material, appearanceFile)
            material.Name = NormalizeMaterialName(material.Name, material)
            ApplyNativeLikePbr(material)
            MaybeBreakOnTargetAppearance(swAppearance, compData, material, appearanceFile, "CreateMaterialDescriptorFromAppearance")

        Catch ex As Exception
            Debug.Print("Error creando material desde apariencia: " & ex.Message)
        End Try

        Return material
    End Function

    ''' <summary>
    ''' Debug hook that acts at most once per DebugBreakMaterialTriggered cycle, and only for the
    ''' appearance whose file name (with extension) equals DebugBreakMaterialFileName, ignoring
    ''' case. It gathers the colour as RGB, hex and HSL255 along with alpha, transparency,
    ''' translucency and the raw primary colour.
    ''' </summary>
    Private Sub MaybeBreakOnTargetAppearance(swAppearance As RenderMaterial, compData As ComponentMeshData, material As MaterialDescriptor, appearanceFile As String, sourceTag As String)
        If DebugBreakMaterialTriggered Then Exit Sub
        If String.IsNullOrWhiteSpace(appearanceFile) Then Exit Sub
        If Not String.Equals(Path.GetFileName(appearanceFile), DebugBreakMaterialFileName, StringComparison.OrdinalIgnoreCase) Then Exit Sub

        Dim debugColor = GetAppearanceDebugColor(swAppearance, material)
        Dim hsl = ConvertRgbToHsl255(debugColor)
        Dim msg = $"STOP DEBUG MATERIAL{vbCrLf}" &
                  $"Source: {sourceTag}{vbCrLf}" &
                  $"Component: {If(compData Is Nothing, "", compData.Name)}{vbCrLf}" &
                  $"MaterialName: {If(material Is Nothing, "", material.Name)}{vbCrLf}" &
                  $"AppearanceFile: {appearanceFile}{vbCrLf}" &
                  $"RGB: R={debugColor.R} G={debugColor.G} B={debugColor.B}{vbCrLf}" &
                  $"HEX: #{debugColor.R:X2}{debugColor.G:X2}{debugColor.B:X2}{vbCrLf}" &
                  $"HSL255: H={hsl.Item1} S={hsl.Item2} L={hsl.Item3}{vbCrLf}" &
                  $"Alpha: {(If(material Is Nothing, 1.0, material.Alpha)):F3}{vbCrLf}" &
                  $"Transparency: {TryGetAppearanceDouble(swAppearance, "Transparency"):F3}{vbCrLf}" &
                  $"Translucency: {TryGetAppearanceDouble(swAppearance, "Translucency"):F3}{vbCrLf}" &
                  $"PrimaryColor(OLE): {TryGetAppearancePrimaryColor(swAppearance)}"

        ' Setting the flag makes every later call leave at the first check.
        DebugBreakMaterialTriggered = True
    End Sub

    ''' <summary>
    ''' Prefers the appearance's primary colour; if that read fails it rebuilds a colour from the
    ''' descriptor. Without a descriptor it returns Gray.
    ''' </summary>
    Private Function GetAppearanceDebugColor(swAppearance As RenderMaterial, material As MaterialDescriptor) As Color
        Try
            Dim oleColor = CType(swAppearance, IRenderMaterial).PrimaryColor
            Return ColorTranslator.FromOle(oleColor)
        Catch
        End Try

        If material IsNot Nothing Then
            ' CInt rounds half to even, e.g. 0.5 * 255 = 127.5 becomes 128.
            Return Color.FromArgb(CInt(Clamp01(material.R) * 255.0),
                                  CInt(Clamp01(material.G) * 255.0),
                                  CInt(Clamp01(material.B) * 255.0))
        End If

        Return Color.Gray
    End Function

    ''' <summary>
    ''' Reads a numeric appearance property by name through TryGetMemberValue and converts it with
    ''' the invariant culture. A missing property, null value or failed conversion all give 0.0.
    ''' </summary>
    Private Function TryGetAppearanceDouble(swAppearance As RenderMaterial, propertyName As String) As Double
        If swAppearance Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then Return 0.0

        Try
            Dim raw = TryGetMemberValue(swAppearance, propertyName)
            If raw IsNot Nothing Then
                Return Convert.ToDouble(raw, CultureInfo.InvariantCulture)
            End If
        Catch
        End Try

        Return 0.0
    End Function

    ''' <summary>
    ''' Returns the raw OLE colour integer as invariant text, or n/a when the read throws.
    ''' </summary>
    Private Function TryGetAppearancePrimaryColor(swAppearance As RenderMaterial) As String
        Try
            Return CType(swAppearance, IRenderMaterial).PrimaryColor.ToString(CultureInfo.InvariantCulture)
        Catch
            Return "n/a"
        End Try
    End Function

    ''' <summary>
    ''' Standard RGB to HSL conversion with every component rescaled to 0..255. For example, pure
    ''' red gives H=0, S=255 and L=128 (0.5 * 255 rounded to even), while pure green has hue 120
    ''' degrees and so H=85.
    ''' </summary>
    Private Function ConvertRgbToHsl255(rgbColor As Color) As Tuple(Of Integer, Integer, Integer)
        Dim r = rgbColor.R / 255.0
        Dim g = rgbColor.G / 255.0
        Dim b = rgbColor.B / 255.0
        Dim max = Math.Max(r, Math.Max(g, b))
        Dim min = Math.Min(r, Math.Min(g, b))
        Dim delta = max - min

        Dim h As Double = 0.0
        Dim s As Double = 0.0
        Dim l As Double = (max + min) / 2.0

        ' A zero delta means a grey, where hue and saturation are left at 0 and only lightness is
        ' set.
        If delta > 0 Then
            If max = r Then
                ' VB Mod keeps the dividend's sign, so g below b gives a negative hue. For
                ' example, (255,0,128) gives about -30 degrees, which the next step lifts to about
                ' 330.
                h = 60.0 * (((g - b) / delta) Mod 6.0)
            ElseIf max = g Then
                h = 60.0 * (((b - r) / delta) + 2.0)
            Else
                h = 60.0 * (((r - g) / delta) + 4.0)
            End If
            If h < 0 Then h += 360.0

            ' Saturation divides by 1 - |2L - 1|, which is never zero here because a non-zero
            ' delta keeps L strictly between 0 and 1.
            s = delta / (1.0 - Math.Abs(2.0 * l - 1.0))
        End If

        Dim hue = CInt((h / 360.0) * 255.0)
        Dim saturation = CInt(s * 255.0)
        Dim lightness = CInt(l * 255.0)

        ' Clamping guards the byte range against rounding at the edges, for example a hue just
        ' under 360 degrees.
        hue = Math.Max(0, Math.Min(255, hue))
        saturation = Math.Max(0, Math.Min(255, saturation))
        lightness = Math.Max(0, Math.Min(255, lightness))

        Return Tuple.Create(hue, saturation, lightness)
    End Function

    ''' <summary>
    ''' Layers values parsed from the appearance's P2m file onto the material. With no parsed
    ''' properties only the known calibration is applied before returning. Otherwise the calibration
    ''' and the PBR adjustment run at the end, after all parsed fields are set.
    ''' </summary>
    Private Sub ApplyP2mPropertiesToMaterial(material As MaterialDescriptor, materialFilePath As String)
        If material Is Nothing Then Exit Sub

        ' A metal-looking file path marks the material as metal even when the file cannot be
        ' parsed.
        If IsMetalAppearancePath(materialFilePath) Then
            material.ForceMetalAppearance = True
        End If

        Dim p2mProps = TryParseP2mProperties(materialFilePath, material.Name)

        If p2mProps Is Nothing Then
            ApplyKnownMaterialCalibrationToMaterial(material, materialFilePath)
            Exit Sub
        End If

        If Not String.IsNullOrWhiteSpace(p2mProps.ShaderName) Then
            material.Name = p2mProps.ShaderName
        End If

        If p2mProps.IsMetalMaterial Then
            material.ForceMetalAppearance = True
            material.Metallic = 1.0
        End If

        If p2mProps.Roughness.HasValue Then
            material.Roughness = Clamp01(p2mProps.Roughness.Value)
        End If

        ' The base colour is taken only when all three channels are present, and it never replaces
        ' a colour read directly from the appearance. The material is still marked custom in
        ' either case.
        If p2mProps.BaseColorR.HasValue AndAlso p2mProps.BaseColorG.HasValue AndAlso p2mProps.BaseColorB.HasValue Then
            If Not material.HasDirectColorOverride Then
                material.R = Clamp01(p2mProps.BaseColorR.Value)
                material.G = Clamp01(p2mProps.BaseColorG.Value)
                material.B = Clamp01(p2mProps.BaseColorB.Value)
            End If
            material.HasCustomMaterial = True
        End If


        ' A placeholder checker texture is ignored and only logged, so it never becomes the base
        ' colour texture.
        If Not String.IsNullOrWhiteSpace(p2mProps.BaseColorTexturePath) AndAlso
           Not IsPlaceholderCheckerTexture(p2mProps.BaseColorTexturePath) Then
            material.BaseColorTexturePath = p2mProps.BaseColorTexturePath
            ' With a texture but no complete P2m base colour and no direct colour, the base colour
            ' is set to white (1,1,1).
            If Not material.HasDirectColorOverride AndAlso
               (Not p2mProps.BaseColorR.HasValue OrElse
                Not p2mProps.BaseColorG.HasValue OrElse
                Not p2mProps.BaseColorB.HasValue) Then
                material.R = 1.0
                material.G = 1.0
                material.B = 1.0
            End If
            material.HasCustomMaterial = True
        ElseIf Not String.IsNullOrWhiteSpace(p2mProps.BaseColorTexturePath) Then
            Debug.Print("Textura base checker placeholder ignorada en material: " & p2mProps.BaseColorTexturePath)
        End If

        If Not String.IsNullOrWhiteSpace(p2mProps.NormalTexturePath) Then
            material.NormalTexturePath = p2mProps.NormalTexturePath
        End If

        If Not String.IsNullOrWhiteSpace(p2mProps.MetallicRoughnessTexturePath) Then
            material.MetallicRoughnessTexturePath = p2mProps.MetallicRoughnessTexturePath
        End If

        ' Texture sizes only replace the UV scale when they are positive, so zero or negative
        ' widths and heights keep the earlier scale.
        If p2mProps.TextureWidth.HasValue AndAlso p2mProps.TextureWidth.Value > 0 Then
            material.TextureScaleU = p2mProps.TextureWidth.Value
        End If

        If p2mProps.TextureHeight.HasValue AndAlso p2mProps.TextureHeight.Value > 0 Then
            material.TextureScaleV = p2mProps.TextureHeight.Value
        End If

        If p2mProps.DoubleSided.HasValue Then
            material.DoubleSided = p2mProps.DoubleSided.Value
        End If

        ' Reflectivity, when present, becomes metallic. A non-metal without it drops to 0 and
        ' discards the MetallicScale value set earlier, while a metal keeps the 1.0 set above.
        If p2mProps.Reflectivity.HasValue Then
            material.Metallic = Clamp01(p2mProps.Reflectivity.Value)
        ElseIf Not p2mProps.IsMetalMaterial Then
            material.Metallic = 0.0
        End If

        ApplyKnownMaterialCalibrationToMaterial(material, materialFilePath)
        ApplyNativeLikePbr(material)
    End Sub


    ''' <summary>
    ''' Turns an entity's persist reference into a Base64 string usable as a dictionary key. Any
    ''' missing model, extension or entity, an empty reference, or an error gives an empty string,
    ''' which callers treat as no key.
    ''' </summary>
    Private Function GetEntityPersistReferenceKey(swModel As ModelDoc2, entity As Object) As String
        Try
            If swModel Is Nothing OrElse swModel.Extension Is Nothing OrElse entity Is Nothing Then Return ""

            Dim persistRef = swModel.Extension.GetPersistReference3(entity)
            Dim bytes = TryCast(persistRef, Byte())
            If bytes Is Nothing Then
                ' Some calls return a variant array of boxed numbers rather than Byte(), so each
                ' element is converted to a byte before encoding.
                Dim persistArray = ConvertVariantArrayToObjectArray(persistRef)
                If persistArray.Length > 0 Then
                    bytes = persistArray.Select(Function(item) Convert.ToByte(item, CultureInfo.InvariantCulture)).ToArray()
                End If
            End If

            If bytes Is Nothing OrElse bytes.Length = 0 Then Return ""
            Return Convert.ToBase64String(bytes)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Resolves the appearance material for a face or body. It tries live identity matching first
    ''' and falls back to the persist-key dictionaries. Both paths return clones, so callers may
    ''' change the result freely, and Nothing means no appearance applies.
    ''' </summary>
    Private Function TryGetEntityAppearanceMaterial(swModel As ModelDoc2, entity As Object, lookup As EntityAppearanceLookup) As MaterialDescriptor
        If entity Is Nothing OrElse lookup Is Nothing Then Return Nothing

        If TypeOf entity Is Face2 Then
            Dim faceMatch = TryMatchEntityAppearanceEntry(entity, lookup.FaceEntries)
            If faceMatch IsNot Nothing Then Return faceMatch

            ' Face keys are only looked up for at most 256 stored face materials; body keys have
            ' no such limit.
            If lookup.FaceMaterials.Count > 0 AndAlso lookup.FaceMaterials.Count <= 256 Then
                Dim faceKey = GetEntityPersistReferenceKey(swModel, entity)
                If Not String.IsNullOrWhiteSpace(faceKey) AndAlso lookup.FaceMaterials.ContainsKey(faceKey) Then
                    Return CloneMaterial(lookup.FaceMaterials(faceKey))
                End If
            End If

            Return Nothing
        ElseIf TypeOf entity Is Body2 Then
            Dim bodyMatch = TryMatchEntityAppearanceEntry(entity, lookup.BodyEntries)
            If bodyMatch IsNot Nothing Then Return bodyMatch

            If lookup.BodyMaterials.Count > 0 Then
                Dim bodyKey = GetEntityPersistReferenceKey(swModel, entity)
                If Not String.IsNullOrWhiteSpace(bodyKey) AndAlso lookup.BodyMaterials.ContainsKey(bodyKey) Then
                    Return CloneMaterial(lookup.BodyMaterials(bodyKey))
                End If
            End If
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Linear scan comparing each entry with swApp.IsSame, skipped entirely above 256 entries or
    ''' without swApp. Among matches the highest priority wins. Because the comparison is strict,
    ''' the earliest entry wins a tie.
    ''' </summary>
    Private Function TryMatchEntityAppearanceEntry(entity As Object, entries As List(Of EntityAppearanceEntry)) As MaterialDescriptor
        If entity Is Nothing OrElse entries Is Nothing OrElse entries.Count = 0 OrElse swApp Is Nothing Then Return Nothing
        If entries.Count > 256 Then Return Nothing

        Dim bestMaterial As MaterialDescriptor = Nothing
        Dim bestPriority As Integer = Integer.MinValue

        For Each entry In entries
            If entry Is Nothing OrElse entry.Entity Is Nothing OrElse entry.Material Is Nothing Then Continue For
            Try
                If swApp.IsSame(entry.Entity, entity) = 1 Then
                    Dim priority = GetMaterialAppearancePriority(entry.Material)
                    If bestMaterial Is Nothing OrElse priority > bestPriority Then
                        bestMaterial = CloneMaterial(entry.Material)
                        bestPriority = priority
                    End If
                End If
            Catch
            End Try
        Next

        Return bestMaterial
    End Function

    ''' <summary>
    ''' Accepts only finite values within the 0..1 channel range.
    ''' </summary>
    Private Function IsValidColorValue(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value) AndAlso value >= 0.0 AndAlso value <= 1.0
    End Function

    ''' <summary>
    ''' Same check for byte-scaled channels, 0..255 inclusive.
    ''' </summary>
    Private Function IsValidByteColorValue(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value) AndAlso value >= 0.0 AndAlso value <= 255.0
    End Function

    ''' <summary>
    ''' Returns the face's Normal array when it holds at least three values. Otherwise, or on error,
    ''' it returns the +Y unit vector (0,1,0).
    ''' </summary>
    Private Function TryGetFaceNormal(swFace As Face2) As Double()
        Try
            Dim normal = TryCast(CType(swFace, IFace2).Normal, Double())
            If normal IsNot Nothing AndAlso normal.Length >= 3 Then
                Return normal
            End If
        Catch
        End Try

        Return New Double() {0.0, 1.0, 0.0}
    End Function

    ''' <summary>
    ''' Returns tessellation normals only when there are at least expectedValueCount values, e.g. 36
    ''' for 12 vertices with three components each. Otherwise it returns Nothing, so the caller must
    ''' handle a missing array.
    ''' </summary>
    Private Function TryGetFaceTessNormals(swFace As Face2, expectedValueCount As Integer) As Single()
        If swFace Is Nothing OrElse expectedValueCount <= 0 Then Return Nothing

        Try
            Dim normals = TryConvertToSingleArray(CType(swFace, IFace2).GetTessNorms())
            If normals IsNot Nothing AndAlso normals.Length >= expectedValueCount Then
                Return normals
            End If
        Catch
        End Try

        Return Nothing
    End Function


    Private Sub NormalizeNormalVector(ByRef nx As Single, ByRef ny As Single, ByRef nz As Single)
        ' The length is computed in Double to limit Single rounding, e.g. (3,0,4) has length 5 and
        ' normalises to (0.6,0,0.8).
        Dim normalLength = Math.Sqrt(CDbl(nx) * CDbl(nx) + CDbl(ny) * CDbl(ny) + CDbl(nz) * CDbl(nz))
        ' Zero, near-zero, NaN or infinite lengths cannot be normalised, so the vector falls back
        ' to +Y, matching the default in TryGetFaceNormal.
        If Double.IsNaN(normalLength) OrElse Double.IsInfinity(normalLength) OrElse normalLength <= 0.0000001 Then
            nx = 0.0F
            ny = 1.0F
            nz = 0.0F
        Else
            nx = CSng(nx / normalLength)
            ny = CSng(ny / normalLength)
            nz = CSng(nz / normalLength)
        End If
    End Sub

End Class
