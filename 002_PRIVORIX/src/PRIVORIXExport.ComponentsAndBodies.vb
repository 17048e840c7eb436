' Turns a SolidWorks component tree into a flat list of scene nodes and a separate list of unique
' meshes, each node holding a 4x4 transform, child node positions and an optional mesh position.
' ProcessComponentHierarchically recurses through subassemblies and sends each new part geometry
' to ProcessComponent. ProcessComponent collects the part's bodies with GetBodiesForComponent,
' picks an appearance lookup, and hands the bodies to ProcessBodies one by one. The node list, the
' mesh list, the key-to-mesh map and the occurrence context are shared by the whole walk. A
' failing component rolls all four back to how they were before it started. The remaining helpers
' decide when the reduced "safe" appearance path is used and when per-face material properties are
' resolved.
Imports System.Runtime.InteropServices
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.Linq
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization

Partial Public Class PRIVORIXExport

    ''' <summary>
    ''' Adds the node for swComp to nodes, and for a subassembly its whole subtree, registering any
    ''' new mesh in uniqueComponents and componentMap. It returns the list position of the new node,
    ''' or -1 when the occurrence is skipped as a duplicate or processing failed. nodeIndex is only
    ''' written here. Every path except the duplicate skip leaves it equal to nodes.Count, so the
    ''' caller can follow the list length through ByRef.
    ''' </summary>
    Private Function ProcessComponentHierarchically(swComp As SolidWorks.Interop.sldworks.Component2,
                                                    ByRef nodes As List(Of HierarchicalNode),
                                                    ByRef uniqueComponents As List(Of UniqueComponent),
                                                    ByRef componentMap As Dictionary(Of String, UniqueComponent),
                                                    ByRef nodeIndex As Integer,
                                                    Optional ByVal inheritedAssemblyMaterial As MaterialDescriptor = Nothing,
                                                    Optional ByVal occurrenceContext As OccurrenceDeduplicationContext = Nothing) As Integer

        ' currentIndex stays -1 until the duplicate check passes, so an early exception still
        ' returns -1 from the Catch block.
        Dim currentIndex As Integer = -1
        ' These counts mark where this call's additions begin. The Catch block truncates both
        ' lists back to them, which also drops everything added by nested calls for descendants.
        Dim nodesCountBeforeProcessing As Integer = nodes.Count
        Dim uniquesCountBeforeProcessing As Integer = uniqueComponents.Count
        Dim occurrenceKey As String = ""

        Try
            PumpUiDuringGlbExport(False)

            ' The check runs before anything is added, so a skipped duplicate leaves the lists
            ' untouched. It also fills occurrenceKey, which is stored on the node and used to look
            ' up alternate representations.
            If ShouldSkipDuplicateComponentOccurrence(swComp, occurrenceContext, occurrenceKey) Then
                Return -1
            End If

            ' 1. Obtener datos del componente actual
            Dim swCompName As String = swComp.Name2
            ' The node is always added at this position. Parts and empty assemblies add nothing in
            ' between, and a subassembly adds its own node before recursing, so Index matches the
            ' real list position.
            currentIndex = nodes.Count

            Debug.Print($"Procesando componente: {swCompName} en índice {currentIndex}")

            ' 2. Crear nodo para el componente actual
            Dim currentNode As New HierarchicalNode()
            currentNode.Index = currentIndex
            currentNode.Name = swCompName
            currentNode.OccurrenceKey = occurrenceKey


            ' 3. Extraer transformación del componente
            Dim swCompTransform As MathTransform = ObtenerTransformacionNodoParaExportacion(swComp, currentIndex)
            If swCompTransform IsNot Nothing Then
                Dim transformArray As Object = swCompTransform.ArrayData
                If transformArray IsNot Nothing Then
                    Dim transformValues As Double() = CType(transformArray, Double())
                    ' ArrayData values 0 to 8 fill the upper 3x3 block in groups of three, each
                    ' padded with a 0. Values 9 to 11 become entries 12 to 14 followed by 1, the
                    ' translation slot of a column-major 4x4 matrix. Anything past index 11 is not
                    ' read. For example, a translation of (0.1, 0, 0.25) ends up at entries 12, 13
                    ' and 14. When no transform is available, the node keeps whatever Transform a
                    ' new HierarchicalNode has.
                    currentNode.Transform = New List(Of Single) From {
                                    CType(transformValues(0), Single), CType(transformValues(1), Single), CType(transformValues(2), Single), 0,
                                    CType(transformValues(3), Single), CType(transformValues(4), Single), CType(transformValues(5), Single), 0,
                                    CType(transformValues(6), Single), CType(transformValues(7), Single), CType(transformValues(8), Single), 0,
                                    CType(transformValues(9), Single), CType(transformValues(10), Single), CType(transformValues(11), Single), 1
                                }
                End If
            End If

            ' 4. Determinar tipo de componente
            Dim swCompModel As ModelDoc2 = swComp.GetModelDoc2

            ' A component whose model cannot be loaded (GetModelDoc2 returns Nothing) falls
            ' through to the last branch and becomes an empty node with no mesh and no children.
            If swCompModel IsNot Nothing AndAlso swCompModel.GetType() = swDocumentTypes_e.swDocASSEMBLY Then
                currentNode.IsAssembly = True
                Debug.Print($"  -> Es subensamblaje: {swCompName}")

                Dim swChildren As Object = Nothing
                ' An inherited material is passed down unchanged, so the outermost assembly that
                ' has a whole-component appearance decides the material for its entire subtree.
                ' This subassembly's own appearance is read only when nothing was inherited and
                ' assembly-level textures are on.
                Dim inheritedMaterialForChildren As MaterialDescriptor = CloneMaterial(inheritedAssemblyMaterial)
                If UsarTexturasNivelEnsamblaje AndAlso inheritedMaterialForChildren Is Nothing Then
                    Dim assemblyMaterial As MaterialDescriptor = GetWholeComponentAssemblyAppearanceMaterial(swComp, GetAppearanceContextModel(swCompModel))
                    If assemblyMaterial IsNot Nothing Then
                        inheritedMaterialForChildren = assemblyMaterial
                    End If
                End If

                ' The occurrence key and context are passed along so children can be merged across
                ' alternate representations of this occurrence.
                swChildren = GetMergedComponentChildrenSafe(swComp, occurrenceKey, occurrenceContext)
                If swChildren IsNot Nothing Then
                    Debug.Print($"  -> Encontrados {CType(swChildren, Object()).Length} subcomponentes")

                    ' The parent must be added before its children are processed. Otherwise the
                    ' children would take the position held in currentIndex and the parent's Index
                    ' would no longer match its place in the list.
                    nodes.Add(currentNode)
                    nodeIndex = nodes.Count

                    For Each swChild As SolidWorks.Interop.sldworks.Component2 In CType(swChildren, Object())
                        PumpUiDuringGlbExport(False)
                        ' Suppressed children get no node at all and do not appear in Children.
                        If Not swChild.IsSuppressed() Then
                            Debug.Print($"    -> Procesando hijo: {swChild.Name2}")

                            Dim childIndex As Integer = ProcessComponentHierarchically(swChild,
                                                                       nodes,
                                                                       uniqueComponents,
                                                                       componentMap,
                                                                       nodeIndex,
                                                                       inheritedMaterialForChildren,
                                                                       occurrenceContext)

                            ' A child that was skipped or rolled back returns -1 and is not
                            ' linked. Siblings processed earlier stay in the tree.
                            If childIndex >= 0 Then
                                currentNode.Children.Add(childIndex)
                                Debug.Print($"    -> Agregado hijo {swChild.Name2} con índice {childIndex}")
                                nodeIndex = nodes.Count
                            End If
                        End If
                    Next

                    Debug.Print($"  -> Subensamblaje {swCompName} tiene children: [{String.Join(", ", currentNode.Children)}]")
                Else
                    Debug.Print($"  -> Subensamblaje {swCompName} no tiene componentes")
                    nodes.Add(currentNode)
                    nodeIndex = nodes.Count
                End If
            ElseIf swCompModel IsNot Nothing AndAlso swCompModel.GetType() = swDocumentTypes_e.swDocPART Then
                Debug.Print($"  -> Es pieza: {swCompName}")

                ' Two keys are tried in order. The reuse key takes the inherited material into
                ' account and may be blank; the geometry key is always used as the second lookup.
                ' A hit on either one shares the existing mesh instead of tessellating the part
                ' again.
                Dim reuseKey As String = GetComponentReuseKey(swComp, inheritedAssemblyMaterial)
                Dim compGeometryKey As String = GetComponentGeometryKey(swComp)
                Dim uniqueIndex As UniqueComponent = Nothing

                If Not String.IsNullOrWhiteSpace(reuseKey) AndAlso componentMap.ContainsKey(reuseKey) Then
                    uniqueIndex = componentMap(reuseKey)
                    Debug.Print($"  -> Reutilizando mesh {uniqueIndex.MeshIndex} por clave segura para {swCompName}")
                ElseIf componentMap.ContainsKey(compGeometryKey) Then
                    uniqueIndex = componentMap(compGeometryKey)
                    Debug.Print($"  -> Reutilizando mesh {uniqueIndex.MeshIndex} para {swCompName}")
                Else
                    Dim componentData As ComponentMeshData = ProcessComponent(swComp, inheritedAssemblyMaterial)

                    ' When this occurrence yields no geometry, other components recorded under the
                    ' same occurrence key are tried in turn. The first one that produces data
                    ' supplies the mesh for this node.
                    If componentData Is Nothing AndAlso occurrenceContext IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(occurrenceKey) Then
                        Dim alternateRepresentations As List(Of Component2) = Nothing
                        If occurrenceContext.RepresentationsByKey.TryGetValue(occurrenceKey, alternateRepresentations) Then
                            For Each alternateComponent As Component2 In alternateRepresentations
                                ' The same object was just tried, so the comparison is by
                                ' reference, not by name.
                                If ReferenceEquals(alternateComponent, swComp) Then Continue For

                                Debug.Print($"  -> Reintentando geometría desde representación alternativa: {alternateComponent.Name2}")
                                componentData = ProcessComponent(alternateComponent, inheritedAssemblyMaterial)
                                If componentData IsNot Nothing Then Exit For
                            Next
                        End If
                    End If

                    If componentData IsNot Nothing Then
                        uniqueIndex = New UniqueComponent()
                        uniqueIndex.Name = swCompName
                        uniqueIndex.ComponentData = componentData
                        ' MeshIndex is set to the count before Add, so it equals the mesh's
                        ' position in uniqueComponents. With two meshes already present, the new
                        ' one gets MeshIndex 2 and is stored at position 2.
                        uniqueIndex.MeshIndex = uniqueComponents.Count
                        uniqueIndex.FirstOccurrence = swComp

                        uniqueComponents.Add(uniqueIndex)
                        ' Registering under both keys lets later occurrences hit either the
                        ' geometry key or the material-aware reuse key.
                        componentMap(compGeometryKey) = uniqueIndex
                        If Not String.IsNullOrWhiteSpace(reuseKey) Then
                            componentMap(reuseKey) = uniqueIndex
                        End If
                    Else
                        Debug.Print($"  -> Sin mesh exportable para {swCompName}")
                    End If
                End If

                ' A part without exportable geometry still gets a node. It keeps its transform and
                ' name but carries no mesh reference.
                If uniqueIndex IsNot Nothing Then
                    currentNode.MeshIndex = uniqueIndex.MeshIndex
                    currentNode.ComponentData = uniqueIndex.ComponentData
                    Debug.Print($"  -> Pieza {swCompName} asignada a mesh {currentNode.MeshIndex}")
                End If

                nodes.Add(currentNode)
                nodeIndex = nodes.Count
            Else
                Debug.Print($"  -> Componente desconocido: {swCompName}")
                nodes.Add(currentNode)
                nodeIndex = nodes.Count
            End If

            Return currentIndex

        Catch ex As Exception
            Debug.Print("Error procesando componente jerárquicamente: " & ex.Message)

            ' Occurrence keys of every node this call added, descendants included, are released so
            ' a later encounter of the same occurrence is not treated as already processed.
            If occurrenceContext IsNot Nothing Then
                For nodeIdx As Integer = nodesCountBeforeProcessing To nodes.Count - 1
                    Dim nodeOccurrenceKey As String = nodes(nodeIdx).OccurrenceKey
                    If Not String.IsNullOrWhiteSpace(nodeOccurrenceKey) Then
                        occurrenceContext.ProcessedOccurrenceKeys.Remove(nodeOccurrenceKey)
                    End If
                Next

                ' This component's own key is also released on its own, because the failure may
                ' have happened before its node was added to the list.
                If Not String.IsNullOrWhiteSpace(occurrenceKey) Then
                    occurrenceContext.ProcessedOccurrenceKeys.Remove(occurrenceKey)
                End If
            End If

            ' Truncating the lists removes this node and its whole subtree. Nodes added before the
            ' call, including earlier siblings, are untouched.
            If nodes.Count > nodesCountBeforeProcessing Then
                nodes.RemoveRange(nodesCountBeforeProcessing, nodes.Count - nodesCountBeforeProcessing)
            End If

            ' Removing the new meshes keeps every remaining MeshIndex equal to its list position.
            ' Map entries that point at the removed meshes must go too, under both keys, or later
            ' parts would reuse a mesh that no longer exists.
            If uniqueComponents.Count > uniquesCountBeforeProcessing Then
                Dim addedUniques As New HashSet(Of UniqueComponent)()
                For uniqueIdx As Integer = uniquesCountBeforeProcessing To uniqueComponents.Count - 1
                    addedUniques.Add(uniqueComponents(uniqueIdx))
                Next

                uniqueComponents.RemoveRange(uniquesCountBeforeProcessing, uniqueComponents.Count - uniquesCountBeforeProcessing)

                ' Keys are gathered first and removed afterwards, because removing from a
                ' Dictionary while enumerating it throws.
                Dim keysToRemove As New List(Of String)()
                For Each mapEntry As KeyValuePair(Of String, UniqueComponent) In componentMap
                    If addedUniques.Contains(mapEntry.Value) Then
                        keysToRemove.Add(mapEntry.Key)
                    End If
                Next

                For Each keyToRemove As String In keysToRemove
                    componentMap.Remove(keyToRemove)
                Next
            End If

            ' The -1 tells the parent not to link this child, and nodeIndex again matches the
            ' truncated list.
            nodeIndex = nodes.Count
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Builds the mesh data for one part occurrence, or returns Nothing when it has no exportable
    ''' triangles or anything throws. ProcessComponentHierarchically reads Nothing as "no mesh" and
    ''' may retry from another representation of the same occurrence.
    ''' </summary>
    Private Function ProcessComponent(swComp As SolidWorks.Interop.sldworks.Component2,
                                      Optional ByVal inheritedAssemblyMaterial As MaterialDescriptor = Nothing) As ComponentMeshData
        Try
            PumpUiDuringGlbExport(False)
            Dim componentData As New ComponentMeshData()

            componentData.Name = swComp.Name2

            ' This uses a different transform helper than the node transform, and falls back to
            ' identity when no transform or no array is available. The 16 values are laid out the
            ' same way as the node matrix.
            Dim swCompTransform As MathTransform = ObtenerTransformacionComponenteParaExportacion(swComp)
            If swCompTransform IsNot Nothing Then
                Dim transformArray As Object = swCompTransform.ArrayData
                If transformArray IsNot Nothing Then
                    Dim transformValues As Double() = CType(transformArray, Double())

                    componentData.Transform = New List(Of Single) From {
                CType(transformValues(0), Single), CType(transformValues(1), Single), CType(transformValues(2), Single), 0,
                CType(transformValues(3), Single), CType(transformValues(4), Single), CType(transformValues(5), Single), 0,
                CType(transformValues(6), Single), CType(transformValues(7), Single), CType(transformValues(8), Single), 0,
                CType(transformValues(9), Single), CType(transformValues(10), Single), CType(transformValues(11), Single), 1
            }
                Else
                    componentData.Transform = CreateIdentityMatrix()
                End If
            Else
                componentData.Transform = CreateIdentityMatrix()
            End If

            Dim swCompModel As ModelDoc2 = swComp.GetModelDoc2

            If swCompModel IsNot Nothing Then
                ' Only part documents produce geometry here. Other document types reach the
                ' geometry check below with whatever primitives a new ComponentMeshData holds.
                If swCompModel.GetType() = swDocumentTypes_e.swDocPART Then ' Es una pieza
                    Dim swBodies As Object = GetBodiesForComponent(swComp, swCompModel)

                    Dim appearanceContextModel As ModelDoc2 = GetAppearanceContextModel(swCompModel)

                    If swBodies IsNot Nothing Then
                        ' Safe mode never calls the full appearance lookup builders. It uses
                        ' either the inherited assembly material or the part's configuration
                        ' material with the reduced body lookup.
                        Dim usarModoSeguroApariencias As Boolean = DebeUsarModoSeguroApariencias(swComp, swCompModel, swBodies, componentData.Name)
                        Dim appearanceLookup As EntityAppearanceLookup

                        If usarModoSeguroApariencias Then
                            Debug.Print($"  [PRIVORIX SEGURO] {componentData.Name}: se omiten apariencias avanzadas para evitar cierre de SolidWorks")
                            ' When a material is inherited, that override marked as dominating
                            ' replaces all body and face appearances. It is also applied to the
                            ' component itself.
                            If UsarTexturasNivelEnsamblaje AndAlso inheritedAssemblyMaterial IsNot Nothing Then
                                appearanceLookup = New EntityAppearanceLookup() With {
                                    .ComponentMaterialOverride = CloneMaterial(inheritedAssemblyMaterial),
                                    .ComponentMaterialOverrideDominatesEntityMaterials = True
                                }
                                ApplyMaterialDescriptorToComponent(componentData, inheritedAssemblyMaterial)
                            Else
                                Try
                                    ExtractSafeComponentMaterial(swCompModel, componentData)
                                Catch ex As Exception
                                    Debug.Print("Error obteniendo material seguro del componente " & componentData.Name & ": " & ex.Message)
                                End Try
                                ' The safe material is read first, so the safe body lookup sees
                                ' the component's material already set.
                                appearanceLookup = BuildSafePartBodyMaterialLookup(swCompModel, componentData)
                            End If
                        Else
                            If UsarTexturasNivelEnsamblaje Then
                                ' Precedence when assembly-level textures are on: an inherited
                                ' ancestor material first, then this component's whole-component
                                ' appearance in the assembly, and only then the part's own
                                ' material and per-entity lookup. The assembly lookup is built in
                                ' every case, even when an inherited material makes it unused.
                                Dim assemblyAppearanceLookup As EntityAppearanceLookup =
                                    BuildAssemblyLevelComponentAppearanceLookup(swComp, swCompModel, appearanceContextModel, componentData)

                                If inheritedAssemblyMaterial IsNot Nothing Then
                                    appearanceLookup = New EntityAppearanceLookup() With {
                                        .ComponentMaterialOverride = CloneMaterial(inheritedAssemblyMaterial),
                                        .ComponentMaterialOverrideDominatesEntityMaterials = True
                                    }
                                    ApplyMaterialDescriptorToComponent(componentData, inheritedAssemblyMaterial)
                                ElseIf assemblyAppearanceLookup.ComponentMaterialOverride IsNot Nothing Then
                                    appearanceLookup = assemblyAppearanceLookup
                                    appearanceLookup.ComponentMaterialOverrideDominatesEntityMaterials = True
                                    ApplyMaterialDescriptorToComponent(componentData, appearanceLookup.ComponentMaterialOverride)
                                Else
                                    Try
                                        ExtractComponentMaterialDirect(swComp, componentData)
                                    Catch ex As Exception
                                        Debug.Print("Error obteniendo material del componente " & componentData.Name & ": " & ex.Message)
                                    End Try

                                    appearanceLookup = BuildComponentAppearanceLookup(swComp, swCompModel, appearanceContextModel, componentData)
                                    ' The merge happens only when the assembly lookup holds body
                                    ' or face entries. Assembly-level entity appearances are then
                                    ' layered onto the part's own lookup.
                                    If assemblyAppearanceLookup.BodyEntries.Count > 0 OrElse assemblyAppearanceLookup.FaceEntries.Count > 0 Then
                                        MergeEntityAppearanceLookup(appearanceLookup, assemblyAppearanceLookup, True)
                                    End If
                                End If
                            Else
                                Try
                                    ExtractComponentMaterialDirect(swComp, componentData)
                                Catch ex As Exception
                                    Debug.Print("Error obteniendo material del componente " & componentData.Name & ": " & ex.Message)
                                End Try
                                appearanceLookup = BuildComponentAppearanceLookup(swComp, swCompModel, appearanceContextModel, componentData)
                            End If
                        End If

                        ' The result depends on the final lookup. Dominating overrides and safe
                        ' mode turn off per-face property resolution.
                        Dim resolveFaceMaterialProperties As Boolean = ShouldResolveFaceMaterialProperties(appearanceLookup, usarModoSeguroApariencias)

                        ProcessBodies(swBodies, componentData, appearanceContextModel, appearanceLookup, usarModoSeguroApariencias, resolveFaceMaterialProperties)
                    End If
                End If
            End If

            ' A primitive counts only if it is non-null and has both vertices and indices. A
            ' component whose only primitive has 24 vertices and 0 indices therefore returns
            ' Nothing.
            If componentData.Primitives.Count = 0 OrElse
           Not componentData.Primitives.Any(Function(p) p IsNot Nothing AndAlso p.Vertices.Count > 0 AndAlso p.Indices.Count > 0) Then
                Debug.Print($"Componente sin geometría exportable: {componentData.Name}")
                Return Nothing
            End If

            Return componentData

        Catch ex As Exception
            Debug.Print("Error procesando componente: " & ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns an Object() array of Body2 (solid bodies first, then sheet bodies) from the first
    ''' attempt that finds any, or Nothing when all three find none or throw.
    ''' </summary>
    Private Function GetBodiesForComponent(swComp As SolidWorks.Interop.sldworks.Component2,
                                       swCompModel As ModelDoc2) As Object
        Dim configName As String = ""

        Try
            ' The referenced configuration name is only used in log messages, so failing to read
            ' it is ignored.
            configName = swComp.ReferencedConfiguration
        Catch
        End Try

        ' One list is shared by all three attempts. Each later attempt is only reached when the
        ' earlier ones returned no bodies or threw, and starts from an empty list, so bodies an
        ' attempt added before it threw are not exported twice.
        Dim collectedBodies As New List(Of Body2)()

        Try
            Dim err As Object = Nothing
            AppendBodies(collectedBodies, swComp.GetBodies3(CInt(swSolidBodyType_e.swSolidBody), err))

            err = Nothing
            AppendBodies(collectedBodies, swComp.GetBodies3(CInt(swSolidBodyType_e.swSheetBody), err))

            If collectedBodies.Count > 0 Then
                Debug.Print($"GetBodies3 OK para {swComp.Name2} [{configName}] -> {collectedBodies.Count} cuerpos")
                Return collectedBodies.ToArray()
            End If
        Catch ex As Exception
            Debug.Print($"GetBodies3 falló para {swComp.Name2} [{configName}]: {ex.Message}")
        End Try

        Try
            collectedBodies.Clear()
            AppendBodies(collectedBodies, swComp.GetBodies2(CInt(swSolidBodyType_e.swSolidBody)))
            AppendBodies(collectedBodies, swComp.GetBodies2(CInt(swSolidBodyType_e.swSheetBody)))

            If collectedBodies.Count > 0 Then
                Debug.Print($"GetBodies2(IComponent2) OK para {swComp.Name2} [{configName}] -> {collectedBodies.Count} cuerpos")
                Return collectedBodies.ToArray()
            End If
        Catch ex As Exception
            Debug.Print($"GetBodies2(IComponent2) falló para {swComp.Name2} [{configName}]: {ex.Message}")
        End Try

        Try
            collectedBodies.Clear()
            ' The last attempt reads bodies from the referenced part document rather than from the
            ' component occurrence, and the False argument asks for hidden bodies too. A model
            ' that is not a part makes the cast throw, and the method then returns Nothing.
            Dim swPart As PartDoc = CType(swCompModel, PartDoc)
            AppendBodies(collectedBodies, swPart.GetBodies2(CInt(swSolidBodyType_e.swSolidBody), False))
            AppendBodies(collectedBodies, swPart.GetBodies2(CInt(swSolidBodyType_e.swSheetBody), False))

            If collectedBodies.Count > 0 Then
                Debug.Print($"Fallback PartDoc.GetBodies2 para {swComp.Name2} [{configName}] -> {collectedBodies.Count} cuerpos")
                Return collectedBodies.ToArray()
            End If
        Catch ex As Exception
            Debug.Print($"PartDoc.GetBodies2 falló para {swComp.Name2} [{configName}]: {ex.Message}")
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Solid and sheet (surface) bodies of a part document, hidden ones included, as an array;
    ''' Nothing when it has none. The name is only used in the log messages.
    ''' </summary>
    Private Function GetBodiesForPart(swPart As PartDoc, partName As String) As Object
        Dim collectedBodies As New List(Of Body2)()
        Try
            AppendBodies(collectedBodies, swPart.GetBodies2(CInt(swBodyType_e.swSolidBody), False))
            AppendBodies(collectedBodies, swPart.GetBodies2(CInt(swBodyType_e.swSheetBody), False))
        Catch ex As Exception
            Debug.Print($"PartDoc.GetBodies2 falló para {partName}: {ex.Message}")
        End Try
        Debug.Print($"PartDoc.GetBodies2 para {partName} -> {collectedBodies.Count} cuerpos")
        If collectedBodies.Count = 0 Then Return Nothing
        Return collectedBodies.ToArray()
    End Function

    ''' <summary>
    ''' Accepts an Object() array or a single object, since the body getters may return either.
    ''' Nulls and anything that is not a Body2 are dropped.
    ''' </summary>
    Private Sub AppendBodies(ByVal target As List(Of Body2), ByVal bodies As Object)
        If bodies Is Nothing Then Return

        If TypeOf bodies Is Object() Then
            For Each bodyObj As Object In DirectCast(bodies, Object())
                Dim body As Body2 = TryCast(bodyObj, Body2)
                If body IsNot Nothing Then target.Add(body)
            Next
        Else
            Dim body As Body2 = TryCast(bodies, Body2)
            If body IsNot Nothing Then target.Add(body)
        End If
    End Sub
    ''' <summary>
    ''' An array counts every slot, whatever it holds. A single Body2 counts as 1, and any other
    ''' value counts as 0.
    ''' </summary>
    Private Function CountBodies(ByVal bodies As Object) As Integer
        If bodies Is Nothing Then
            Return 0
        End If

        If TypeOf bodies Is Object() Then
            Return DirectCast(bodies, Object()).Length
        End If

        If TypeOf bodies Is Body2 Then
            Return 1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Matching is a case-insensitive substring test against a fixed word list. "Main_Wire_Loom"
    ''' lowercases to "main_wire_loom", which contains "wire", so it returns True. Blank text
    ''' returns False.
    ''' </summary>
    Private Function ContieneTextoInestableApariencias(ByVal texto As String) As Boolean
        If String.IsNullOrWhiteSpace(texto) Then Return False

        Dim textoNormalizado As String = texto.ToLowerInvariant()
        Return textoNormalizado.Contains("harness") OrElse
               textoNormalizado.Contains("cable") OrElse
               textoNormalizado.Contains("wire") OrElse
               textoNormalizado.Contains("hose") OrElse
               textoNormalizado.Contains("manguera") OrElse
               textoNormalizado.Contains("latiguillo")
    End Function

    ''' <summary>
    ''' Safe mode needs two conditions at once: at least two bodies, and a listed word in the
    ''' component name, the file path or the model title. A single-body "cable" part stays in normal
    ''' mode. Any exception yields False.
    ''' </summary>
    Private Function DebeUsarModoSeguroApariencias(ByVal swComp As Component2,
                                                   ByVal swCompModel As ModelDoc2,
                                                   ByVal bodies As Object,
                                                   ByVal componentName As String) As Boolean
        Try
            Dim bodyCount As Integer = CountBodies(bodies)
            Dim componentPath As String = ""
            Dim modelTitle As String = ""

            Try
                If swComp IsNot Nothing Then componentPath = swComp.GetPathName()
            Catch
            End Try

            Try
                If swCompModel IsNot Nothing Then modelTitle = swCompModel.GetTitle()
            Catch
            End Try

            If bodyCount >= 2 Then
                If ContieneTextoInestableApariencias(componentName) OrElse
                   ContieneTextoInestableApariencias(componentPath) OrElse
                   ContieneTextoInestableApariencias(modelTitle) Then
                    Return True
                End If
            End If
        Catch
        End Try

        Return False
    End Function

    Private Sub ExtractSafeComponentMaterial(ByVal swCompModel As ModelDoc2, ByVal compData As ComponentMeshData)
        If swCompModel Is Nothing OrElse compData Is Nothing Then Return

        Try
            ' Material values are read for the part's active configuration. A result that cannot
            ' be turned into a Double array is ignored.
            Dim matPropVal As Object = swCompModel.Extension.GetMaterialPropertyValues(CInt(swInConfigurationOpts_e.swThisConfiguration), Nothing)
            Dim matValues As Double() = TryConvertToDoubleArray(matPropVal)
            If matValues IsNot Nothing Then
                ApplyMaterialPropertyValuesToComponent(compData, matValues, False)
            End If

            ' A component named "Bracket-1" with no material name ends up with
            ' "Material_Bracket-1". An exception anywhere in the method leaves compData as it was
            ' at that point.
            If String.IsNullOrWhiteSpace(compData.MaterialName) Then
                compData.MaterialName = "Material_" & compData.Name
            End If
        Catch ex As Exception
            Debug.Print("Error en lectura segura de material: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Bodies are processed in array order. The zero-based position is passed to ProcessFaceByFace
    ''' as the body index, and a single non-array body gets index 0. Nothing happens when bodies is
    ''' Nothing.
    ''' </summary>
    Private Sub ProcessBodies(bodies As Object, compData As ComponentMeshData,
                         Optional swModel As ModelDoc2 = Nothing,
                         Optional appearanceLookup As EntityAppearanceLookup = Nothing,
                         Optional safeMaterialOnly As Boolean = False,
                         Optional ByVal resolveFaceMaterialProperties As Boolean = True)
        If bodies Is Nothing Then Return

        If TypeOf bodies Is Object() Then
            Dim bodyIndex As Integer = 0
            For Each swBody As SolidWorks.Interop.sldworks.Body2 In DirectCast(bodies, Object())
                PumpUiDuringGlbExport(False)
                ProcessFaceByFace(swBody, compData, swModel, appearanceLookup, safeMaterialOnly, resolveFaceMaterialProperties, bodyIndex)
                bodyIndex += 1
            Next
        Else
            Dim swBody As Body2 = TryCast(bodies, Body2)
            If swBody IsNot Nothing Then
                PumpUiDuringGlbExport(False)
                ProcessFaceByFace(swBody, compData, swModel, appearanceLookup, safeMaterialOnly, resolveFaceMaterialProperties, 0)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Safe mode, a missing lookup or a dominating component override means False. Any face entry
    ''' or face material means True. Otherwise the answer depends on whether the body-level
    ''' appearances use more than one distinct material.
    ''' </summary>
    Private Function ShouldResolveFaceMaterialProperties(appearanceLookup As EntityAppearanceLookup,
                                                         safeMaterialOnly As Boolean) As Boolean
        If safeMaterialOnly OrElse appearanceLookup Is Nothing Then Return False
        If appearanceLookup.ComponentMaterialOverrideDominatesEntityMaterials Then Return False
        If appearanceLookup.FaceEntries.Count > 0 OrElse appearanceLookup.FaceMaterials.Count > 0 Then Return True

        Return HasMultipleEntityAppearanceMaterials(appearanceLookup)
    End Function

    ''' <summary>
    ''' Collects BuildMaterialKey for every non-null material across the four collections of the
    ''' lookup. Two bodies that both map to key X give one key and False; keys X and Y give True.
    ''' </summary>
    Private Function HasMultipleEntityAppearanceMaterials(appearanceLookup As EntityAppearanceLookup) As Boolean
        If appearanceLookup Is Nothing Then Return False

        ' Ordinal comparison means keys differing only in letter case count as different
        ' materials.
        Dim materialKeys As New HashSet(Of String)(StringComparer.Ordinal)

        For Each bodyEntry As EntityAppearanceEntry In appearanceLookup.BodyEntries
            If bodyEntry IsNot Nothing AndAlso bodyEntry.Material IsNot Nothing Then
                materialKeys.Add(BuildMaterialKey(bodyEntry.Material))
            End If
        Next

        For Each faceEntry As EntityAppearanceEntry In appearanceLookup.FaceEntries
            If faceEntry IsNot Nothing AndAlso faceEntry.Material IsNot Nothing Then
                materialKeys.Add(BuildMaterialKey(faceEntry.Material))
            End If
        Next

        For Each bodyMaterial As MaterialDescriptor In appearanceLookup.BodyMaterials.Values
            If bodyMaterial IsNot Nothing Then
                materialKeys.Add(BuildMaterialKey(bodyMaterial))
            End If
        Next

        For Each faceMaterial As MaterialDescriptor In appearanceLookup.FaceMaterials.Values
            If faceMaterial IsNot Nothing Then
                materialKeys.Add(BuildMaterialKey(faceMaterial))
            End If
        Next

        Return materialKeys.Count > 1
    End Function

    ''' <summary>
    ''' A missing material counts as uninformative. Any base colour, normal or metallic-roughness
    ''' texture makes a material informative, whatever its colour.
    ''' </summary>
    Private Function IsUninformativeWhiteMaterial(material As MaterialDescriptor) As Boolean
        If material Is Nothing Then Return True
        If Not String.IsNullOrWhiteSpace(material.BaseColorTexturePath) OrElse
           Not String.IsNullOrWhiteSpace(material.NormalTexturePath) OrElse
           Not String.IsNullOrWhiteSpace(material.MetallicRoughnessTexturePath) Then Return False

        Dim isFallbackName As Boolean = IsGeneratedMaterialName(material.Name) OrElse IsDefaultPlasticMaterialName(material.Name)
        ' All three channels must be at least 0.85 and the name must be generated or default
        ' plastic. A generated-name material with (0.9, 0.9, 0.86) returns True, while (0.9, 0.9,
        ' 0.8) returns False.
        Return isFallbackName AndAlso material.R >= 0.85 AndAlso material.G >= 0.85 AndAlso material.B >= 0.85
    End Function

End Class
