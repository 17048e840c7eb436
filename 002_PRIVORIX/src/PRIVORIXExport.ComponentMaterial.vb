' Both methods fill a ComponentMeshData with the name, color, alpha, metallic and roughness of a
' render appearance for export. ExtractComponentMaterial reads appearances only from the
' component's model document. ExtractComponentMaterialDirect first queries the Component2 instance
' with the model's display state names and falls back to the model document when those calls
' throw. Both pick color through the same priority chain, then read alpha and metallic, adjust
' metallic by keywords in the material name, apply P2m properties and set HasCustomMaterial. When
' no whole-body appearance is found, ApplyModelBaseMaterialToComponent supplies the values
' instead.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web.Script.Serialization

Partial Public Class PRIVORIXExport

    ''' <summary>
    ''' Reads appearances from the model document alone, so component-level overrides are not
    ''' consulted. The appearance count is taken first, and the list is fetched only when that count
    ''' is positive.
    ''' </summary>
    Private Sub ExtractComponentMaterial(swCompModel As ModelDoc2, compData As ComponentMeshData)

        Try
            ' Obtener el número de materiales
            Dim numMaterials As Integer = swCompModel.Extension.GetRenderMaterialsCount2(1, Nothing)

            Debug.Print($"Número de materiales encontrados en {compData.Name}: {numMaterials}")

            ' A count of zero skips the list entirely and falls back to the model's base material.
            If numMaterials > 0 Then
                ' Obtener la lista de materiales
                Dim renderMaterialsArray As Object = swCompModel.Extension.GetRenderMaterials2(1, Nothing)
                ' Length is checked on the converted array, while GetWholeDocumentRenderAppearance
                ' still receives the raw variant returned by the API.
                Dim objects As Object() = ConvertVariantArrayToObjectArray(renderMaterialsArray)

                If objects.Length > 0 Then
                    Dim wholeComponentMaterial = GetWholeDocumentRenderAppearance(swCompModel, renderMaterialsArray)

                    ' Nothing means no appearance covers the whole document, even though some
                    ' appearances exist, so the base material is used instead.
                    If wholeComponentMaterial IsNot Nothing Then
                        Dim compAppearance As RenderMaterial = wholeComponentMaterial

                        ' Obtener nombre del material
                        Try
                            ' Keeps only the file name without folder or extension, for example
                            ' "red plastic" for an appearance file named red plastic. A null
                            ' FileName yields null and falls into the fallback below.
                            compData.MaterialName = Path.GetFileNameWithoutExtension(compAppearance.FileName)
                            If String.IsNullOrEmpty(compData.MaterialName) Then
                                compData.MaterialName = "Material_" & compData.Name
                            End If
                            Debug.Print($"Nombre del material: {compData.MaterialName}")
                        Catch ex As Exception
                            ' Any failure reading the name still leaves a usable,
                            ' component-specific name, so the keyword checks below never see an
                            ' empty string.
                            compData.MaterialName = "Material_" & compData.Name
                            Debug.Print($"Error obteniendo nombre, usando: {compData.MaterialName}")
                        End Try

                        ' Obtener propiedades específicas del material (misma lógica que en modelo)
                        Try
                            ' Color priority is model material property values marked as direct
                            ' color, then the appearance's display color, then document material
                            ' property values. Each step runs only if the previous one reported
                            ' False. If all three fail, the RGB fields keep whatever they held
                            ' before.
                            If ApplyMaterialPropertyValuesToComponent(
                                compData,
                                TryGetModelMaterialPropertyValues(swCompModel),
                                markAsDirectColor:=True) Then
                                Debug.Print($"Colores RGB: {compData.MaterialR:F3}, {compData.MaterialG:F3}, {compData.MaterialB:F3}")
                                Debug.Print($"Alpha material: {compData.MaterialAlpha:F3}")
                            ElseIf ApplyAppearanceDisplayColorToComponent(compAppearance, compData) Then
                                Debug.Print($"Color de apariencia: {compData.MaterialR:F3}, {compData.MaterialG:F3}, {compData.MaterialB:F3}")
                            ElseIf ApplyMaterialPropertyValuesToComponent(
                                compData,
                                TryGetDocumentMaterialPropertyValues(swCompModel),
                                markAsDirectColor:=False) Then
                                Debug.Print($"Color fallback documento: {compData.MaterialR:F3}, {compData.MaterialG:F3}, {compData.MaterialB:F3}")
                            End If

                            ' 1.0 is only the default for the out argument. MaterialAlpha is
                            ' overwritten only when the appearance yields an alpha, so otherwise
                            ' the value set by the color chain stands.
                            Dim componentMaterialAlpha As Double = 1.0
                            If TryExtractAlphaFromAppearance(compAppearance, componentMaterialAlpha) Then
                                compData.MaterialAlpha = componentMaterialAlpha
                                Debug.Print($"Alpha appearance: {compData.MaterialAlpha:F3}")
                            End If

                            ' Obtener propiedades originales
                            compData.MaterialMetallic = compAppearance.MetallicScale
                            ' Roughness is copied unchanged; only metallic is adjusted by the name
                            ' checks below.
                            compData.MaterialRoughness = compAppearance.Roughness

                            Debug.Print($"Metallic original: {compData.MaterialMetallic:F3}, Roughness original: {compData.MaterialRoughness:F3}")

                            ' Aplicar ajustes basados en el tipo de material
                            If compData.MaterialName.ToLower().Contains("metal") OrElse
                           compData.MaterialName.ToLower().Contains("steel") OrElse
                           compData.MaterialName.ToLower().Contains("bronze") OrElse
                           compData.MaterialName.ToLower().Contains("iron") OrElse
                           compData.MaterialName.ToLower().Contains("alum") Then
                                ' Para metales, aumentar el metallic si es muy bajo
                                If compData.MaterialMetallic < 0.5 Then
                                    ' Checks are case-insensitive substrings tested in order, and
                                    ' the first match wins. For "Brushed Steel" with metallic 0.2,
                                    ' 0.2 < 0.5 gives 1.0, while 0.7 would stay 0.7. "alum" also
                                    ' matches names such as aluminum.
                                    compData.MaterialMetallic = 1.0 ' Valor más metálico por defecto
                                End If
                                ' A name containing both "metal" and "wood" is treated as metal,
                                ' because that branch is tested first.
                                Debug.Print($"Ajustado para metal - Metallic: {compData.MaterialMetallic}, Roughness: {compData.MaterialRoughness}")

                            ElseIf compData.MaterialName.ToLower().Contains("wood") OrElse
                                   compData.MaterialName.ToLower().Contains("cherry") Then
                                ' Para madera, establecer metallic a 0 (no metálico)
                                compData.MaterialMetallic = 0.0

                            ElseIf compData.MaterialName.ToLower().Contains("concrete") OrElse
                                   compData.MaterialName.ToLower().Contains("stone") OrElse
                                   compData.MaterialName.ToLower().Contains("wet") Then
                                ' Para concreto húmedo o piedra, establecer metallic a 0
                                compData.MaterialMetallic = 0.0

                            ElseIf compData.MaterialName.ToLower().Contains("glass") OrElse
                                   compData.MaterialName.ToLower().Contains("clear") Then
                                ' Para vidrio, establecer metallic bajo
                                compData.MaterialMetallic = 0.5

                            End If

                            ' Runs after the keyword adjustments and before the descriptor is
                            ' built, so the descriptor reflects anything it changes.
                            ApplyP2mPropertiesToComponent(compData, compAppearance.FileName)
                            Dim componentDescriptor As MaterialDescriptor = CreateMaterialDescriptorFromComponent(compData)
                            ' The last argument tags the caller, so the same hook can tell the two
                            ' extraction paths apart.
                            MaybeBreakOnTargetAppearance(
                                compAppearance,
                                compData,
                                componentDescriptor,
                                compAppearance.FileName,
                                "ExtractComponentMaterial")
                            ' Set only when every step in this Try completes. An exception above
                            ' leaves it False even if color or name were already written.
                            compData.HasCustomMaterial = True

                            Debug.Print($"Material personalizado establecido para {compData.Name}")

                        Catch ex As Exception
                            ' Fields written before the failure are kept, and no base material is
                            ' applied on this path.
                            Debug.Print("Error obteniendo propiedades específicas del material: " & ex.Message)
                        End Try
                    Else
                        ApplyModelBaseMaterialToComponent(swCompModel, compData)
                    End If
                Else
                    ' Unlike the zero-count case, nothing is applied to compData here.
                    Debug.Print("No se encontraron apariencias válidas")
                End If
            Else
                Debug.Print($"No se encontraron materiales para {compData.Name}")
                ApplyModelBaseMaterialToComponent(swCompModel, compData)
            End If

        Catch ex As Exception
            ' Catches failures from the count and list calls themselves; compData keeps whatever
            ' it held.
            Debug.Print("Error obteniendo material del componente: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Variant that prefers the component instance's display-state appearances over the document's.
    ''' It ends by applying the model base material whenever no custom material was set.
    ''' </summary>
    Private Sub ExtractComponentMaterialDirect(swComp As Component2, compData As ComponentMeshData)
        Try
            ' Obtener el modelo del componente
            Dim swCompModel As ModelDoc2 = swComp.GetModelDoc2()
            ' Without a model document nothing can be read, so compData is returned untouched and
            ' the final base-material check is skipped.
            If swCompModel Is Nothing Then
                Debug.Print($"No se pudo obtener el modelo para el componente {compData.Name}")
                Return
            End If

            ' Obtener los nombres de display states del modelo
            Dim displayStateNames = GetDisplayStateNamesForModel(swCompModel)

            ' Obtener materiales considerando display states (misma lógica que en modelo)
            Dim numMaterials As Integer = 0

            ' Intentar con el display state primero
            Try
                ' The component call uses the model's display state names. If it throws, the
                ' document-level count with no display state is used.
                numMaterials = swComp.GetRenderMaterialsCount2(1, displayStateNames)
            Catch
                ' Si falla, intentar sin display state
                numMaterials = swCompModel.Extension.GetRenderMaterialsCount2(1, Nothing)
            End Try

            If numMaterials > 0 Then
                ' The count and the list are fetched in separate Try blocks, so one may come from
                ' the component and the other from the document.
                Dim renderMaterialsArray As Object = Nothing

                ' Obtener la lista de materiales
                Try
                    renderMaterialsArray = swComp.GetRenderMaterials2(1, displayStateNames)
                Catch
                    ' Si falla, intentar sin display state
                    renderMaterialsArray = swCompModel.Extension.GetRenderMaterials2(1, Nothing)
                End Try

                Dim objects As Object() = ConvertVariantArrayToObjectArray(renderMaterialsArray)

                If objects.Length > 0 Then
                    ' A component-level appearance takes precedence. The document-wide search runs
                    ' only when none is returned.
                    Dim componentMaterial = GetWholeComponentRenderAppearance(swComp, swCompModel)
                    If componentMaterial Is Nothing Then
                        componentMaterial = GetWholeDocumentRenderAppearance(swCompModel, renderMaterialsArray)
                    End If

                    If componentMaterial IsNot Nothing Then
                        Dim compAppearance As RenderMaterial = componentMaterial

                        ' Obtener nombre del material (misma lógica)
                        Try
                            ' Same naming rule as ExtractComponentMaterial, without the debug
                            ' output.
                            compData.MaterialName = Path.GetFileNameWithoutExtension(compAppearance.FileName)
                            If String.IsNullOrEmpty(compData.MaterialName) Then
                                compData.MaterialName = "Material_" & compData.Name
                            End If
                        Catch ex As Exception
                            compData.MaterialName = "Material_" & compData.Name
                        End Try

                        ' Obtener propiedades específicas del material (misma lógica que en modelo)
                        Try
                            ' Same three-step color chain as in ExtractComponentMaterial, written
                            ' as nested negations. The result of the last step is not checked.
                            If Not ApplyMaterialPropertyValuesToComponent(
                                compData,
                                TryGetModelMaterialPropertyValues(swCompModel),
                                markAsDirectColor:=True) Then
                                If Not ApplyAppearanceDisplayColorToComponent(compAppearance, compData) Then
                                    ApplyMaterialPropertyValuesToComponent(
                                        compData,
                                        TryGetDocumentMaterialPropertyValues(swCompModel),
                                        markAsDirectColor:=False)
                                End If
                            End If

                            ' As in ExtractComponentMaterial, a failed alpha lookup leaves the
                            ' alpha from the color step in place.
                            Dim componentMaterialAlpha As Double = 1.0
                            If TryExtractAlphaFromAppearance(compAppearance, componentMaterialAlpha) Then
                                compData.MaterialAlpha = componentMaterialAlpha
                            End If

                            ' Obtener propiedades originales
                            compData.MaterialMetallic = compAppearance.MetallicScale
                            compData.MaterialRoughness = compAppearance.Roughness

                            ' Obtener el ID del material para debug
                            Dim materialId1 As Integer = 0
                            ' The material IDs are only logged; a failure here is caught locally
                            ' and does not abort the rest of the extraction.
                            Dim materialId2 As Integer = 0
                            Try
                                compAppearance.GetMaterialIds(materialId1, materialId2)
                                Debug.Print($"Material IDs para {compData.Name}: ID1={materialId1}, ID2={materialId2}")
                            Catch ex As Exception
                                Debug.Print($"No se pudieron obtener IDs del material para {compData.Name}")
                            End Try

                            ' Aplicar ajustes basados en el tipo de material (misma lógica que en modelo)
                            If compData.MaterialName.ToLower().Contains("metal") OrElse
                           compData.MaterialName.ToLower().Contains("steel") OrElse
                           compData.MaterialName.ToLower().Contains("bronze") OrElse
                           compData.MaterialName.ToLower().Contains("iron") OrElse
                           compData.MaterialName.ToLower().Contains("alum") Then
                                ' Same keyword table as ExtractComponentMaterial. Metallic below
                                ' 0.5 on a metal name is raised to 1.0.
                                If compData.MaterialMetallic < 0.5 Then
                                    compData.MaterialMetallic = 1.0
                                End If
                            ElseIf compData.MaterialName.ToLower().Contains("wood") OrElse
                               compData.MaterialName.ToLower().Contains("cherry") Then
                                ' Wood, stone, concrete and "wet" names force 0.0, while glass or
                                ' clear names force 0.5, whatever value the appearance had.
                                compData.MaterialMetallic = 0.0
                            ElseIf compData.MaterialName.ToLower().Contains("concrete") OrElse
                               compData.MaterialName.ToLower().Contains("stone") OrElse
                               compData.MaterialName.ToLower().Contains("wet") Then
                                compData.MaterialMetallic = 0.0
                            ElseIf compData.MaterialName.ToLower().Contains("glass") OrElse
                               compData.MaterialName.ToLower().Contains("clear") Then
                                compData.MaterialMetallic = 0.5
                            End If

                            ' Runs after the keyword adjustments, as in ExtractComponentMaterial,
                            ' before the descriptor is built.
                            ApplyP2mPropertiesToComponent(compData, compAppearance.FileName)
                            Dim directDescriptor As MaterialDescriptor = CreateMaterialDescriptorFromComponent(compData)
                            MaybeBreakOnTargetAppearance(
                                compAppearance,
                                compData,
                                directDescriptor,
                                compAppearance.FileName,
                                "ExtractComponentMaterialDirect")
                            ' Reached only when every step in this Try succeeds, which the check
                            ' after the branches relies on.
                            compData.HasCustomMaterial = True

                            Debug.Print($"Material del componente {compData.Name}: {compData.MaterialName}")
                            Debug.Print($"  RGB: {compData.MaterialR:F3}, {compData.MaterialG:F3}, {compData.MaterialB:F3}")
                            Debug.Print($"  Metallic: {compData.MaterialMetallic:F2}, Roughness: {compData.MaterialRoughness:F2}")

                        Catch ex As Exception
                            Debug.Print("Error obteniendo propiedades específicas del material: " & ex.Message)
                        End Try
                    Else
                        ApplyModelBaseMaterialToComponent(swCompModel, compData)
                    End If
                Else
                    Debug.Print($"No se encontraron apariencias para el componente {compData.Name}")
                End If
            Else
                Debug.Print($"No se encontraron materiales para el componente {compData.Name}")
                ' This path sets no custom material itself, so the final check below runs as well.
                ApplyModelBaseMaterialToComponent(swCompModel, compData)
            End If
            ' Covers every path that leaves HasCustomMaterial False. These include an empty
            ' converted array, a missing whole-body appearance and an exception inside the
            ' properties Try.
            If Not compData.HasCustomMaterial Then
                ApplyModelBaseMaterialToComponent(swCompModel, compData)
                Debug.Print($"Usando material por defecto para {compData.Name}")
            End If

        Catch ex As Exception
            Debug.Print("Error obteniendo material del componente: " & ex.Message)
            ' Si hay error, usar nombre genérico
            If String.IsNullOrEmpty(compData.MaterialName) Then
                ' Only an empty name is replaced, so a name read before the failure is kept. No
                ' base material is applied on this path.
                compData.MaterialName = "Error_" & compData.Name
            End If
        End Try
    End Sub

End Class
