' Resolves export appearance data (color, alpha, material name, entity-level overrides) for
' SolidWorks entities, components and root assemblies, returning MaterialDescriptor values or
' EntityAppearanceLookup tables. Entity material values are probed through several member names
' until one yields at least three doubles, and those values are then laid over a cloned fallback
' material. Render appearances are read for the model's display states first and then with no
' display states, and among competing appearances the one with the highest
' GetRenderAppearancePriority wins, with the first one seen kept on ties. Lookups from several
' sources are combined by MergeEntityAppearanceLookup in call order. Most SolidWorks calls sit
' inside Try blocks, so a failing call gives an empty lookup or Nothing instead of stopping the
' export.
Imports System
Imports System.IO
Imports System.Linq
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Web.Script.Serialization
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.Runtime.CompilerServices
Imports System.Math

Partial Public Class PRIVORIXExport

    ''' <summary>
    ''' Probes six access paths in a fixed order: two properties, then two methods with no
    ''' arguments, then the same two methods called with swThisConfiguration and Nothing. The first
    ''' result that converts to an array of at least three doubles is returned. Shorter arrays are
    ''' passed over because an RGB triple cannot be read from them. Returns Nothing for a Nothing
    ''' entity or when every path fails.
    ''' </summary>
    Private Function TryGetEntityMaterialPropertyValues(entity As Object) As Double()
        If entity Is Nothing Then Return Nothing

        Dim propertyValues = TryConvertToDoubleArray(TryGetMemberValue(entity, "MaterialPropertyValues"))
        If propertyValues IsNot Nothing AndAlso propertyValues.Length >= 3 Then Return propertyValues

        propertyValues = TryConvertToDoubleArray(TryGetMemberValue(entity, "MaterialPropertyValues2"))
        If propertyValues IsNot Nothing AndAlso propertyValues.Length >= 3 Then Return propertyValues

        propertyValues = TryConvertToDoubleArray(TryInvokeMember(entity, "GetMaterialPropertyValues"))
        If propertyValues IsNot Nothing AndAlso propertyValues.Length >= 3 Then Return propertyValues

        propertyValues = TryConvertToDoubleArray(TryInvokeMember(entity, "GetMaterialPropertyValues2"))
        If propertyValues IsNot Nothing AndAlso propertyValues.Length >= 3 Then Return propertyValues

        ' These calls repeat the two methods above with a configuration option and a Nothing
        ' argument, for members whose signature takes those parameters.
        propertyValues = TryConvertToDoubleArray(TryInvokeMember(entity, "GetMaterialPropertyValues",
                                                                  swInConfigurationOpts_e.swThisConfiguration,
                                                                  Nothing))
        If propertyValues IsNot Nothing AndAlso propertyValues.Length >= 3 Then Return propertyValues

        propertyValues = TryConvertToDoubleArray(TryInvokeMember(entity, "GetMaterialPropertyValues2",
                                                                  swInConfigurationOpts_e.swThisConfiguration,
                                                                  Nothing))
        If propertyValues IsNot Nothing AndAlso propertyValues.Length >= 3 Then Return propertyValues

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the result on a clone of the fallback. The entity's own material values replace its
    ''' color and alpha, and its material name replaces the name, unless the reset rule below
    ''' applies.
    ''' </summary>
    Private Function ResolveEntityMaterial(entity As Object, fallbackMaterial As MaterialDescriptor) As MaterialDescriptor
        Dim resolvedMaterial = CloneMaterial(fallbackMaterial)
        Dim hasDirectColorOverride As Boolean = resolvedMaterial IsNot Nothing AndAlso resolvedMaterial.HasDirectColorOverride
        resolvedMaterial.HasDirectNameOverride = False

        Dim materialName As String = TryResolveEntityMaterialName(entity)
        ' The reset rule applies when the fallback already carries a direct color override and the
        ' entity's material name is the default plastic. In that case the entity's default-plastic
        ' gray and its name are both ignored, so an inherited color is not hidden by the stock
        ' material.
        Dim forceResetToBaseColor As Boolean = hasDirectColorOverride AndAlso IsDefaultPlasticMaterialName(materialName)

        Dim materialPropertyValues = TryGetEntityMaterialPropertyValues(entity)

        If materialPropertyValues IsNot Nothing Then
            Dim directRed As Double = 0
            Dim directGreen As Double = 0
            Dim directBlue As Double = 0
            ' Starts at 1 (opaque) but is written to the material only when alpha extraction
            ' succeeds.
            Dim directAlpha As Double = 1

            If TryExtractNormalizedRgbFromMaterialProperties(materialPropertyValues, directRed, directGreen, directBlue) Then
                ' Example: the fallback has a direct red override and the entity reports the
                ' default plastic name with a gray that looks like the default plastic color. The
                ' gray is skipped and the red stays. A non-default color on the same entity would
                ' still replace the red.
                Dim ignoreDefaultPlasticGray As Boolean = forceResetToBaseColor AndAlso LooksLikeSolidWorksDefaultPlasticColor(directRed, directGreen, directBlue)
                If Not ignoreDefaultPlasticGray Then
                    resolvedMaterial.R = directRed
                    resolvedMaterial.G = directGreen
                    resolvedMaterial.B = directBlue
                    resolvedMaterial.HasCustomMaterial = True
                    resolvedMaterial.HasDirectColorOverride = True
                End If
            End If

            ' Alpha is applied whenever it can be extracted, even when the color above was
            ' ignored.
            If TryExtractAlphaFromMaterialProperties(materialPropertyValues, directAlpha) Then
                resolvedMaterial.Alpha = directAlpha
            End If
        End If

        ' Setting HasDirectNameOverride here, after it was cleared above, leaves it True only when
        ' this entity supplied a usable name.
        If Not String.IsNullOrWhiteSpace(materialName) AndAlso Not forceResetToBaseColor Then
            resolvedMaterial.Name = materialName
            resolvedMaterial.HasDirectNameOverride = True
        End If

        ' The P2M step runs with an empty second argument before name normalization.
        ' NormalizeMaterialName receives the descriptor itself, so it sees the color and
        ' properties as they stand at that point. The PBR values are applied last.
        ApplyP2mPropertiesToMaterial(resolvedMaterial, "")
        resolvedMaterial.Name = NormalizeMaterialName(resolvedMaterial.Name, resolvedMaterial)
        ApplyNativeLikePbr(resolvedMaterial)
        Return resolvedMaterial
    End Function

    ''' <summary>
    ''' Gives the component base defaults: the name "color" when the current name is blank or
    ''' generated, metallic 0 and roughness 0.2. It then applies model-level material values, and
    ''' uses document-level values only when the model-level call reports False.
    ''' </summary>
    Private Sub ApplyModelBaseMaterialToComponent(swModel As ModelDoc2, compData As ComponentMeshData)
        If compData Is Nothing Then Return

        If String.IsNullOrWhiteSpace(compData.MaterialName) OrElse IsGeneratedMaterialName(compData.MaterialName) Then
            compData.MaterialName = "color"
        End If

        compData.MaterialMetallic = 0R
        compData.MaterialRoughness = 0.2R

        Try
            Dim modelValues = TryGetModelMaterialPropertyValues(swModel)
            If Not ApplyMaterialPropertyValuesToComponent(compData, modelValues, True) Then
                ApplyMaterialPropertyValuesToComponent(compData, TryGetDocumentMaterialPropertyValues(swModel), False)
            End If
        Catch ex As Exception
            ' A failure here keeps the defaults set above. The component is still flagged as
            ' custom below.
            Debug.Print("Error leyendo material base del modelo: " & ex.Message)
        End Try

        ' Queda como color base; cuerpos/caras con apariencia propia lo reemplazan.
        compData.HasCustomMaterial = True
    End Sub

    ''' <summary>
    ''' Picks the best render appearance whose entity list contains a ModelDoc2 that is the same
    ''' object as swModel, according to IsSame returning 1. When swModel or swApp is Nothing, any
    ''' ModelDoc2 entity counts.
    ''' </summary>
    Private Function GetWholeDocumentRenderAppearance(swModel As ModelDoc2, appearances As Object) As RenderMaterial
        Dim arr = ConvertVariantArrayToObjectArray(appearances)
        Dim candidate As RenderMaterial = Nothing
        Dim candidatePriority As Integer = Integer.MinValue

        For Each item In arr
            Dim rm = TryCast(item, RenderMaterial)
            If rm Is Nothing Then Continue For

            Try
                Dim entities = ConvertVariantArrayToObjectArray(rm.GetEntities())
                For Each e As Object In entities
                    If e Is Nothing Then Continue For

                    If TypeOf e Is ModelDoc2 Then
                        ' If the IsSame comparison throws, the appearance is still accepted as a
                        ' candidate rather than dropped.
                        Try
                            If swModel Is Nothing OrElse swApp Is Nothing OrElse swApp.IsSame(e, swModel) = 1 Then
                                Dim priority = GetRenderAppearancePriority(rm)
                                ' The strict comparison keeps the earliest appearance on equal
                                ' priority. The Nothing check makes sure the first match is taken
                                ' even if its priority equals Integer.MinValue. An appearance
                                ' matched through several entities is simply re-evaluated with the
                                ' same priority.
                                If candidate Is Nothing OrElse priority > candidatePriority Then
                                    candidate = rm
                                    candidatePriority = priority
                                End If
                            End If
                        Catch
                            Dim priority = GetRenderAppearancePriority(rm)
                            If candidate Is Nothing OrElse priority > candidatePriority Then
                                candidate = rm
                                candidatePriority = priority
                            End If
                        End Try
                    End If
                Next
            Catch
            End Try
        Next

        Return candidate
    End Function

    ''' <summary>
    ''' Falls back to appearances attached to the assembly's root component when no whole-document
    ''' appearance exists. If the root component cannot be read, only appearances with no entities
    ''' can match.
    ''' </summary>
    Private Function GetWholeAssemblyRenderAppearance(swModel As ModelDoc2, appearances As Object) As RenderMaterial
        Dim earlyCandidate As RenderMaterial = GetWholeDocumentRenderAppearance(swModel, appearances)
        If earlyCandidate IsNot Nothing Then Return earlyCandidate

        Dim rootComponent As Component2 = Nothing
        Try
            Dim config As Configuration = swModel.ConfigurationManager.ActiveConfiguration
            If config IsNot Nothing Then
                rootComponent = config.GetRootComponent3(True)
            End If
        Catch
        End Try

        Dim candidate As RenderMaterial = Nothing
        Dim candidatePriority As Integer = Integer.MinValue

        For Each item In ConvertVariantArrayToObjectArray(appearances)
            Dim rm = TryCast(item, RenderMaterial)
            If rm Is Nothing Then Continue For

            Dim entities = Array.Empty(Of Object)()
            Try
                entities = ConvertVariantArrayToObjectArray(rm.GetEntities())
            Catch
            End Try

            ' An empty entity list counts as applying to the whole assembly. This includes the
            ' case where GetEntities threw and left entities as the empty array.
            Dim matchesRoot As Boolean = entities.Length = 0
            If Not matchesRoot AndAlso rootComponent IsNot Nothing Then
                For Each entity In entities
                    If TypeOf entity IsNot Component2 Then Continue For
                    Try
                        If swApp IsNot Nothing AndAlso swApp.IsSame(entity, rootComponent) = 1 Then
                            matchesRoot = True
                            Exit For
                        End If
                    Catch
                    End Try

                    ' This second test matches a Component2 whose path equals the assembly's path,
                    ' compared case-insensitively. It runs only when the IsSame test did not
                    ' already match.
                    Try
                        Dim entityComponent = CType(entity, Component2)
                        If String.Equals(entityComponent.GetPathName(), swModel.GetPathName(), StringComparison.OrdinalIgnoreCase) Then
                            matchesRoot = True
                            Exit For
                        End If
                    Catch
                    End Try
                Next
            End If

            If Not matchesRoot Then Continue For

            Dim priority = GetRenderAppearancePriority(rm)
            If candidate Is Nothing OrElse priority > candidatePriority Then
                candidate = rm
                candidatePriority = priority
            End If
        Next

        Return candidate
    End Function

    ''' <summary>
    ''' Acts only on direct color overrides. The brightness test uses the largest channel taken
    ''' before conversion to linear. Example: (0.12, 0.05, 0.10) has a maximum of 0.12, which is at
    ''' or below 0.15, so each converted channel is multiplied by 0.6 and clamped to 0–1. For (0.5,
    ''' 0.1, 0.1) the maximum is 0.5, so only the conversion is applied.
    ''' </summary>
    Private Sub CalibrateRootAssemblyAppearanceForNativeGlb(material As MaterialDescriptor)
        If material Is Nothing OrElse Not material.HasDirectColorOverride Then Return

        Dim maxRgb = Max(material.R, Max(material.G, material.B))
        material.R = ConvertSrgbChannelToLinear(material.R)
        material.G = ConvertSrgbChannelToLinear(material.G)
        material.B = ConvertSrgbChannelToLinear(material.B)

        If maxRgb <= 0.15R Then
            material.R = Clamp01(material.R * 0.6R)
            material.G = Clamp01(material.G * 0.6R)
            material.B = Clamp01(material.B * 0.6R)
        End If
    End Sub

    ''' <summary>
    ''' Returns a descriptor only for assembly documents. Appearances for the display states are
    ''' tried first; when none applies to the whole assembly and display states were found, the
    ''' appearances are read again without display states. Any exception gives Nothing, so callers
    ''' keep part-level appearances.
    ''' </summary>
    Private Function GetRootAssemblyAppearanceMaterial(swModel As ModelDoc2) As MaterialDescriptor
        Try
            If swModel Is Nothing OrElse swModel.GetType() <> CInt(swDocumentTypes_e.swDocASSEMBLY) Then
                Return Nothing
            End If

            Dim displayStateNames = GetDisplayStateNamesForModel(swModel)
            Dim appearances As Object = Nothing
            Try
                appearances = swModel.Extension.GetRenderMaterials2(1, displayStateNames)
            Catch
            End Try

            Dim rootAppearance = GetWholeAssemblyRenderAppearance(swModel, appearances)
            If rootAppearance Is Nothing AndAlso displayStateNames IsNot Nothing Then
                Try
                    appearances = swModel.Extension.GetRenderMaterials2(1, Nothing)
                    rootAppearance = GetWholeAssemblyRenderAppearance(swModel, appearances)
                Catch
                End Try
            End If

            If rootAppearance Is Nothing Then
                Debug.Print("[PRIVORIX APARIENCIAS] El ensamblaje raíz no tiene una apariencia global; se mantienen las apariencias de pieza.")
                Return Nothing
            End If

            ' A temporary mesh record named after the assembly file gives
            ' CreateMaterialDescriptorFromAppearance a name to work with. The calibration that
            ' follows changes the returned descriptor in place.
            Dim tempData As New ComponentMeshData() With {
                .Name = System.IO.Path.GetFileNameWithoutExtension(swModel.GetPathName())
            }
            Dim rootMaterial = CreateMaterialDescriptorFromAppearance(rootAppearance, tempData)
            CalibrateRootAssemblyAppearanceForNativeGlb(rootMaterial)
            If rootMaterial IsNot Nothing Then
                Debug.Print("[PRIVORIX APARIENCIAS] Apariencia raíz heredada: " & GetMaterialSignature(rootMaterial))
            End If
            Return rootMaterial
        Catch ex As Exception
            Debug.Print("[PRIVORIX APARIENCIAS] No se pudo leer la apariencia del ensamblaje raíz: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Merges the display-state appearances first and the default appearances second, both
    ''' appended. As a result, display-state entries come before default ones in the entry lists.
    ''' Each read is guarded separately, so one can fail while the other still contributes. The
    ''' result is never Nothing.
    ''' </summary>
    Private Function BuildEntityAppearanceLookup(swModel As ModelDoc2, compData As ComponentMeshData, Optional includeFacePersistReferences As Boolean = False) As EntityAppearanceLookup
        Try
            If swModel Is Nothing OrElse swModel.Extension Is Nothing Then Return New EntityAppearanceLookup()

            Dim displayStateNames = GetDisplayStateNamesForModel(swModel)
            Dim combinedLookup As New EntityAppearanceLookup()

            Try
                If displayStateNames IsNot Nothing Then
                    Dim appearances As Object = swModel.Extension.GetRenderMaterials2(1, displayStateNames)
                    MergeEntityAppearanceLookup(combinedLookup, BuildEntityAppearanceLookupFromAppearances(swModel, compData, appearances, compData.Name & " (display state)", Nothing, False, includeFacePersistReferences), False)
                End If
            Catch
            End Try

            Try
                Dim appearances As Object = swModel.Extension.GetRenderMaterials2(1, Nothing)
                MergeEntityAppearanceLookup(combinedLookup, BuildEntityAppearanceLookupFromAppearances(swModel, compData, appearances, compData.Name & " (default)", Nothing, False, includeFacePersistReferences), False)
            Catch
            End Try

            Return combinedLookup
        Catch ex As Exception
            Debug.Print("Error construyendo lookup de apariencias por entidad: " & ex.Message)
            Return New EntityAppearanceLookup()
        End Try
    End Function

    ''' <summary>
    ''' Combines the appearances read from the component instance with those read from the
    ''' component's own document. Both are resolved against contextModel, with swComp passed through
    ''' and face persist references always requested. Instance entries are merged first, so they
    ''' precede document entries.
    ''' </summary>
    Private Function BuildComponentAppearanceLookup(swComp As Component2, swCompModel As ModelDoc2, contextModel As ModelDoc2, compData As ComponentMeshData) As EntityAppearanceLookup
        Try
            If swComp Is Nothing OrElse swCompModel Is Nothing OrElse contextModel Is Nothing Then Return New EntityAppearanceLookup()

            Dim displayStateNames = GetDisplayStateNamesForModel(swCompModel)
            Dim combinedLookup As New EntityAppearanceLookup()

            Try
                Dim appearances As Object = swComp.GetRenderMaterials2(1, displayStateNames)
                MergeEntityAppearanceLookup(combinedLookup, BuildEntityAppearanceLookupFromAppearances(contextModel, compData, appearances, compData.Name & " (componente)", swComp, False, True), False)
            Catch
            End Try

            Try
                Dim appearances As Object = swCompModel.Extension.GetRenderMaterials2(1, Nothing)
                MergeEntityAppearanceLookup(combinedLookup, BuildEntityAppearanceLookupFromAppearances(contextModel, compData, appearances, compData.Name & " (documento)", swComp, False, True), False)
            Catch
            End Try

            If combinedLookup.BodyEntries.Count > 0 OrElse combinedLookup.FaceEntries.Count > 0 Then
                Debug.Print($"Lookup combinado de apariencias para {compData.Name}: cuerpos={combinedLookup.BodyEntries.Count}, caras={combinedLookup.FaceEntries.Count}")
            End If

            Return combinedLookup
        Catch ex As Exception
            Debug.Print("Error construyendo lookup de apariencias del componente: " & ex.Message)
            Return New EntityAppearanceLookup()
        End Try
    End Function

    ''' <summary>
    ''' Reads only the instance-level appearances, passing True and False where the component lookup
    ''' passes False and True. It then lets a material built from the component occurrence become
    ''' the component override, marked as dominating entity-level materials.
    ''' </summary>
    Private Function BuildAssemblyLevelComponentAppearanceLookup(swComp As Component2, swCompModel As ModelDoc2, contextModel As ModelDoc2, compData As ComponentMeshData) As EntityAppearanceLookup
        Try
            If swComp Is Nothing OrElse swCompModel Is Nothing OrElse contextModel Is Nothing Then Return New EntityAppearanceLookup()

            Dim displayStateNames = GetDisplayStateNamesForModel(swCompModel)
            Dim combinedLookup As New EntityAppearanceLookup()

            Try
                Dim appearances As Object = swComp.GetRenderMaterials2(1, displayStateNames)
                MergeEntityAppearanceLookup(combinedLookup, BuildEntityAppearanceLookupFromAppearances(contextModel, compData, appearances, compData.Name & " (nivel ensamblaje)", swComp, True, False), False)
            Catch ex As Exception
                Debug.Print("Error leyendo apariencias de instancia de ensamblaje: " & ex.Message)
            End Try

            Dim componentOccurrenceMaterial As MaterialDescriptor = Nothing
            ' The occurrence material is set after the merge, so it replaces any component
            ' override produced from the instance appearances.
            If TryCreateMaterialFromComponentOccurrence(swComp, compData, componentOccurrenceMaterial) Then
                combinedLookup.ComponentMaterialOverride = componentOccurrenceMaterial
                combinedLookup.ComponentMaterialOverrideDominatesEntityMaterials = True
            End If

            If combinedLookup.ComponentMaterialOverride IsNot Nothing OrElse combinedLookup.BodyEntries.Count > 0 OrElse combinedLookup.FaceEntries.Count > 0 Then
                Debug.Print($"Lookup de apariencias a nivel de ensamblaje para {compData.Name}: componente={combinedLookup.ComponentMaterialOverride IsNot Nothing}, cuerpos={combinedLookup.BodyEntries.Count}, caras={combinedLookup.FaceEntries.Count}")
            End If

            Return combinedLookup
        Catch ex As Exception
            Debug.Print("Error construyendo lookup de apariencias a nivel de ensamblaje: " & ex.Message)
            Return New EntityAppearanceLookup()
        End Try
    End Function

    ''' <summary>
    ''' Prefers the stored root-assembly context, then the active document. The fallback is used
    ''' only when there is no active document or reading it fails. An active document that is not a
    ''' ModelDoc2 gives Nothing, because TryCast returns Nothing in that case.
    ''' </summary>
    Private Function GetAppearanceContextModel(Optional fallbackModel As ModelDoc2 = Nothing) As ModelDoc2
        If ModeloContextoEnsamblajeRaiz IsNot Nothing Then Return ModeloContextoEnsamblajeRaiz

        Try
            If swApp IsNot Nothing AndAlso swApp.ActiveDoc IsNot Nothing Then
                Return TryCast(swApp.ActiveDoc, ModelDoc2)
            End If
        Catch
        End Try

        Return fallbackModel
    End Function

    ''' <summary>
    ''' Returns the occurrence material when one can be created. Otherwise it builds a lookup from
    ''' the instance appearances and returns a clone of that lookup's component override. The
    ''' component must have a loadable model document even for the occurrence path, since the method
    ''' returns Nothing before reaching it otherwise.
    ''' </summary>
    Private Function GetWholeComponentAssemblyAppearanceMaterial(swComp As Component2, contextModel As ModelDoc2) As MaterialDescriptor
        Try
            If swComp Is Nothing OrElse contextModel Is Nothing Then Return Nothing

            Dim modelDoc = CType(swComp.GetModelDoc2(), ModelDoc2)
            If modelDoc Is Nothing Then Return Nothing

            Dim tempData As New ComponentMeshData() With {.Name = swComp.Name2}

            Dim occMat As MaterialDescriptor = Nothing
            If TryCreateMaterialFromComponentOccurrence(swComp, tempData, occMat) Then
                Return occMat
            End If

            Dim displayStateNames = GetDisplayStateNamesForModel(modelDoc)
            Dim appearances As Object = swComp.GetRenderMaterials2(1, displayStateNames)
            Dim lookup = BuildEntityAppearanceLookupFromAppearances(contextModel, tempData, appearances, tempData.Name & " (herencia ensamblaje)", swComp, True, False)
            Return CloneMaterial(lookup.ComponentMaterialOverride)
        Catch ex As Exception
            Debug.Print("Error leyendo apariencia heredable de componente: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Merges source into target. A component override replaces the target's only when the source
    ''' has one, so the last non-null override merged wins. The dominance flag can be turned on here
    ''' but never cleared. Per-key materials go through StorePreferredEntityMaterial, and list
    ''' entries are copied with cloned materials.
    ''' </summary>
    Private Sub MergeEntityAppearanceLookup(target As EntityAppearanceLookup, source As EntityAppearanceLookup, Optional sourceHasPriority As Boolean = False)
        If target Is Nothing OrElse source Is Nothing Then Return

        If source.ComponentMaterialOverride IsNot Nothing Then
            target.ComponentMaterialOverride = CloneMaterial(source.ComponentMaterialOverride)
        End If
        If source.ComponentMaterialOverrideDominatesEntityMaterials Then
            target.ComponentMaterialOverrideDominatesEntityMaterials = True
        End If

        For Each entry In source.BodyMaterials
            StorePreferredEntityMaterial(target.BodyMaterials, entry.Key, entry.Value)
        Next

        For Each entry In source.FaceMaterials
            StorePreferredEntityMaterial(target.FaceMaterials, entry.Key, entry.Value)
        Next

        For Each sourceEntry In source.BodyEntries
            Dim copied As New EntityAppearanceEntry() With {
                .Entity = sourceEntry.Entity,
                .Material = CloneMaterial(sourceEntry.Material)
            }
            ' With priority, each entry is inserted at index 0 in turn, so the source entries end
            ' up in reverse order ahead of the target's. Example: source [A, B] merged into target
            ' [C] gives [B, A, C]. Without priority it gives [C, A, B].
            If sourceHasPriority Then
                target.BodyEntries.Insert(0, copied)
            Else
                target.BodyEntries.Add(copied)
            End If
        Next

        For Each sourceEntry In source.FaceEntries
            Dim copied As New EntityAppearanceEntry() With {
                .Entity = sourceEntry.Entity,
                .Material = CloneMaterial(sourceEntry.Material)
            }
            If sourceHasPriority Then
                target.FaceEntries.Insert(0, copied)
            Else
                target.FaceEntries.Add(copied)
            End If
        Next
    End Sub

End Class
