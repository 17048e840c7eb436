' Example for PRIVORIX: starts the CAD host (the stand-in in stubs/SolidWorks), opens the model file
' given on the command line and writes its GLB into the output folder; for an assembly with an
' exploded view also the exploded and the animated GLB. Prints each path and the diagnostics.
Imports PRIVORIX
Imports SolidWorks.Interop.sldworks

''' <summary>
''' Drives one PRIVORIXExport run: the exporter starts the CAD host, opens the first argument's file
''' and writes the plain GLB to the output folder, which is the temp folder when there is no second
''' argument. For an assembly whose active configuration has an exploded view, it also writes the
''' exploded and the animated GLB. Last, it compresses the plain GLB. Informe reads the exporter's
''' Last* properties, so each call must come right after the export it reports on. Exit code 1 means
''' no file argument; 2 means the file did not open.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Uso: PRIVORIXExample.exe <archivo .sldprt/.sldasm> [carpeta de salida]")
            Return 1
        End If
        Dim salida As String = If(args.Length > 1, args(1), IO.Path.GetTempPath())
        Dim nombre As String = IO.Path.GetFileNameWithoutExtension(args(0))
        Dim exportador As New PRIVORIXExport()
        exportador.swApp = exportador.StartSolidWorks()
        Dim swFile = exportador.OpenSolidWorksFile(exportador.swApp, IO.Path.GetFullPath(args(0)))
        If swFile Is Nothing Then Return 2
        Dim model As ModelDoc2 = swFile.Model
        Console.WriteLine($"Modelo: {swFile.FullName} ({swFile.DocumentType})")

        Dim glb = exportador.ExportModelToGlb(model, IO.Path.Combine(salida, nombre & ".glb"), False)
        Informe("GLB", glb, exportador)

        ' For a part the TryCast to AssemblyDoc gives Nothing, ?. then yields Nothing, and the
        ' exploded exports are skipped.
        Dim vistas = TryCast(TryCast(model, AssemblyDoc)?.GetExplodedViewNames2(swFile.Model.ConfigurationManager.ActiveConfiguration.Name), String())
        If vistas IsNot Nothing AndAlso vistas.Length > 0 Then
            ' Only the first exploded view name is handed to the exporter.
            exportador.NombreVistaExplosionadaSeleccionada = vistas(0)
            Informe("GLB explosionado", exportador.ExportModelToGlbExploded(model, IO.Path.Combine(salida, nombre & "_explosionado.glb")), exportador)
            Console.WriteLine($"  Vista {exportador.UltimaVistaExplosionadaExportada}: {exportador.UltimasTransformacionesExplosionadasAplicadas} componente(s) desplazado(s)")
            Informe("GLB animado", exportador.ExportModelToGlbWithExplodedAnimation(model, IO.Path.Combine(salida, nombre & "_animado.glb")), exportador)
        End If

        Informe("GLB comprimido", exportador.CompressExistingGlb(glb, "", False), exportador)
        Return 0
    End Function

    Private Sub Informe(titulo As String, ruta As String, exportador As PRIVORIXExport)
        Console.WriteLine($"{titulo}: {ruta} ({New IO.FileInfo(ruta).Length} bytes)")
        Console.WriteLine($"  gltf-transform: {If(exportador.LastDracoWasFound, exportador.LastDracoCliPath, "no encontrado")}; normalizado: {exportador.LastGlbWasNormalized}; Draco: {exportador.LastDracoWasApplied}")
        Console.WriteLine($"  Ocurrencias duplicadas omitidas: {exportador.LastDuplicateOccurrencesSkipped}; sin referencia persistente: {exportador.LastOccurrencesWithoutPersistentReference}")
        If exportador.LastCompressionStatusMessage <> "" Then Console.WriteLine("  " & exportador.LastCompressionStatusMessage)
    End Sub
End Module
