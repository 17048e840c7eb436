Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports PRIVORIX
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.StandIn
Imports Xunit

' Jobs P1-P7 of the GLB exporter on the example's models (examples/PRIVORIXExample/models) and on
' small models written here, read back from the GLB files it writes.
Public Class ExportTests
    Implements IDisposable

    Private ReadOnly app As New SldWorksClass()
    ''' <summary>
    ''' Duplication into the project folder is off, so each GLB is written only where the test asks.
    ''' </summary>
    Private ReadOnly exporter As New PRIVORIXExport() With {.swApp = app, .DuplicateGeneratedGlbIntoProjectFolder = False}
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own folder, deleted in
    ''' Dispose.
    ''' </summary>
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "privorix_tests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(work)
        ' Cleared so the Draco tool is not found unless a test sets it; environment variables are
        ' process-wide, so an earlier test's value would otherwise carry over.
        Environment.SetEnvironmentVariable("PLOTT3D_DRACO_CLI", Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(work, True)
    End Sub

    Private Shared ReadOnly RepoRoot As String = FindRoot()

    ''' <summary>
    ''' Walks up from the output folder until it finds All.sln; with none on the way, Parent becomes
    ''' Nothing and the loop throws.
    ''' </summary>
    Private Shared Function FindRoot() As String
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(dir.FullName, "All.sln"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function

    Private Function Open(file As String) As ModelDocument
        Dim errors, warnings As Integer
        ' Relative names are the example models; rooted paths, such as those Write returns, are
        ' used as given.
        Dim full = If(Path.IsPathRooted(file), file, Path.Combine(RepoRoot, "examples", "PRIVORIXExample", "models", file))
        Return CType(app.OpenDoc6(full, 0, 0, "", errors, warnings), ModelDocument)
    End Function

    Private Function Write(name As String, json As String) As String
        Dim target = Path.Combine(work, name)
        ' Single quotes become double so JSON can be written inside VB literals, and {models}
        ' becomes the example models folder with forward slashes, which JSON strings take without
        ' escaping.
        File.WriteAllText(target, json.Replace("'", """").Replace("{models}", Path.Combine(RepoRoot, "examples", "PRIVORIXExample", "models").Replace("\", "/")))
        Return target
    End Function

    ''' <summary>Checks the GLB 2.0 layout (header, a JSON then a BIN chunk, both 4-byte aligned)
    ''' and returns its JSON.</summary>
    Private Shared Function ReadGlb(glbPath As String) As JObject
        Dim bytes = File.ReadAllBytes(glbPath)
        ' Header: the GLB magic, version 2, then the total length, which must equal the file size.
        Assert.Equal(&H46546C67UI, BitConverter.ToUInt32(bytes, 0))
        Assert.Equal(2UI, BitConverter.ToUInt32(bytes, 4))
        Assert.Equal(CUInt(bytes.Length), BitConverter.ToUInt32(bytes, 8))
        ' The first chunk starts at byte 12: its length, then its type, which must be JSON, then
        ' its data from byte 20.
        Dim jsonLength = BitConverter.ToInt32(bytes, 12)
        Assert.Equal(&H4E4F534AUI, BitConverter.ToUInt32(bytes, 16))
        ' The second chunk's header follows the JSON data, so for a 1000-byte JSON its length sits
        ' at byte 1020 and its type at 1024.
        Dim binLength = BitConverter.ToInt32(bytes, 20 + jsonLength)
        Assert.Equal(&H4E4942UI, BitConverter.ToUInt32(bytes, 24 + jsonLength))
        Assert.Equal(0, jsonLength Mod 4)
        Assert.Equal(0, binLength Mod 4)
        ' 12 header bytes plus two 8-byte chunk headers make the 28; no bytes may follow the BIN
        ' chunk.
        Assert.Equal(bytes.Length, 28 + jsonLength + binLength)
        Return JObject.Parse(Encoding.UTF8.GetString(bytes, 20, jsonLength))
    End Function

    Private Shared Function Node(gltf As JObject, name As String) As JObject
        ' Single fails if no node, or more than one, carries the name.
        Return gltf("nodes").Cast(Of JObject)().Single(Function(n) CStr(n("name")) = name)
    End Function

    Private Shared Function Translation(node As JObject) As Double()
        If node("translation") IsNot Nothing Then Return node("translation").Select(Function(v) CDbl(v)).ToArray()
        ' A glTF matrix is column-major, so elements 12 to 14 are the translation.
        Return node("matrix").Skip(12).Take(3).Select(Function(v) CDbl(v)).ToArray()
    End Function

    Private Shared Sub AssertVector(expected As Double(), actual As Double())
        Assert.Equal(expected.Length, actual.Length)
        For index = 0 To expected.Length - 1
            ' Compared to four decimal places, so float rounding in the file does not fail the
            ' check.
            Assert.Equal(expected(index), actual(index), 4)
        Next
    End Sub

    <Fact>
    Public Sub ExportModelToGlb_Part_MeshesAndMaterialsComeFromTheFile()
        Dim glb = exporter.ExportModelToGlb(Open("placa.sldprt"), Path.Combine(work, "placa.glb"), False)

        Dim gltf = ReadGlb(glb)
        ' Nodes come out as a root named current, then the part.
        Assert.Equal({"current", "placa"}, gltf("nodes").Select(Function(n) CStr(n("name"))))
        Assert.Single(gltf("meshes"))
        ' The face with its own appearance gets its own primitive: 4 corners of the 6 kept apart.
        Dim primitives = gltf("meshes")(0)("primitives")
        Assert.Equal({20, 4}, primitives.Select(Function(p) CInt(gltf("accessors")(CInt(p("attributes")("POSITION")))("count"))))
        Dim materials = gltf("materials").ToDictionary(Function(m) CStr(m("name")), Function(m) m("pbrMetallicRoughness")("baseColorFactor").Select(Function(v) CDbl(v)).ToArray())
        ' Each byte of the appearance colour is divided by 255 for baseColorFactor, with alpha 1.
        AssertVector({&H20 / 255.0, &H50 / 255.0, &HC0 / 255.0, 1}, materials("azul brillante"))
        AssertVector({&HD0 / 255.0, &H20 / 255.0, &H20 / 255.0, 1}, materials("rojo"))
        ' Accessor 1's max is the part's upper corner.
        AssertVector({0.2, 0.1, 0.02}, gltf("accessors")(1)("max").Select(Function(v) CDbl(v)).ToArray())
    End Sub

    <Fact>
    Public Sub ExportModelToGlb_Assembly_RepeatedPartSharesItsMeshAndSuppressedIsLeftOut()
        Dim glb = exporter.ExportModelToGlb(Open("conjunto.sldasm"), Path.Combine(work, "conjunto.glb"), False)

        Dim gltf = ReadGlb(glb)
        ' No node is made for the suppressed component, so only these five appear.
        Assert.Equal({"current", "conjunto", "placa-1", "tornillo-1", "tornillo-2"}, gltf("nodes").Select(Function(n) CStr(n("name"))))
        ' The assembly node's children are nodes 2 to 4, its three components.
        Assert.Equal({2, 3, 4}, Node(gltf, "conjunto")("children").Select(Function(c) CInt(c)))
        Assert.Equal(2, gltf("meshes").Count())
        ' Both screws point at mesh 1, so the repeated part's geometry is written once.
        Assert.Equal(1, CInt(Node(gltf, "tornillo-1")("mesh")))
        Assert.Equal(1, CInt(Node(gltf, "tornillo-2")("mesh")))
        AssertVector({0.15, 0.05, 0.02}, Translation(Node(gltf, "tornillo-2")))
        ' The two screws have different names, so neither counts as a duplicate occurrence.
        Assert.Equal(0, exporter.LastDuplicateOccurrencesSkipped)
    End Sub

    <Fact>
    Public Sub ExportModelToGlbExploded_MovesComponentsByTheViewsSteps()
        Dim model = Open("conjunto.sldasm")
        ' Lower case on purpose: the view is matched ignoring case and reported as ExplView1
        ' below.
        exporter.NombreVistaExplosionadaSeleccionada = "explview1"

        Dim gltf = ReadGlb(exporter.ExportModelToGlbExploded(model, Path.Combine(work, "explosionado.glb")))

        ' The plate stays put; tornillo-2 goes from 0.15, 0.05, 0.02 to 0.2, 0.05, 0.12, an offset
        ' of 0.05 in x and 0.1 in z.
        AssertVector({0, 0, 0}, Translation(Node(gltf, "placa-1")))
        AssertVector({0.05, 0.05, 0.12}, Translation(Node(gltf, "tornillo-1")))
        AssertVector({0.2, 0.05, 0.12}, Translation(Node(gltf, "tornillo-2")))
        Assert.Equal("ExplView1", exporter.UltimaVistaExplosionadaExportada)
        ' Two transformations, one for each moved screw.
        Assert.Equal(2, exporter.UltimasTransformacionesExplosionadasAplicadas)
        ' After the export the model shows no exploded view, so it is left collapsed.
        Assert.Equal("", model.ShownExplodedView)
        ' A view the configuration lacks, and a part, are refused before anything is written.
        exporter.NombreVistaExplosionadaSeleccionada = "Otra"
        Assert.Throws(Of InvalidOperationException)(Function() exporter.ExportModelToGlbExploded(model, Path.Combine(work, "otra.glb")))
        Assert.Throws(Of InvalidOperationException)(Function() exporter.ExportModelToGlbExploded(Open("placa.sldprt"), Path.Combine(work, "pieza.glb")))
        ' Checked for the first refusal, whose output path no other call uses.
        Assert.False(File.Exists(Path.Combine(work, "otra.glb")))
    End Sub

    <Fact>
    Public Sub ExportModelToGlbWithExplodedAnimation_AnimatesTheMovedNodesFromTheirAssembledPose()
        ' No view is chosen on this test's exporter, and the animation still takes ExplView1.
        Dim gltf = ReadGlb(exporter.ExportModelToGlbWithExplodedAnimation(Open("conjunto.sldasm"), Path.Combine(work, "animado.glb")))

        Dim animation = gltf("animations").Single()
        Assert.Equal("PRIVORIX - ExplView1", CStr(animation("name")))
        ' Only nodes 3 and 4, the screws, get channels; the plate at node 2 is not animated.
        Assert.Equal({"3 translation", "4 translation"}, animation("channels").Select(Function(c) $"{c("target")("node")} {c("target")("path")}"))
        ' Outside the animation tornillo-2 keeps its assembled translation, not the exploded one.
        AssertVector({0.15, 0.05, 0.02}, Translation(Node(gltf, "tornillo-2")))
        Dim output = gltf("accessors")(CInt(animation("samplers")(1)("output")))
        ' Two keyframes: the assembled pose first, the exploded pose last.
        Assert.Equal(2, CInt(output("count")))
        Assert.Equal("ExplView1", CStr(gltf("extras")("privorixExplodedView")("name")))

        ' A subassembly the view moves: its parts start where the assembled GLB puts them and end
        ' where the exploded one does, the group itself not moved a second time.
        Write("soporte.sldasm", "{'components': [{'name': 'eje-1', 'path': '{models}/tornillo.sldprt'}," &
              " {'name': 'eje-2', 'path': '{models}/tornillo.sldprt', 'transform': [1,0,0, 0,1,0, 0,0,1, 0.05,0,0, 1]}]}")
        ' soporte-1 sits 0.1 up in y, and its view's single step moves it 0.1 along x.
        Dim top = Write("top.sldasm", "{'components': [{'name': 'soporte-1', 'path': 'soporte.sldasm', 'transform': [1,0,0, 0,1,0, 0,0,1, 0,0.1,0, 1]}]," &
                        " 'explodedViews': [{'name': 'V1', 'steps': [{'name': 'P1', 'components': ['soporte-1'], 'translation': [0.1, 0, 0]}]}]}")
        Dim assembledGlb = exporter.ExportModelToGlb(Open(top), Path.Combine(work, "montado.glb"), False)
        Dim explodedGlb = exporter.ExportModelToGlbExploded(Open(top), Path.Combine(work, "explosionado.glb"))
        Dim animatedGlb = exporter.ExportModelToGlbWithExplodedAnimation(Open(top), Path.Combine(work, "animado_sub.glb"))
        ' eje-2's 0.05 in x plus soporte-1's 0.1 in y gives 0.05, 0.1, 0.
        AssertVector({0.05, 0.1, 0}, WorldPosition(assembledGlb, "soporte-1/eje-2", 0))
        AssertVector(WorldPosition(assembledGlb, "soporte-1/eje-2", 0), WorldPosition(animatedGlb, "soporte-1/eje-2", 0))
        ' The step adds 0.1 to x: 0.15, 0.1, 0.
        AssertVector({0.15, 0.1, 0}, WorldPosition(explodedGlb, "soporte-1/eje-2", 0))
        AssertVector(WorldPosition(explodedGlb, "soporte-1/eje-2", 0), WorldPosition(animatedGlb, "soporte-1/eje-2", 1))
    End Sub

    ''' <summary>Where the node named stands at the animation's first (0) or last (1) keyframe: its
    ''' own and its ancestors' translations, an animated one read from the BIN chunk.</summary>
    Private Shared Function WorldPosition(glbPath As String, nodeName As String, keyframe As Integer) As Double()
        Dim gltf = ReadGlb(glbPath)
        Dim bytes = File.ReadAllBytes(glbPath)
        ' BIN data starts after the 12-byte header, the 8-byte JSON chunk header, the JSON and the
        ' 8-byte BIN chunk header: 28 plus the JSON length.
        Dim binStart = 28 + BitConverter.ToInt32(bytes, 12)
        Dim nodes = gltf("nodes").Cast(Of JObject)().ToList()
        Dim index = nodes.FindIndex(Function(n) CStr(n("name")) = nodeName)
        ' Only translations are summed, so the result holds for hierarchies without rotation or
        ' scale.
        Dim position = {0.0, 0.0, 0.0}
        While index >= 0
            Dim current = index
            Dim local = {0.0, 0.0, 0.0}
            ' An animated translation takes precedence over the node's static one.
            Dim channel = gltf.SelectTokens("animations[*].channels[*]").FirstOrDefault(Function(c) CInt(c("target")("node")) = current AndAlso CStr(c("target")("path")) = "translation")
            If channel IsNot Nothing Then
                Dim accessor = gltf("accessors")(CInt(gltf("animations")(0)("samplers")(CInt(channel("sampler")))("output")))
                ' Each keyframe is three 4-byte floats, so keyframe k starts 12 times k bytes into
                ' the output data.
                Dim offset = binStart + CInt(gltf("bufferViews")(CInt(accessor("bufferView")))("byteOffset")) + 12 * keyframe
                local = Enumerable.Range(0, 3).Select(Function(i) CDbl(BitConverter.ToSingle(bytes, offset + 4 * i))).ToArray()
            ElseIf nodes(current)("translation") IsNot Nothing OrElse nodes(current)("matrix") IsNot Nothing Then
                local = Translation(nodes(current))
            End If
            position = Enumerable.Range(0, 3).Select(Function(i) position(i) + local(i)).ToArray()
            ' The parent is the node listing this one among its children; the root has none,
            ' FindIndex gives -1 and the loop ends.
            index = nodes.FindIndex(Function(n) n("children") IsNot Nothing AndAlso n("children").Any(Function(c) CInt(c) = current))
        End While
        Return position
    End Function

    <Fact>
    Public Sub CompressExistingGlb_MinifiesThenDracoCompressesThroughGltfTransform()
        Dim glb = exporter.ExportModelToGlb(Open("conjunto.sldasm"), Path.Combine(work, "conjunto.glb"), False)

        ' An empty output path gives the input's name with _comprimido, in the same folder.
        Dim minified = exporter.CompressExistingGlb(glb, "", False)
        Assert.Equal(Path.Combine(work, "conjunto_comprimido.glb"), minified)
        Assert.True(exporter.LastGlbWasNormalized)
        ' Draco is not found because the constructor cleared its variable, so only the minifying
        ' step runs.
        Assert.False(exporter.LastDracoWasFound)
        Assert.Contains("Draco no encontrado", exporter.LastCompressionStatusMessage)
        ReadGlb(minified)
        Dim bytes = File.ReadAllBytes(minified)
        ' TrimEnd drops the space padding that aligns the JSON chunk to 4 bytes before checking it
        ' is all on one line.
        Dim jsonText = Encoding.UTF8.GetString(bytes, 20, BitConverter.ToInt32(bytes, 12)).TrimEnd()
        Assert.DoesNotContain(vbLf, jsonText)

        ' The gltf-transform tool is expected under the repository's .tools folder, and node must
        ' be on PATH, or First throws.
        Dim tool = Path.Combine(RepoRoot, ".tools", "draco", "node_modules", ".bin", "gltf-transform")
        Dim node = Environment.GetEnvironmentVariable("PATH").Split(Path.PathSeparator).Select(Function(d) Path.Combine(d, "node")).First(Function(p) File.Exists(p))
        Environment.SetEnvironmentVariable("PLOTT3D_DRACO_CLI", tool)
        Environment.SetEnvironmentVariable("PLOTT3D_NODE_EXE", node)
        Dim draco = exporter.CompressExistingGlb(glb, Path.Combine(work, "draco.glb"), False)
        ' The status message becomes the failure text if Draco was not applied.
        Assert.True(exporter.LastDracoWasApplied, exporter.LastCompressionStatusMessage)
        Assert.Equal(tool, exporter.LastDracoCliPath)
        Dim compressed = ReadGlb(draco)
        Assert.Contains("KHR_draco_mesh_compression", compressed("extensionsUsed").Select(Function(e) CStr(e)))
        ' Compression keeps all five nodes.
        Assert.Equal(5, compressed("nodes").Count())

        ' A tool that writes more to its error stream than a pipe holds, then copies its input.
        Dim ruidoso = Path.Combine(work, "ruidoso.sh")
        ' The script fills its error stream before copying argument 2 to argument 3; if the
        ' exporter did not read that stream while waiting, the script would stay blocked and the
        ' 60-second wait below would fail.
        File.WriteAllText(ruidoso, "#!/bin/sh" & vbLf & "head -c 200000 /dev/zero | tr '\0' . >&2" & vbLf & "cp ""$2"" ""$3""" & vbLf)
        ' chmod makes the script runnable, so this part expects a Unix-like system.
        Process.Start("chmod", "+x " & ruidoso).WaitForExit()
        Environment.SetEnvironmentVariable("PLOTT3D_DRACO_CLI", ruidoso)
        Dim compresion = Task.Run(Function() exporter.CompressExistingGlb(glb, Path.Combine(work, "ruidoso.glb"), False))
        Assert.True(compresion.Wait(TimeSpan.FromSeconds(60)))
        ' The plain copy is no smaller than the input, so the status reports no improvement.
        Assert.Contains("no mejoro", exporter.LastCompressionStatusMessage)

        File.WriteAllText(Path.Combine(work, "modelo.txt"), "glTF")
        ' A file not named .glb is refused even though it holds the text glTF.
        Assert.Throws(Of ArgumentException)(Function() exporter.CompressExistingGlb(Path.Combine(work, "modelo.txt"), "", False))
        Assert.Throws(Of FileNotFoundException)(Function() exporter.CompressExistingGlb(Path.Combine(work, "falta.glb"), "", False))
        ' Writing the output over the input is refused.
        Assert.Throws(Of ArgumentException)(Function() exporter.CompressExistingGlb(glb, glb, False))
    End Sub

    <Fact>
    Public Sub OpenStartAndModelProperties_ReadThePart()
        Dim started = exporter.StartSolidWorks()
        ' StartSolidWorks gives back a visible application.
        Assert.True(started.Visible)

        Dim swFile = exporter.OpenSolidWorksFile(started, Path.Combine(RepoRoot, "examples", "PRIVORIXExample", "models", "placa.sldprt"))
        Assert.Equal("part", swFile.DocumentType)
        Assert.Equal("placa", swFile.FileName)
        ' The opened document becomes the active one.
        Assert.Same(swFile.Model, started.ActiveDoc)
        Dim message As String = ""
        ' In this overload a missing file gives Nothing and a message naming the file instead of
        ' an exception.
        Assert.Null(exporter.OpenSolidWorksFile(started, Path.Combine(work, "falta.sldprt"), True, message))
        Assert.Contains("falta.sldprt", message)

        Dim props = New SolidWorksModelManager().GetModelProperties(swFile.Model)
        Assert.Equal("Placa base", props.GeneralProperties("Descripcion"))
        ' Configuration properties are kept apart from the general ones, keyed by configuration
        ' name.
        Assert.Equal("PL-200", props.Configurations("Default").Properties("Codigo"))
        Assert.Equal(".sldprt", props.Extension)
    End Sub

    <Fact>
    Public Sub IgsExport_WithoutALicensedSerial_RefusesAndWritesNothing()
        Dim model = Open("placa.sldprt")

        exporter.IgsExport()

        ' Without a licensed serial the access check fails, so the export stops after one message
        ' and writes no IGS file.
        Assert.False(exporter.ComprobarAcceso())
        ' app.Messages collects each message shown through the application.
        Assert.Equal({"No tienes permiso para usar este addin, ponte en contacto con soporte"}, app.Messages)
        Assert.False(File.Exists(Path.ChangeExtension(model.PathName, ".igs")))
    End Sub

    <Fact>
    Public Sub DrawingViewsMaterialNodeHasFaceAndExecute()
        ' A drawing with one sheet and two views of the same type.
        Dim drawing = Open(Write("plano.slddrw", "{'sheets': [{'name': 'Hoja1', 'views': [" &
                                 "{'name': 'Alzado', 'type': 7}, {'name': 'Isometrica1', 'type': 7}]}]}"))

        ' Selects the Isometrica1 view, sets the view and standard-view names, rebuilds once and
        ' turns on default alignment for every view, as checked below.
        exporter.VIEWNAMECHANGE_GALVOTO(drawing)

        Assert.Equal("Isometrica1", CType(drawing.SelectedObject, View).GetName2())
        Assert.Equal("ISO_V2", drawing.CurrentView)
        Assert.Equal("ISO_V2", drawing.StandardViewsName)
        Assert.Equal(1, drawing.RebuildCount)
        Assert.True(drawing.DrawingViews().SelectMany(Function(s) s).All(Function(v) v.DefaultAlignment))
        Assert.Throws(Of ArgumentNullException)(Sub() exporter.organizar_vistas_de_dibujo(Nothing))
        ' Without a model, a drawing file that does not open is told as no document.
        exporter.VIEWNAMECHANGE_GALVOTO(Nothing)
        ' The earlier run on the drawing left no message; only this one is recorded.
        Assert.Equal({"No existe documento activo."}, app.Messages)

        Dim part = Open("placa.sldprt")
        Dim appearances = CType(part.Extension.GetRenderMaterials2(1, Nothing), Object())
        ' Of the part's two appearances, the whole-model one covers no face and the face one does.
        Assert.Equal({False, True}, appearances.Select(Function(a) exporter.HasFace(CType(a, RenderMaterial))))
        ' The material node reads its findings out to the debug output: last, the body's material
        ' name and its RGB (the whole-model appearance's colour here).
        Dim salida As New StringWriter()
        Dim oyente As New TextWriterTraceListener(salida)
        ' Debug.Listeners is shared by the whole process, so the listener is removed in Finally.
        Debug.Listeners.Add(oyente)
        Try
            exporter.CREAR_NODO_MATERIAL_GLB()
        Finally
            Debug.Listeners.Remove(oyente)
        End Try
        ' Split on both line-break characters, dropping the empty pieces this leaves.
        Dim lineas = salida.ToString().Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("Material encontrado: AISI 304", lineas.Last(Function(l) l.StartsWith("Material encontrado")))
        AssertVector({&H20 / 255.0, &H50 / 255.0, &HC0 / 255.0}, lineas.Last(Function(l) l.StartsWith("RGB: ")).Substring(5).Split(","c).Select(Function(v) CDbl(v)).ToArray())

        ' With swApp set Execute returns an empty string, and afterwards swApp is Nothing, so the
        ' next call reports its absence.
        Assert.Equal("", exporter.Execute(""))
        Assert.Null(exporter.swApp)
        Assert.Contains("PRIVORIXExport.swApp == null", exporter.Execute(""))
    End Sub

    <Fact>
    Public Sub ExportModelToGlb_32BitIndicesAfterAnOdd16BitListStartOn4Bytes()
        ' One triangle (3 16-bit indices, 6 bytes), then a part of 21846 separate triangles
        ' (65538 vertices, so 32-bit indices).
        Write("chico.sldprt", "{'bodies': [{'name': 'B', 'faces': [{'name': 'F', 'triangles': [0,0,0, 1,0,0, 0,1,0]}]}]}")
        Dim triangulos As New StringBuilder()
        ' 21846 triangles of 3 separate vertices make 65538, above the 65535 a 16-bit index can
        ' reach.
        For k = 0 To 21845
            ' Invariant culture writes a point as decimal separator, as JSON needs.
            Dim x = (k * 0.001).ToString(Globalization.CultureInfo.InvariantCulture)
            triangulos.Append(If(k = 0, "", ",")).Append($"{x},0,0, {x},0.001,0, {x},0,0.001")
        Next
        Write("grande.sldprt", "{'bodies': [{'name': 'B', 'faces': [{'name': 'F', 'triangles': [" & triangulos.ToString() & "]}]}]}")
        Dim assembly = Write("mezcla.sldasm", "{'components': [{'name': 'chico-1', 'path': 'chico.sldprt'}, {'name': 'grande-1', 'path': 'grande.sldprt'}]}")

        Dim gltf = ReadGlb(exporter.ExportModelToGlb(Open(assembly), Path.Combine(work, "mezcla.glb"), False))

        Dim indices = gltf("meshes").Select(Function(m) gltf("accessors")(CInt(m("primitives")(0)("indices"))))
        ' 5123 and 5125 are glTF's 16-bit and 32-bit unsigned index types: chico's three vertices
        ' fit in 16 bits, grande's do not.
        Assert.Equal({5123, 5125}, indices.Select(Function(a) CInt(a("componentType"))))
        ' The 6 bytes of 16-bit indices would leave the next list at offset 6; its start must be
        ' padded to a multiple of 4.
        Assert.All(indices, Sub(a) Assert.Equal(0, (CInt(gltf("bufferViews")(CInt(a("bufferView")))("byteOffset")) + CInt(a("byteOffset"))) Mod 4))
    End Sub

    <Fact>
    Public Sub ExportModelToGlb_SkipsARepeatedOccurrenceOfTheSameComponent()
        ' Same name and file twice, differing only in the second one's 0.1 offset in x.
        Dim assembly = Write("doble.sldasm", "{'components': [{'name': 'tornillo-1', 'path': '{models}/tornillo.sldprt'}," &
                             " {'name': 'tornillo-1', 'path': '{models}/tornillo.sldprt', 'transform': [1,0,0, 0,1,0, 0,0,1, 0.1,0,0, 1]}]}")

        Dim gltf = ReadGlb(exporter.ExportModelToGlb(Open(assembly), Path.Combine(work, "doble.glb"), False))

        Assert.Equal(1, exporter.LastDuplicateOccurrencesSkipped)
        Assert.Equal({"current", "doble", "tornillo-1"}, gltf("nodes").Select(Function(n) CStr(n("name"))))
        ' The first occurrence is kept, at the origin, and the offset one dropped.
        AssertVector({0, 0, 0}, Translation(Node(gltf, "tornillo-1")))
    End Sub

    <Theory>
    <InlineData("[51, 102, 255, 1, 1, 0.5, 0.4, 0.25, 0]", 0.2, 0.4, 1.0, 0.75)>
    <InlineData("[0.25, 0.5, 0.75, 1, 1, 0.5, 0.4, 0, 0]", 0.25, 0.5, 0.75, 1.0)>
    Public Sub ExportModelToGlb_MaterialColourIsNormalisedToUnitRange(values As String, r As Double, g As Double, b As Double, alpha As Double)
        ' The first row's 51, 102, 255 come out divided by 255 (0.2, 0.4, 1.0), the second row's
        ' values below 1 stay; alpha is 1 minus the eighth value, 0.25 giving 0.75 and 0 giving 1.
        Dim part = Write("color.sldprt", "{'material': {'name': 'color', 'values': " & values & "}, 'bodies': [{'name': 'B', 'faces': [" &
                         "{'name': 'F', 'triangles': [0,0,0, 1,0,0, 0,1,0]}]}]}")

        Dim gltf = ReadGlb(exporter.ExportModelToGlb(Open(part), Path.Combine(work, "color.glb"), False))

        AssertVector({r, g, b, alpha}, gltf("materials")(0)("pbrMetallicRoughness")("baseColorFactor").Select(Function(v) CDbl(v)).ToArray())
    End Sub

    <Theory>
    <InlineData("magic")>
    <InlineData("version")>
    <InlineData("chunk")>
    <InlineData("nojson")>
    Public Sub CompressExistingGlb_RejectsAnInvalidGlb(fault As String)
        Dim bytes As New List(Of Byte)
        ' Builds a small GLB and spoils one field per case: the magic, the version (1 instead of
        ' 2), the JSON chunk length (400, past the end) or the first chunk's type (BIN instead of
        ' JSON).
        bytes.AddRange(BitConverter.GetBytes(If(fault = "magic", &H12345678UI, &H46546C67UI)))
        bytes.AddRange(BitConverter.GetBytes(If(fault = "version", 1UI, 2UI)))
        ' The declared total is 28: 12 header bytes, an 8-byte chunk header and 8 bytes of JSON.
        bytes.AddRange(BitConverter.GetBytes(28UI))
        bytes.AddRange(BitConverter.GetBytes(If(fault = "chunk", 400UI, 8UI)))
        bytes.AddRange(BitConverter.GetBytes(If(fault = "nojson", &H4E4942UI, &H4E4F534AUI)))
        ' "{}" padded with spaces to 8 bytes, a multiple of 4.
        bytes.AddRange(Encoding.ASCII.GetBytes("{}      "))
        Dim glb = Path.Combine(work, "malo.glb")
        File.WriteAllBytes(glb, bytes.ToArray())
        ' Working copies in the temp folder are counted before the call, so a copy left behind by
        ' the failure shows up below.
        Dim copiasDeTrabajo = Directory.GetFiles(Path.GetTempPath(), "privorix_glb_work_*").Length

        Assert.Throws(Of InvalidDataException)(Function() exporter.CompressExistingGlb(glb, "", False))
        ' Nothing is written under the default output name.
        Assert.False(File.Exists(Path.Combine(work, "malo_comprimido.glb")))
        Assert.Equal(copiasDeTrabajo, Directory.GetFiles(Path.GetTempPath(), "privorix_glb_work_*").Length)
    End Sub

End Class
