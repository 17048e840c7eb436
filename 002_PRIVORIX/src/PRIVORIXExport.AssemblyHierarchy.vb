' Builds the node tree for a GLB export from a SolidWorks assembly while collapsing repeated
' occurrences of the same physical component. Each component is identified by a Base64 key made
' from its persistent reference against a reference model. A first pass walks the whole component
' tree and records, per key, every path that reaches it and a single canonical name. The hierarchy
' builders then create two fixed root nodes, hand each top-level component to
' ProcessComponentHierarchically with that context, and add the running skip counts to class-level
' totals. ValidateHierarchicalOccurrenceIntegrity checks the finished node list for unique keys
' and a proper tree.
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Globalization

Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.Runtime.InteropServices

Partial Public Class PRIVORIXExport

    ''' <summary>
    ''' Returns an empty string whenever no stable key can be made: null input, no reference, an
    ''' empty array or any exception. Callers treat blank keys as "no identity" and never merge or
    ''' skip such components.
    ''' </summary>
    Private Function GetPersistentComponentOccurrenceKey(swComp As Component2, referenceModel As ModelDoc2) As String
        If swComp Is Nothing OrElse referenceModel Is Nothing Then Return ""

        Try
            ' The persistent reference is resolved against referenceModel, so the same component
            ' yields the same key only when the same reference model is used for indexing and for
            ' later lookups.
            Dim persistReference As Object = DirectCast(referenceModel.Extension(), IModelDocExtension).GetPersistReference3(swComp)
            If persistReference Is Nothing Then Return ""

            ' The COM result may arrive either as a typed byte array or as a general array of
            ' boxed numbers. The second form is copied element by element into bytes using
            ' invariant culture. Any element that does not fit in a byte throws and falls through
            ' to the empty result.
            Dim persistBytes As Byte() = TryCast(persistReference, Byte())
            If persistBytes Is Nothing Then
                Dim persistArray = TryCast(persistReference, Array)
                If persistArray Is Nothing OrElse persistArray.Length = 0 Then Return ""

                Dim persistList As New List(Of Byte)(persistArray.Length)
                For Each persistByte In persistArray
                    persistList.Add(Convert.ToByte(persistByte, CultureInfo.InvariantCulture))
                Next
                persistBytes = persistList.ToArray()
            End If

            If persistBytes.Length = 0 Then Return ""
            Return Convert.ToBase64String(persistBytes)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' When the suppression state cannot be read, the occurrence is still treated as exportable, so
    ''' a COM failure does not drop geometry.
    ''' </summary>
    Private Function IsExportableComponentOccurrence(swComp As Component2) As Boolean
        If swComp Is Nothing Then Return False

        Try
            Return Not swComp.IsSuppressed()
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Always returns a non-null array, so callers can loop over the result without checks. A
    ''' result that is not an Object array counts as having no children.
    ''' </summary>
    Private Function GetComponentChildrenSafe(swComp As Component2) As Object()
        If swComp Is Nothing Then Return Array.Empty(Of Object)()

        Try
            Dim children As Object = swComp.GetChildren()
            Return If(TryCast(children, Object()), Array.Empty(Of Object)())

        Catch
            Return Array.Empty(Of Object)()
        End Try
    End Function

    ''' <summary>
    ''' The first pass of deduplication. Every exportable occurrence under the roots is recorded in
    ''' the context: the Component2 objects seen for each key and the canonical name chosen for that
    ''' key. Recursion stops once recursionDepth exceeds 512, and suppressed components are skipped
    ''' together with their whole subtree.
    ''' </summary>
    Private Sub IndexCanonicalComponentOccurrence(swComp As Component2, context As OccurrenceDeduplicationContext,
                                                  recursionDepth As Integer, Optional parentRepresentationPath As String = "")
        If swComp Is Nothing OrElse context Is Nothing OrElse recursionDepth > 512 Then Return
        If Not IsExportableComponentOccurrence(swComp) Then Return

        Dim componentName = NormalizeComponentOccurrenceName(swComp.Name2)
        Dim occurrenceKey As String = GetPersistentComponentOccurrenceKey(swComp, context.ReferenceModel)
        ' This count includes every exportable occurrence visited, even ones with no key or a
        ' repeated path token.
        context.IndexedRepresentations += 1

        If String.IsNullOrWhiteSpace(occurrenceKey) Then
            context.MissingPersistentReferences += 1
        Else
            ' The token joins the parent path with this key and name. For example, a root with key
            ' K1 named Sub-1 gives its child the path ">K1|Sub-1", so the child's token becomes
            ' ">K1|Sub-1>K2|Part-1". The same key reached through a different parent or name gives
            ' a different token and is recorded as another representation.
            Dim representationToken = parentRepresentationPath & ">" & occurrenceKey & "|" & componentName
            If context.IndexedRepresentationTokens.Add(representationToken) Then
                Dim representations As List(Of Component2) = Nothing
                If Not context.RepresentationsByKey.TryGetValue(occurrenceKey, representations) Then
                    representations = New List(Of Component2)()
                    context.RepresentationsByKey(occurrenceKey) = representations
                End If
                representations.Add(swComp)

                Dim existingCanonicalName As String = ""
                If context.CanonicalNameByKey.TryGetValue(occurrenceKey, existingCanonicalName) Then
                    ' Two names for one key count as an alias. The name with the larger
                    ' GetComponentOccurrenceNameDepth value wins, and on a tie the longer name
                    ' wins. For example, with equal depths, a current name of length 9 replaces an
                    ' existing one of length 5. The winner is stored as canonical.
                    If Not String.Equals(existingCanonicalName, componentName, StringComparison.OrdinalIgnoreCase) Then
                        context.AliasRepresentations += 1
                        Dim existingDepth = GetComponentOccurrenceNameDepth(existingCanonicalName)
                        Dim currentDepth = GetComponentOccurrenceNameDepth(componentName)
                        If currentDepth > existingDepth OrElse
                           (currentDepth = existingDepth AndAlso componentName.Length > existingCanonicalName.Length) Then
                            context.CanonicalNameByKey(occurrenceKey) = componentName
                        End If
                    End If
                Else
                    context.CanonicalNameByKey(occurrenceKey) = componentName
                End If
            End If
        End If

        Dim childObjects = GetComponentChildrenSafe(swComp)
        For childIndex = 0 To childObjects.Length - 1
            Dim childObj = childObjects(childIndex)
            Dim childComp = TryCast(childObj, Component2)
            If childComp Is Nothing Then Continue For

            ' Components without a key still pass a path to their children, using the marker
            ' NOREF. This keeps the children's tokens tied to their position in the tree.
            Dim childParentPath = parentRepresentationPath & ">" &
                If(String.IsNullOrWhiteSpace(occurrenceKey), "NOREF", occurrenceKey) & "|" & componentName
            IndexCanonicalComponentOccurrence(childComp, context, recursionDepth + 1, childParentPath)
        Next
    End Sub

    ''' <summary>
    ''' Collects the children of every known representation of a key into one deduplicated list. The
    ''' representation whose name equals the canonical one is ordered first, so its children take
    ''' precedence when duplicates are dropped.
    ''' </summary>
    Private Function GetMergedComponentChildrenSafe(swComp As Component2, occurrenceKey As String,
                                                    context As OccurrenceDeduplicationContext) As Object()
        If swComp Is Nothing Then Return Array.Empty(Of Object)()

        Dim representations As New List(Of Component2) From {swComp}
        ' With no context, a blank key or an unindexed key, only swComp itself is used.
        If context IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(occurrenceKey) Then
            Dim knownRepresentations As List(Of Component2) = Nothing
            If context.RepresentationsByKey.TryGetValue(occurrenceKey, knownRepresentations) Then
                Dim canonicalName As String = ""
                context.CanonicalNameByKey.TryGetValue(occurrenceKey, canonicalName)

                representations.Clear()
                ' OrderByDescending on a Boolean puts True first. Because the sort is stable, the
                ' other representations keep their indexing order.
                representations.AddRange(knownRepresentations.OrderByDescending(
                    Function(rep) String.Equals(NormalizeComponentOccurrenceName(rep.Name2), canonicalName,
                                                StringComparison.OrdinalIgnoreCase)))
            End If
        End If

        Dim mergedChildren As New List(Of Object)()
        Dim seenChildKeys As New HashSet(Of String)(StringComparer.Ordinal)

        For Each representation In representations
            For Each childObj In GetComponentChildrenSafe(representation)
                Dim childComp = TryCast(childObj, Component2)
                If childComp Is Nothing Then Continue For

                Dim childOccurrenceKey = GetPersistentComponentOccurrenceKey(childComp, context?.ReferenceModel)
                ' Children without a key cannot be compared, so every one is kept, even if it
                ' appears under several representations.
                If String.IsNullOrWhiteSpace(childOccurrenceKey) Then
                    mergedChildren.Add(childComp)
                Else
                    ' A child is merged only when both its key and its normalized name match a
                    ' child already taken. The same key under a different name is kept as a
                    ' separate child.
                    Dim childKey = childOccurrenceKey & "|" & NormalizeComponentOccurrenceName(childComp.Name2)
                    If seenChildKeys.Add(childKey) Then mergedChildren.Add(childComp)
                End If
            Next
        Next

        Return mergedChildren.ToArray()
    End Function

    ''' <summary>
    ''' Runs the indexing pass over every root component before any node is built. The later skip
    ''' decisions depend on CanonicalNameByKey being complete.
    ''' </summary>
    Private Function CreateOccurrenceDeduplicationContext(referenceModel As ModelDoc2, rootComponents As Object()) As OccurrenceDeduplicationContext
        Dim context As New OccurrenceDeduplicationContext(referenceModel)

        If rootComponents IsNot Nothing Then
            For Each rootObject In rootComponents
                Dim rootComp = TryCast(rootObject, Component2)
                If rootComp IsNot Nothing Then IndexCanonicalComponentOccurrence(rootComp, context, 0)
            Next
        End If

        Debug.Print($"[PRIVORIX DEDUP] Representaciones indexadas: {context.IndexedRepresentations}; " &
                                $"identidades: {context.CanonicalNameByKey.Count}; " &
                                $"aliases de ruta: {context.AliasRepresentations}; " &
                                $"sin referencia persistente: {context.MissingPersistentReferences}")

        Return context
    End Function

    ''' <summary>
    ''' The second pass of deduplication. The computed key is also returned through occurrenceKey,
    ''' so the caller gets the key even when the component is not skipped. Components with no key
    ''' are never skipped.
    ''' </summary>
    Private Function ShouldSkipDuplicateComponentOccurrence(swComp As Component2, context As OccurrenceDeduplicationContext,
                                                            ByRef occurrenceKey As String) As Boolean
        occurrenceKey = ""
        If swComp Is Nothing OrElse context Is Nothing Then Return False

        occurrenceKey = GetPersistentComponentOccurrenceKey(swComp, context.ReferenceModel)
        If String.IsNullOrWhiteSpace(occurrenceKey) Then Return False

        Dim componentName = NormalizeComponentOccurrenceName(swComp.Name2)
        Dim canonicalName As String = ""
        ' An occurrence whose normalized name differs from the canonical name for its key is
        ' treated as an alias path and dropped.
        If context.CanonicalNameByKey.TryGetValue(occurrenceKey, canonicalName) AndAlso
           Not String.Equals(componentName, canonicalName, StringComparison.OrdinalIgnoreCase) Then
            context.SkippedDuplicates += 1
            Debug.Print($"[PRIVORIX DEDUP] Alias omitido: '{componentName}' -> '{canonicalName}'")
            Return True
        End If

        ' The first occurrence to reach this point claims the key. Any later occurrence with the
        ' same key is skipped, even when its name is canonical.
        If Not context.ProcessedOccurrenceKeys.Add(occurrenceKey) Then
            context.SkippedDuplicates += 1
            Debug.Print($"[PRIVORIX DEDUP] Ocurrencia persistente repetida omitida: '{componentName}'")
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Nodes 0 and 1 must be the two roots built by the hierarchy functions. These are the
    ''' "current" node and the assembly node, which is deliberately not linked under "current".
    ''' </summary>
    Private Sub ValidateHierarchicalOccurrenceIntegrity(nodes As List(Of HierarchicalNode))
        If nodes Is Nothing OrElse nodes.Count < 2 Then
            Throw New InvalidOperationException("La jerarquía GLB no contiene los nodos raíz esperados.")
        End If

        Dim persistentKeys As New HashSet(Of String)(StringComparer.Ordinal)
        ' Counts how many times each node index appears as a child. This count detects nodes with
        ' several parents and nodes that are never connected.
        Dim parentCounts(nodes.Count - 1) As Integer

        For nodeIndex = 0 To nodes.Count - 1
            Dim node As HierarchicalNode = nodes(nodeIndex)
            If node Is Nothing Then
                Throw New InvalidOperationException($"La jerarquía GLB contiene un nodo nulo en el índice {nodeIndex}.")
            End If

            If node.Index <> nodeIndex Then
                Throw New InvalidOperationException(
                    $"Índice de nodo GLB incoherente: posición {nodeIndex}, Node.Index {node.Index}.")
            End If

            ' Blank occurrence keys are exempt, so several unkeyed nodes may coexist. Any repeated
            ' non-blank key throws.
            If Not String.IsNullOrWhiteSpace(node.OccurrenceKey) AndAlso Not persistentKeys.Add(node.OccurrenceKey) Then
                Throw New InvalidOperationException(
                    $"La ocurrencia persistente '{node.Name}' aparece más de una vez en la jerarquía GLB.")
            End If

            For Each childIndex In node.Children
                If childIndex < 0 OrElse childIndex >= nodes.Count Then
                    Throw New InvalidOperationException(
                        $"El nodo '{node.Name}' referencia un hijo inexistente: {childIndex}.")
                End If

                parentCounts(childIndex) += 1
                If parentCounts(childIndex) > 1 Then
                    Throw New InvalidOperationException(
                        $"El nodo '{nodes(childIndex).Name}' tiene más de un padre en la jerarquía GLB.")
                End If
            Next
        Next

        ' The check runs after all children are counted. A root listed as someone's child fails
        ' here, and every other node must have been referenced exactly once.
        If parentCounts(0) <> 0 OrElse parentCounts(1) <> 0 Then
            Throw New InvalidOperationException("Los nodos raíz del GLB no pueden depender de otro nodo.")
        End If

        For nodeIndex = 2 To nodes.Count - 1
            If parentCounts(nodeIndex) <> 1 Then
                Throw New InvalidOperationException(
                    $"El nodo '{nodes(nodeIndex).Name}' no está conectado una sola vez a la jerarquía GLB.")
            End If
        Next

        Debug.Print($"[PRIVORIX DEDUP] Jerarquía validada: {nodes.Count} nodos, {persistentKeys.Count} ocurrencias persistentes únicas.")
    End Sub

    ' Procesa el ensamblaje con lógica jerárquica
    Private Function ProcessAssemblyHierarchy(swAssembly As AssemblyDoc,
                                              occurrenceReferenceModel As ModelDoc2) As Tuple(Of List(Of HierarchicalNode), List(Of UniqueComponent))
        ' processedComponents is shared across all root calls to ProcessComponentHierarchically,
        ' and uniqueComponents accumulates its output.
        Dim hierarchicalNodes As New List(Of HierarchicalNode)
        Dim uniqueComponents As New List(Of UniqueComponent)
        Dim processedComponents As New Dictionary(Of String, UniqueComponent) ' Para evitar duplicados

        ' 1. Crear el nodo raíz "current" (índice 0)
        Dim currentIndex As Integer = 0
        Dim currentNode As New HierarchicalNode With {
            .Index = currentIndex,
            .Name = "current",
            .IsAssembly = True
        }
        hierarchicalNodes.Add(currentNode)
        currentIndex += 1

        ' 2. Crear el nodo del ensamblaje principal como hijo de "current"
        Dim mainAssemblyName As String = Path.GetFileNameWithoutExtension(CObj(swAssembly).GetPathName())
        Dim mainAssemblyNode As New HierarchicalNode With {
            .Index = currentIndex,
            .Name = mainAssemblyName,
            .IsAssembly = True
        }
        hierarchicalNodes.Add(mainAssemblyNode)
        currentIndex += 1

        Dim rootAppearanceMaterial As MaterialDescriptor = Nothing
        ' The assembly-level appearance is looked up only when assembly-level textures are
        ' enabled. Otherwise Nothing is passed down to the component processing.
        If UsarTexturasNivelEnsamblaje Then
            rootAppearanceMaterial = GetRootAssemblyAppearanceMaterial(GetAppearanceContextModel(Nothing))
        End If

        ' 3. Procesar componentes del nivel raíz para establecer jerarquía correcta
        Dim rootComponents As Object = swAssembly.GetComponents(True) ' True = solo nivel inmediato
        Dim rootComponentsArray As Object() = TryCast(rootComponents, Object())
        ' The index is built from the same root array that is processed below, so canonical names
        ' are known before the first node is created.
        Dim deduplicationContext = CreateOccurrenceDeduplicationContext(occurrenceReferenceModel, rootComponentsArray)

        If rootComponentsArray IsNot Nothing Then
            Debug.Print($"Procesando {rootComponentsArray.Length} componentes de primer nivel")

            For Each rootCompObj In rootComponentsArray
                ' Processing the UI queue between top-level components keeps the host responsive
                ' during long exports.
                PumpUiDuringGlbExport(False)
                Dim rootComp As Component2 = TryCast(rootCompObj, Component2)

                ' IsExportableComponentOccurrence also returns False for entries that are not
                ' Component2, which filters out null casts.
                If IsExportableComponentOccurrence(rootComp) Then
                    Debug.Print($"Procesando componente de primer nivel: {rootComp.Name2}")

                    ' Procesar recursivamente este componente y sus subcomponentes
                    Dim componentIndex As Integer = ProcessComponentHierarchically(rootComp, hierarchicalNodes,
                                                                                     uniqueComponents, processedComponents,
                                                                                     currentIndex, rootAppearanceMaterial,
                                                                                     deduplicationContext)

                    ' Si el componente no estaba ya procesado, agregarlo como hijo del ensamblaje principal
                    If componentIndex >= 0 Then
                        mainAssemblyNode.Children.Add(componentIndex)
                        Debug.Print($"Agregado {rootComp.Name2} como hijo del ensamblaje principal con índice {componentIndex}")
                        ' Resynchronizing with the list length makes currentIndex the next free
                        ' position, however many descendant nodes the recursive call appended.
                        currentIndex = hierarchicalNodes.Count
                    End If
                End If
            Next

            Debug.Print($"Ensamblaje principal tiene {mainAssemblyNode.Children.Count} hijos: [{String.Join(", ", mainAssemblyNode.Children)}]")
        End If

        ' NO agregamos el ensamblaje principal como hijo del nodo "current"

        LastDuplicateOccurrencesSkipped += deduplicationContext.SkippedDuplicates
        ' These totals are added to class-level counters and are not reset here, so they
        ' accumulate across calls.
        LastOccurrencesWithoutPersistentReference += deduplicationContext.MissingPersistentReferences
        Debug.Print($"[PRIVORIX DEDUP] Ocurrencias duplicadas omitidas: {deduplicationContext.SkippedDuplicates}")

        ' Retornar ambas listas
        Return New Tuple(Of List(Of HierarchicalNode), List(Of UniqueComponent))(hierarchicalNodes, uniqueComponents)
    End Function

    ''' <summary>
    ''' Builds the same two-root tree, but starts from the children of an in-context subassembly
    ''' component instead of the document's top-level components.
    ''' </summary>
    Private Function ProcessAssemblyHierarchyFromContextComponent(swAssembly As AssemblyDoc,
                                                                  contextComponent As Component2,
                                                                  occurrenceReferenceModel As ModelDoc2,
                                                                  documentReferenceModel As ModelDoc2) As Tuple(Of List(Of HierarchicalNode), List(Of UniqueComponent))
        Dim hierarchicalNodes As New List(Of HierarchicalNode)
        Dim uniqueComponents As New List(Of UniqueComponent)
        Dim processedComponents As New Dictionary(Of String, UniqueComponent)

        Dim currentIndex As Integer = 0
        Dim currentNode As New HierarchicalNode With {
            .Index = currentIndex,
            .Name = "current",
            .IsAssembly = True
        }
        hierarchicalNodes.Add(currentNode)
        currentIndex += 1

        Dim assemblyName As String = Path.GetFileNameWithoutExtension(CObj(swAssembly).GetPathName())
        Dim assemblyNode As New HierarchicalNode With {
            .Index = currentIndex,
            .Name = assemblyName,
            .IsAssembly = True
        }
        hierarchicalNodes.Add(assemblyNode)
        currentIndex += 1

        Dim appearanceContextModel As ModelDoc2 = GetAppearanceContextModel(Nothing)
        Dim rootAppearanceMaterial As MaterialDescriptor = Nothing
        If UsarTexturasNivelEnsamblaje Then
            rootAppearanceMaterial = GetRootAssemblyAppearanceMaterial(appearanceContextModel)
            ' When the assembly has no root appearance, the appearance applied to the context
            ' component as a whole is used instead.
            If rootAppearanceMaterial Is Nothing Then
                Dim contextAppearanceMaterial As MaterialDescriptor =
                    GetWholeComponentAssemblyAppearanceMaterial(contextComponent, appearanceContextModel)
                If contextAppearanceMaterial IsNot Nothing Then rootAppearanceMaterial = contextAppearanceMaterial
            End If
        End If

        Dim childObjects As Object = Nothing
        Try
            childObjects = contextComponent.GetChildren()
        Catch ex As Exception
            Debug.Print("No se pudieron obtener hijos del subensamblaje en contexto: " & ex.Message)
        End Try

        Dim childrenArray As Object() = TryCast(childObjects, Object())
        ' If the component yields no children, the function falls back to building from the
        ' subassembly document. In that case persistent references are resolved against
        ' documentReferenceModel rather than occurrenceReferenceModel.
        If childrenArray Is Nothing OrElse childrenArray.Length = 0 Then
            Debug.Print("No hay hijos disponibles desde el contexto raíz; se usa el documento del subensamblaje como respaldo.")
            Return ProcessAssemblyHierarchy(swAssembly, documentReferenceModel)
        End If

        Debug.Print($"Procesando subensamblaje desde contexto raíz: {contextComponent.Name2}")
        ' Indexing starts at the context component's children, so keys and paths are relative to
        ' that level, not to the top assembly.
        Dim deduplicationContext = CreateOccurrenceDeduplicationContext(occurrenceReferenceModel, childrenArray)
        For Each childObj In childrenArray
            PumpUiDuringGlbExport(False)
            Dim swComp As Component2 = TryCast(childObj, Component2)
            If IsExportableComponentOccurrence(swComp) Then
                Dim idx As Integer = ProcessComponentHierarchically(swComp, hierarchicalNodes, uniqueComponents,
                                                                    processedComponents, currentIndex, rootAppearanceMaterial,
                                                                    deduplicationContext)
                If idx >= 0 Then
                    assemblyNode.Children.Add(idx)
                    ' As in the document-based path, the next index follows the current node count
                    ' after each accepted child subtree.
                    currentIndex = hierarchicalNodes.Count
                End If
            End If
        Next

        LastDuplicateOccurrencesSkipped += deduplicationContext.SkippedDuplicates
        LastOccurrencesWithoutPersistentReference += deduplicationContext.MissingPersistentReferences
        Debug.Print($"[PRIVORIX DEDUP] Ocurrencias duplicadas omitidas en contexto: {deduplicationContext.SkippedDuplicates}")
        Return New Tuple(Of List(Of HierarchicalNode), List(Of UniqueComponent))(hierarchicalNodes, uniqueComponents)
    End Function

End Class
