' Runs one AR export of the active SOLIDWORKS part or assembly. It validates the options, captures
' a snapshot of the model and its component tree, and builds GLB, HTML, preview, QR, PDF and
' tree.json files in a private temp folder. It then uploads them under a per-model R2 prefix,
' publishes meta.json last and purges the Cloudflare cache. Only calls wrapped in EnHiloSolidWorks
' are marshalled to the form's thread; everything else, uploads included, runs on whatever thread
' calls Exportar. Exigir and Fallar abort the run through a private exception, while
' RegistrarError records a failure and lets later steps continue. The result is Ok only when no
' error was recorded.
Imports Newtonsoft.Json.Linq
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Orquesta la exportación AR de un modelo de SOLIDWORKS siguiendo una secuencia estricta por pasos.
''' </summary>
Public Class ExportadorAR

    ''' <summary>
    ''' Components deeper than this are kept as leaves: CapturarNodoComponente stops reading
    ''' children once nivel reaches 30, with the root at level 0.
    ''' </summary>
    Private Const MaxProfundidadArbol As Integer = 30
    ''' <summary>
    ''' Prefix of the per-run folder under the system temp path.
    ''' IntentarObtenerCarpetaTemporalPropia only accepts folders named with this prefix followed by
    ''' 32 hex digits, so the cleanup helpers refuse folders of any other shape.
    ''' </summary>
    Private Const PrefijoTemporal As String = "dalrelio_exportar_"
    ''' <summary>
    ''' Per-file upload cap checked in SubirArtefacto: 255 × 1024 × 1024 = 267,386,880 bytes. A
    ''' larger file is reported as an error and not sent.
    ''' </summary>
    Private Const LimiteSeguroApiR2Bytes As Long = 255L * 1024L * 1024L
    ''' <summary>
    ''' Maximum size of the public meta.json copy read by IntentarLeerMetaWebPublica, 1,048,576
    ''' bytes. It is enforced both on the declared Content-Length and on the bytes actually
    ''' streamed.
    ''' </summary>
    Private Const LimiteMetaWebBytes As Integer = 1024 * 1024

    ''' <summary>
    ''' Se emite informando del progreso con porcentaje y mensaje descriptivo.
    ''' </summary>
    Public Event Progreso(porcentaje As Integer, texto As String)

    ''' <summary>
    ''' Se emite al acabar la exportación con el resultado de la misma.
    ''' </summary>
    Public Event Terminado(resultado As ResultadoExportAR)

    Private ReadOnly _swApp As SldWorks
    Private ReadOnly _modelo As ModelDoc2
    Private ReadOnly _opciones As OpcionesExportAR
    ''' <summary>
    ''' Target used by EnHiloSolidWorks to run SOLIDWORKS calls on the form's thread.
    ''' ValidarEntradas rejects a null one before any such call is made.
    ''' </summary>
    Private ReadOnly _invocador As System.ComponentModel.ISynchronizeInvoke
    ''' <summary>
    ''' Error messages of the run; any entry makes Exportar report Ok = False. RegistrarError drops
    ''' exact duplicates.
    ''' </summary>
    Private ReadOnly _errores As List(Of String)
    ''' <summary>
    ''' Warnings are echoed through Progreso but do not affect Ok, and Exportar does not copy them
    ''' into the result.
    ''' </summary>
    Private ReadOnly _avisos As List(Of String)
    ''' <summary>
    ''' Session keys (see ClaveDocumentoSesion) of documents that appeared while the exporter opened
    ''' files, as detected by RegistrarDocumentosNuevos. CerrarDocumentosPorClaves forgets a key
    ''' once its document is gone, and Exportar's Finally closes whatever is still listed.
    ''' </summary>
    Private ReadOnly _documentosPropiedadExportador As HashSet(Of String)
    ''' <summary>
    ''' Full paths of uploaded temp files whose immediate deletion failed. Exportar's Finally
    ''' retries them once more before it tries to remove the run folder.
    ''' </summary>
    Private ReadOnly _temporalesSubidosPendientes As HashSet(Of String)
    ''' <summary>
    ''' Highest percentage reported so far. Informar never lowers it, so later calls with smaller
    ''' values only change the message text.
    ''' </summary>
    Private _ultimoProgreso As Integer
    ''' <summary>
    ''' Lookup table for Crc32, computed once when the class's shared fields are first initialised.
    ''' </summary>
    Private Shared ReadOnly TablaCrc32 As UInteger() = CrearTablaCrc32()

    ''' <summary>
    ''' Construye el exportador con todas sus dependencias inyectadas.
    ''' </summary>
    ''' <param name="swApp">Instancia de SOLIDWORKS.</param>
    ''' <param name="modelo">Modelo actualmente activo.</param>
    ''' <param name="opciones">Ajustes elegidos en el formulario.</param>
    ''' <param name="invocador">Formulario en cuyo hilo principal se ejecutan las llamadas a SOLIDWORKS.</param>
    Public Sub New(swApp As SldWorks,
                   modelo As ModelDoc2,
                   opciones As OpcionesExportAR,
                   invocador As System.ComponentModel.ISynchronizeInvoke)
        Me._swApp = swApp
        Me._modelo = modelo
        ' A missing options object is replaced by defaults, so ValidarEntradas reports the
        ' specific missing setting rather than failing on a null reference.
        Me._opciones = If(opciones, New OpcionesExportAR())
        Me._invocador = invocador
        Me._errores = New List(Of String)()
        Me._avisos = New List(Of String)()
        ' Both sets compare ignoring case, matching the case-insensitive path and document-key
        ' comparisons used throughout the class.
        Me._documentosPropiedadExportador = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Me._temporalesSubidosPendientes = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' Ejecuta la exportación completa y devuelve el resultado final.
    ''' </summary>
    ''' <returns>Resultado acumulado de la exportación.</returns>
    Public Function Exportar() As ResultadoExportAR
        ' The run is linear: validate, capture context, build local files, upload, then publish
        ' meta.json last. Any Fallar or Exigir jumps to the Finally, which closes auxiliary
        ' documents, reconciles meta.json if uploads had begun, purges the cache and removes the
        ' temp folder.
        Dim resultado As New ResultadoExportAR()
        Dim dirTemp As String = Nothing
        Dim contexto As ContextoModeloAR = Nothing
        Dim rutaQrLocal = String.Empty
        Dim urlMetaLocal As String = Nothing
        ' publicacionIniciada becomes True only after the main GLB reaches R2. Together with
        ' publicacionCompletada it decides whether the Finally must re-publish meta.json to match
        ' what was actually uploaded.
        Dim publicacionIniciada As Boolean = False
        Dim publicacionCompletada As Boolean = False
        ' These stay empty unless the PDF and QR uploads succeed; meta.json takes its pdf and qr
        ' links from them.
        Dim rutaPdfPrincipal As String = String.Empty
        Dim rutaQrPublicado As String = String.Empty
        Dim metaWebLocal As JObject = Nothing
        ' Public URLs of every successful upload, collected for one cache purge at the end. They
        ' may repeat (meta.json is uploaded more than once); PurgarCacheAlFinal removes
        ' duplicates.
        Dim urlsPurgar As New List(Of String)()
        Dim directorioTemporalCreado As Boolean = False

        ' Only the pending-deletion set is reset per run, since the paths it holds only make sense
        ' for this run's temp folder.
        Me._temporalesSubidosPendientes.Clear()

        Try
            ValidarEntradas()
            ' ValidarEntradas has already required the token account to equal IdCliente ignoring
            ' case, so the logged account is the one the files go to.
            If Not String.IsNullOrWhiteSpace(_opciones.IdCuentaTokenAR) Then
                Informar(1, "TOKEN AR activo: subiendo a la cuenta ar-" & _opciones.IdCuentaTokenAR.Trim().ToLowerInvariant())
            End If
            Informar(1, "Validando el modelo activo...")
            ' The context is captured once on the SOLIDWORKS thread. Later steps work from this
            ' snapshot, and EsContextoPrincipalVigente checks that the active model still matches
            ' it.
            contexto = EnHiloSolidWorks(Function() CapturarContextoModelo())
            resultado.UrlModelo = contexto.UrlModelo
            ' The published meta.json is read before anything is written so its fields can be
            ' preserved. A failed or ambiguous read aborts here, before any upload.
            metaWebLocal = LeerMetaWeb(contexto)

            ' A GUID in N format gives exactly 32 hex digits, the shape
            ' IntentarObtenerCarpetaTemporalPropia requires before any cleanup deletes anything.
            dirTemp = Path.Combine(Path.GetTempPath(), PrefijoTemporal & Guid.NewGuid().ToString("N"))
            Exigir(Not Directory.Exists(dirTemp), "No se pudo reservar una carpeta temporal exclusiva para la exportación.")
            Directory.CreateDirectory(dirTemp)
            ' Cleanup in the Finally is gated on this flag, so a folder that was never created is
            ' never scanned.
            directorioTemporalCreado = Directory.Exists(dirTemp)

            ' The GLB and HTML share the model hash as base name because EscribirHtml points the
            ' page at the GLB by that relative name. Both are uploaded to the same remote folder.
            Dim rutaGlb = Path.Combine(dirTemp, contexto.HashModelo & ".glb")
            Dim rutaHtml = Path.Combine(dirTemp, contexto.HashModelo & ".html")
            urlMetaLocal = Path.Combine(dirTemp, "meta.json")
            Dim rutaTree = Path.Combine(dirTemp, "tree.json")
            ' Preview and QR are named from the CRC checksum, the same value that forms the last
            ' segment of the public folder.
            Dim rutaPreview = Path.Combine(dirTemp, "prev_" & contexto.ChecksumCarpeta & ".png")
            Dim rutaQr = Path.Combine(dirTemp, contexto.ChecksumCarpeta & ".png")

            Informar(6, "Exportando el modelo 3D principal...")
            Dim glbExportado = EnHiloSolidWorks(Function() ExportarGlbPrincipal(contexto, rutaGlb))
            ' A failed main GLB is fatal. Nothing has been uploaded yet, so the run ends without
            ' touching R2.
            Exigir(glbExportado AndAlso File.Exists(rutaGlb), "No se pudo generar el modelo 3D principal.")

            EscribirHtml(rutaHtml, contexto)
            Exigir(File.Exists(rutaHtml), "No se pudo generar el HTML del modelo.")

            Informar(16, "Generando la vista previa...")
            ' A preview failure is recorded as an error, so the result will not be Ok, but the
            ' export carries on.
            Dim previaGenerada = EnHiloSolidWorks(Function() ExportarPreview(contexto, rutaPreview))
            If Not previaGenerada Then
                RegistrarError("No se pudo generar la imagen de vista previa.")
            End If

            Informar(20, "Generando el código QR...")
            Exigir(GenerarQr(contexto.UrlModelo, rutaQr), "No se pudo generar el código QR.")
            ' The QR is copied outside the temp folder because the temp copy is deleted after
            ' upload and the form still needs to show it.
            rutaQrLocal = GuardarQrPersistente(rutaQr, contexto.ChecksumCarpeta)
            If String.IsNullOrWhiteSpace(rutaQrLocal) Then
                RegistrarError("No se pudo conservar una copia local del código QR para mostrarla en el formulario.")
            End If

            Dim pdfPrincipal As ArtefactoAR = Nothing
            If _opciones.GenerarPdf Then
                ' The PDF is built before any upload so the QR image can be stamped into it
                ' locally. A Nothing result means no main PDF is published.
                pdfPrincipal = PrepararPdfPrincipal(contexto, dirTemp, rutaQr)
            End If

            Dim planosComponentes = PrepararPlanosComponentes(contexto, dirTemp)
            Dim subensamblajes = PrepararSubensamblajes(contexto, dirTemp)
            ' The PDF is published only if the file still exists and passes EsPdfValido; otherwise
            ' meta.json keeps an empty pdf field.
            Dim pdfPrincipalValido = pdfPrincipal IsNot Nothing AndAlso File.Exists(pdfPrincipal.RutaLocal) AndAlso EsPdfValido(pdfPrincipal.RutaLocal)

            ' The first meta.json carries empty pdf and qr links because those files are not
            ' uploaded yet. The final write near the end fills them in.
            EscribirMeta(urlMetaLocal, contexto, String.Empty, String.Empty, metaWebLocal)

            Informar(32, "Subiendo el modelo 3D principal...")
            ' Makes two immediate attempts, and the local GLB is deleted once uploaded. From this
            ' point remote state has changed, which is what publicacionIniciada records.
            Exigir(SubirTemporalConReintento(rutaGlb, contexto, Path.GetFileName(rutaGlb), urlsPurgar, 2, dirTemp), "No se pudo subir el modelo 3D principal a R2.")
            publicacionIniciada = True

            Informar(38, "Subiendo el HTML...")
            Exigir(SubirTemporalConReintento(rutaHtml, contexto, Path.GetFileName(rutaHtml), urlsPurgar, 2, dirTemp), "No se pudo subir el HTML a R2.")

            Informar(44, "Subiendo meta.json...")
            ' Uses SubirConReintento, not the temporary variant, so the local meta.json is kept
            ' after this first upload.
            Exigir(SubirConReintento(urlMetaLocal, contexto, "meta.json", urlsPurgar, 2), "No se pudo subir meta.json a R2.")

            ' Component drawings upload between 48 and 58 percent and subassemblies between 58 and
            ' 68. Each dictionary maps ClaveNodo to the remote relative path of files that
            ' actually uploaded.
            Dim rutasPlanos = SubirArtefactosRelacionados(planosComponentes, contexto, urlsPurgar, dirTemp, 48, 58, "planos")
            Dim rutasSub = SubirArtefactosRelacionados(subensamblajes, contexto, urlsPurgar, dirTemp, 58, 68, "subensamblajes")

            Informar(70, "Generando tree.json...")
            ' tree.json is written after the related uploads, so its pdf and glb links only name
            ' files that reached R2.
            EscribirTree(rutaTree, contexto.Raiz, rutasPlanos, rutasSub)
            Exigir(File.Exists(rutaTree), "No se pudo generar tree.json.")
            Exigir(SubirTemporalConReintento(rutaTree, contexto, "tree.json", urlsPurgar, 2, dirTemp), "No se pudo subir tree.json a R2.")

            If previaGenerada AndAlso File.Exists(rutaPreview) Then
                Informar(77, "Subiendo la vista previa...")
                ' Preview and QR upload failures are recorded as errors but do not stop
                ' publication.
                If Not SubirTemporal(rutaPreview, contexto, Path.GetFileName(rutaPreview), urlsPurgar, dirTemp) Then
                    RegistrarError("No se pudo subir la imagen de vista previa.")
                End If
            End If

            Informar(83, "Subiendo el código QR...")
            If SubirTemporal(rutaQr, contexto, Path.GetFileName(rutaQr), urlsPurgar, dirTemp) Then
                ' Only a confirmed upload puts the QR file name into meta.json.
                rutaQrPublicado = Path.GetFileName(rutaQr)
            Else
                RegistrarError("No se pudo subir el código QR.")
            End If

            If pdfPrincipalValido Then
                Informar(89, "Subiendo el PDF principal...")
                ' The relative path is just the cleaned file name, so the main PDF sits next to
                ' the HTML in the model's remote folder.
                Dim pdfSubido = SubirTemporalConReintento(pdfPrincipal.RutaLocal, contexto, pdfPrincipal.RutaRelativa, urlsPurgar, 2, dirTemp)
                If pdfSubido Then
                    rutaPdfPrincipal = pdfPrincipal.RutaRelativa
                Else
                    RegistrarError("No se pudo subir el PDF principal.")
                End If
            End If

            Informar(94, "Publicando los metadatos finales...")
            ' meta.json is rewritten with the links that were confirmed and then uploaded. If this
            ' upload fails, control reaches the Finally, which rewrites and uploads meta.json once
            ' more.
            EscribirMeta(urlMetaLocal, contexto, rutaPdfPrincipal, rutaQrPublicado, metaWebLocal)
            Exigir(SubirTemporalConReintento(urlMetaLocal, contexto, "meta.json", urlsPurgar, 2, dirTemp), "No se pudieron publicar los metadatos finales.")

            publicacionCompletada = True

        Catch ex As ExportacionARControladaException
            ' El error ya quedó registrado; la exportación termina con resultado fallido.
        Catch ex As Exception
            ' Unexpected exceptions are recorded together with their inner messages. Controlled
            ' ones were already recorded by Fallar before being thrown.
            RegistrarError("Error inesperado durante la exportación: " & MensajeExcepcion(ex))
        Finally
            ' Auxiliary documents are closed first, on the SOLIDWORKS thread, so the session is
            ' tidied even when the export failed midway.
            If Me._documentosPropiedadExportador.Count > 0 Then
                Try
                    Dim cerrados = EnHiloSolidWorks(Function() CerrarDocumentosPropiedadExportador())
                    If Not cerrados Then
                        RegistrarAviso("Algún documento auxiliar no pudo cerrarse y se dejó oculto.")
                    End If
                Catch ex As Exception
                    RegistrarAviso("No se pudieron cerrar todos los documentos auxiliares: " & MensajeExcepcion(ex))
                End Try
            End If

            ' Reconciliation: if uploads began but the final meta.json was not published, it is
            ' rewritten with whatever PDF and QR links were confirmed and uploaded again.
            If publicacionIniciada AndAlso Not publicacionCompletada AndAlso contexto IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(urlMetaLocal) Then
                Try
                    EscribirMeta(urlMetaLocal, contexto, rutaPdfPrincipal, rutaQrPublicado, metaWebLocal)
                    If SubirTemporalConReintento(urlMetaLocal, contexto, "meta.json", urlsPurgar, 2, dirTemp) Then
                        publicacionCompletada = True
                    Else
                        RegistrarError("No se pudo reconciliar meta.json con los artefactos publicados.")
                    End If
                Catch ex As Exception
                    RegistrarError("No se pudo reconciliar meta.json tras el fallo: " & ex.Message)
                End Try
            End If

            ' The purge also runs on failure, so a file already replaced on R2 is not served stale
            ' from the cache.
            If urlsPurgar.Count > 0 Then
                Informar(96, "Actualizando la caché web...")
                PurgarCacheAlFinal(urlsPurgar)
            End If

            ' Pending deletions are retried first. The folder is then removed only if empty;
            ' otherwise its path is reported as a warning.
            If directorioTemporalCreado AndAlso Not String.IsNullOrWhiteSpace(dirTemp) Then
                ReintentarEliminacionTemporalesSubidos(dirTemp)
                EliminarDirectoriosTemporalesVaciosSeguro(dirTemp)
                If Directory.Exists(dirTemp) Then
                    RegistrarAviso("Quedaron archivos temporales pendientes de limpieza en: " & dirTemp)
                End If
            End If
        End Try

        resultado.RutaQrPng = rutaQrLocal
        resultado.Errores = New List(Of String)(Me._errores)
        ' Success means no error was recorded; warnings do not count.
        resultado.Ok = (Me._errores.Count = 0)
        If resultado.Ok Then
            resultado.Mensaje = "Exportación AR completada."
            Informar(100, resultado.Mensaje)
        Else
            resultado.Mensaje = "La exportación terminó con errores."
            Informar(100, resultado.Mensaje)
        End If

        Try
            ' Exceptions thrown by Terminado handlers are swallowed so the result is still
            ' returned to the caller.
            RaiseEvent Terminado(resultado)
        Catch
        End Try

        Return resultado
    End Function

    '===============================================================
    '  Validaciones iniciales
    '===============================================================
    Private Sub ValidarEntradas()
        ' Each check throws through Fallar, so the first failing rule is the only error reported
        ' and nothing is exported.
        Exigir(Me._swApp IsNot Nothing, "No se ha proporcionado una instancia de SOLIDWORKS.")
        Exigir(Me._modelo IsNot Nothing, "No hay un modelo activo para exportar.")
        Exigir(Me._invocador IsNot Nothing, "No se ha proporcionado el invocador del hilo principal.")
        Exigir(Not String.IsNullOrWhiteSpace(Me._opciones.IdCliente), "No se ha encontrado el identificador de licencia/cliente.")
        ' The client id is limited to ASCII letters, digits, underscore and hyphen because,
        ' lower-cased, it becomes a segment of the public folder and the R2 key.
        Exigir(Regex.IsMatch(Me._opciones.IdCliente.Trim(), "^[A-Za-z0-9_-]+$"),
               "El identificador de cliente contiene caracteres no válidos.")
        If Not String.IsNullOrWhiteSpace(Me._opciones.IdCuentaTokenAR) Then
            Exigir(Regex.IsMatch(Me._opciones.IdCuentaTokenAR.Trim(), "^[A-Za-z0-9_-]{1,128}$"),
                   "El identificador de cuenta del token AR no es válido.")
            ' A token account must match the client id ignoring case and surrounding spaces; for
            ' example ' Acme ' and 'acme' pass.
            Exigir(String.Equals(Me._opciones.IdCliente.Trim(), Me._opciones.IdCuentaTokenAR.Trim(), StringComparison.OrdinalIgnoreCase),
                   "La cuenta efectiva no coincide con la cuenta del token AR.")
        End If
        Exigir(Not String.IsNullOrWhiteSpace(Me._opciones.ApiBase), "No se ha configurado la URL de la API R2.")
        ' EsApiBaseSegura accepts only the fixed HTTPS host on the default port, with no user
        ' info, path, query or fragment.
        Exigir(EsApiBaseSegura(Me._opciones.ApiBase),
               "La API AR debe usar https://api.dalrelio.example sin ruta, consulta ni credenciales embebidas.")
        Exigir(Not String.IsNullOrWhiteSpace(Me._opciones.ApiKey), "No se ha configurado una API key válida para R2.")
        Exigir(Not String.IsNullOrWhiteSpace(Me._opciones.PublicBase), "No se ha configurado la URL pública de AR.")
        ' EsPublicBaseSegura accepts only the fixed HTTPS host with the fixed path prefix, which
        ' ConstruirCarpetaPublica then extends with the client id.
        Exigir(EsPublicBaseSegura(Me._opciones.PublicBase),
               "La URL pública debe ser https://ar.dalrelio.example/arfilesr2/ar-.")
        ' The QR size must be positive and the margin non-negative; InsertarQrEnPdf converts both
        ' from millimetres to PDF points.
        Exigir(Me._opciones.QrTamMm > 0D, "El tamaño del QR debe ser mayor que cero.")
        Exigir(Me._opciones.QrMargenMm >= 0D, "El margen del QR no puede ser negativo.")
        If Me._opciones.QrPosicion = PosicionQrExportAR.Personalizada Then
            ' Custom coordinates are checked only when that position is selected. They are
            ' millimetres measured from the page's lower-left corner.
            Exigir(Me._opciones.QrX >= 0D AndAlso Me._opciones.QrY >= 0D, "Las coordenadas personalizadas del QR no pueden ser negativas.")
        End If
    End Sub

    ''' <summary>
    ''' Builds the run's snapshot of the active model: names, configuration and derived drawing
    ''' path, the hashes, the public and R2 locations derived from them, and the component tree.
    ''' </summary>
    Private Function CapturarContextoModelo() As ContextoModeloAR
        Dim revision = Me._swApp.RevisionNumber()
        Dim versionPrincipal As Integer
        ' RevisionNumber is dotted, e.g. '30.1.0', and its first field is parsed as the major
        ' version. Anything below 30, or not parsable, aborts.
        If Not Integer.TryParse(revision.Split("."c)(0), versionPrincipal) OrElse versionPrincipal < 30 Then
            Fallar("La exportación AR requiere SOLIDWORKS 2022 o posterior.")
        End If

        Dim tipoDocumento = Me._modelo.GetType()
        ' Drawings and other document types are rejected; only parts and assemblies produce a GLB.
        If tipoDocumento <> CInt(swDocumentTypes_e.swDocPART) AndAlso tipoDocumento <> CInt(swDocumentTypes_e.swDocASSEMBLY) Then
            Fallar("El documento activo debe ser una pieza o un ensamblaje.")
        End If

        Dim rutaModelo = Me._modelo.GetPathName()
        ' An unsaved document has no path, and the file name taken from the path seeds every hash
        ' below.
        If String.IsNullOrWhiteSpace(rutaModelo) Then
            Fallar("Guarda el modelo en disco antes de exportarlo.")
        End If

        Dim configuracion As Configuration = CType(Me._modelo.GetActiveConfiguration(), Configuration)
        If configuracion Is Nothing Then
            Fallar("No se pudo leer la configuración activa.")
        End If

        Dim contexto As New ContextoModeloAR()
        contexto.RutaModelo = rutaModelo
        contexto.NombreArchivo = Path.GetFileName(rutaModelo)
        contexto.NombreModelo = Path.GetFileNameWithoutExtension(rutaModelo)
        contexto.TituloDocumento = Me._modelo.GetTitle()
        contexto.Configuracion = configuracion.Name
        contexto.TipoDocumento = tipoDocumento
        ' The main drawing path is derived rather than looked up. ObtenerRutaPlano builds it next
        ' to the model, and PrepararPdfPrincipal later checks that the file exists.
        contexto.RutaPlanoPrincipal = ObtenerRutaPlano(Me._modelo, contexto.Configuracion)
        contexto.NombrePlano = If(String.IsNullOrWhiteSpace(contexto.RutaPlanoPrincipal),
                                  String.Empty,
                                  Path.GetFileNameWithoutExtension(contexto.RutaPlanoPrincipal))

        ' The seed is the lower-case file name followed by the lower-case configuration, e.g.
        ' 'tapa.sldprt' + 'default' = 'tapa.sldprtdefault'. The model's directory is not part of
        ' it, so the same file name and configuration map to the same remote folder for a client.
        Dim semilla = contexto.NombreArchivo.ToLowerInvariant() & contexto.Configuracion.ToLowerInvariant()
        contexto.HashModelo = Md5Hex(semilla)
        contexto.CarpetasIntermedias = CalcularCarpetasIntermedias(semilla, contexto.HashModelo)
        ' ChecksumCarpeta is the CRC-32 of the hash text's UTF-8 bytes, written as an unsigned
        ' decimal of up to 10 digits.
        contexto.ChecksumCarpeta = Crc32(Encoding.UTF8.GetBytes(contexto.HashModelo)).ToString(Globalization.CultureInfo.InvariantCulture)

        Dim clienteNormalizado = Me._opciones.IdCliente.Trim().ToLowerInvariant()
        ' Public folder = base + client + intermediate folders + checksum + '/'. For example, a
        ' base ending in 'ar-' with client 'acme', folders '9/a/3a' and checksum 123456789 gives
        ' '…ar-acme/9/a/3a/123456789/'.
        contexto.CarpetaPublica = ConstruirCarpetaPublica(Me._opciones.PublicBase, clienteNormalizado, contexto.CarpetasIntermedias, contexto.ChecksumCarpeta)
        ' The R2 key prefix is the public folder's URL path without surrounding slashes, which
        ' keeps remote keys and public URLs aligned.
        contexto.PrefijoR2 = UrlPublicaAClave(contexto.CarpetaPublica)
        contexto.UrlModelo = CombinarUrl(contexto.CarpetaPublica, contexto.HashModelo & ".html")

        ' The tree is captured after all checks because capturing it resolves lightweight
        ' components and reads each loaded component document.
        contexto.Raiz = CapturarArbol(Me._modelo)
        Return contexto
    End Function

    '===============================================================
    '  Captura del árbol de componentes
    '===============================================================
    Private Function CapturarArbol(modelo As ModelDoc2) As NodoArbolAR
        ' Assemblies are walked from the root component of the active configuration; a part
        ' becomes a single node with quantity 1.
        If modelo.GetType() = CInt(swDocumentTypes_e.swDocASSEMBLY) Then
            Try
                Dim asm As AssemblyDoc = TryCast(modelo, AssemblyDoc)
                If asm IsNot Nothing Then
                    ' Lightweight components are resolved first so GetModelDoc2 can return their
                    ' documents. A failure only adds a warning, and the affected nodes fall back
                    ' to extension-based type and drawing.
                    asm.ResolveAllLightWeightComponents(False)
                End If
            Catch ex As Exception
                RegistrarAviso("No se pudieron resolver todos los componentes aligerados: " & ex.Message)
            End Try

            Dim configActiva = CType(modelo.GetActiveConfiguration(), Configuration)
            Dim compRaiz = If(configActiva Is Nothing, Nothing, configActiva.GetRootComponent3(True))
            If compRaiz Is Nothing Then
                Fallar("No se pudo leer el árbol del ensamblaje.")
            End If
            ' The root component enters with quantity 1 at level 0.
            Return CapturarNodoComponente(compRaiz, 1, 0)
        End If

        Dim nodo As New NodoArbolAR()
        nodo.Nombre = Path.GetFileNameWithoutExtension(modelo.GetPathName())
        nodo.RutaCompleta = modelo.GetPathName()
        nodo.Archivo = Path.GetFileName(nodo.RutaCompleta)
        nodo.Configuracion = Convert.ToString(modelo.GetActiveConfiguration().Name)
        nodo.Cantidad = 1
        nodo.TipoDocumento = modelo.GetType()
        nodo.RutaPlano = ObtenerRutaPlano(modelo, nodo.Configuracion)
        ' Properties read with configuration-specific values taking precedence over file-level
        ' ones, as LeerPropiedades does for every node.
        nodo.Propiedades = LeerPropiedades(modelo, nodo.Configuracion)
        Return nodo
    End Function

    ''' <summary>
    ''' Returns True only when the model object still has the captured path and active
    ''' configuration, compared ignoring case; any COM failure counts as changed. It guards the GLB
    ''' and preview exports, which act on the model's current state.
    ''' </summary>
    Private Function EsContextoPrincipalVigente(contexto As ContextoModeloAR) As Boolean
        If contexto Is Nothing Then Return False
        Try
            If Not String.Equals(Me._modelo.GetPathName(), contexto.RutaModelo, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
            Dim configuracion As Configuration = CType(Me._modelo.GetActiveConfiguration(), Configuration)
            Return configuracion IsNot Nothing AndAlso
                   String.Equals(configuracion.Name, contexto.Configuracion, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recursively turns a component into a node. It reads the component's document when loaded,
    ''' otherwise infers type and drawing from the path, then groups unsuppressed children by path
    ''' and referenced configuration to set quantities.
    ''' </summary>
    Private Function CapturarNodoComponente(comp As Component2, cantidad As Integer, nivel As Integer) As NodoArbolAR
        Dim nodo As New NodoArbolAR()
        nodo.Nombre = comp.Name2
        nodo.RutaCompleta = comp.GetPathName()
        ' A component without a path keeps an empty Archivo; ClaveNodo is then empty, so such
        ' nodes are never selected for separate PDF or GLB export.
        nodo.Archivo = If(String.IsNullOrWhiteSpace(nodo.RutaCompleta), String.Empty, Path.GetFileName(nodo.RutaCompleta))
        nodo.Configuracion = comp.ReferencedConfiguration
        nodo.Cantidad = cantidad

        Dim doc As ModelDoc2 = Nothing
        Try
            doc = TryCast(comp.GetModelDoc2(), ModelDoc2)
        Catch
        End Try

        ' Only a loaded document provides custom properties; the fallback branch leaves the
        ' dictionary empty.
        If doc IsNot Nothing Then
            nodo.TipoDocumento = doc.GetType()
            nodo.RutaPlano = ObtenerRutaPlano(doc, nodo.Configuracion)
            nodo.Propiedades = LeerPropiedades(doc, nodo.Configuracion)
        Else
            ' TipoDesdeExtension only recognises .sldasm and .sldprt; any other path yields
            ' swDocNONE.
            nodo.TipoDocumento = TipoDesdeExtension(nodo.RutaCompleta)
            nodo.RutaPlano = RutaPlanoPorNombre(nodo.RutaCompleta)
        End If

        ' At the depth limit the node keeps its own data but gets no children.
        If nivel >= MaxProfundidadArbol Then
            Return nodo
        End If

        Dim hijos As Object = Nothing
        Try
            hijos = comp.GetChildren()
        Catch
            Return nodo
        End Try
        ' A component with no children, such as a part, returns here.
        If hijos Is Nothing Then Return nodo

        Dim compsHijos As New List(Of Component2)()
        Dim cantidades As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' The first pass filters and counts so every sibling knows its total before recursion.
        ' Suppressed children, and those whose suppression state cannot be read, are left out of
        ' both the list and the count.
        For Each hijo As Object In CType(hijos, Object())
            Dim componenteHijo = TryCast(hijo, Component2)
            If componenteHijo Is Nothing Then Continue For
            Try
                If componenteHijo.IsSuppressed() Then Continue For
            Catch
                Continue For
            End Try
            compsHijos.Add(componenteHijo)
            Dim clave = ClaveComponente(componenteHijo)
            If cantidades.ContainsKey(clave) Then
                cantidades(clave) += 1
            Else
                cantidades(clave) = 1
            End If
        Next

        ' Duplicates are not merged: three instances of the same file and configuration become
        ' three child nodes, each with quantity 3. NodosUnicos later deduplicates them when
        ' choosing what to export.
        For Each componenteHijo In compsHijos
            Dim clave = ClaveComponente(componenteHijo)
            nodo.Hijos.Add(CapturarNodoComponente(componenteHijo, cantidades(clave), nivel + 1))
        Next
        Return nodo
    End Function

    ''' <summary>
    ''' Sibling grouping key: path plus referenced configuration, so the same part in two
    ''' configurations is counted separately. It matches ClaveNodo's format but reads the live
    ''' component.
    ''' </summary>
    Private Function ClaveComponente(comp As Component2) As String
        Return comp.GetPathName() & "|" & comp.ReferencedConfiguration
    End Function

    '===============================================================
    '  Propiedades personalizadas
    '===============================================================
    Private Function LeerPropiedades(modelo As ModelDoc2, configuracion As String) As Dictionary(Of String, String)
        Dim propiedades As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' The configuration scope is read before the file scope (empty string). Because of the
        ' ContainsKey check, a configuration value overrides a file-level value of the same name.
        Dim ambitos As String() = {configuracion, String.Empty}
        For Each ambito In ambitos
            ' A failure in one scope is swallowed so the other scope is still read; the result may
            ' therefore be partial or empty.
            Try
                Dim custom As CustomPropertyManager = modelo.Extension.CustomPropertyManager(If(ambito, String.Empty))
                If custom Is Nothing Then Continue For
                Dim nombres = TryCast(custom.GetNames(), String())
                If nombres Is Nothing Then Continue For
                For Each nombre In nombres
                    If String.IsNullOrWhiteSpace(nombre) OrElse propiedades.ContainsKey(nombre) Then Continue For
                    Dim expresado As String = String.Empty
                    Dim resuelto As String = String.Empty
                    ' Only the resolved (evaluated) value is kept, trimmed. A blank resolved value
                    ' is skipped, which lets the file scope supply that name instead.
                    custom.Get4(nombre, False, expresado, resuelto)
                    If Not String.IsNullOrWhiteSpace(resuelto) Then
                        propiedades(nombre) = resuelto.Trim()
                    End If
                Next
            Catch
            End Try
        Next
        Return propiedades
    End Function

    '===============================================================
    '  Artefactos: GLB, HTML, preview, QR y PDFs
    '===============================================================
    Private Function ExportarGlbPrincipal(contexto As ContextoModeloAR, rutaSalida As String) As Boolean
        ' Chooses the export mode, then tries PRIVORIX and, for assembled output only, the native
        ' exporter. A False return makes Exportar fail the whole run.
        Try
            ' Durante el trabajo en hilos del formulario, pueden abrirse o activarse
            ' documentos auxiliares. La exportación principal siempre apunta al modelo
            ' y a la configuración que se capturaron al iniciar la operación.
            If Not EsContextoPrincipalVigente(contexto) Then
                RegistrarAviso("El modelo o la configuración activa cambió durante la exportación.")
                Return False
            End If
            ' The captured document is reactivated by title because earlier steps may have left
            ' another document active.
            ActivarDocumento(contexto.TituloDocumento)

            Dim detallePrivorix As String = String.Empty
            Dim modoExportacion = _opciones.ModoGlb
            Dim vistaExplosionada As String = String.Empty
            ' Assemblies keep the chosen mode unless it needs an exploded view that does not
            ' exist, in which case they fall back to assembled. Parts are always exported
            ' assembled.
            If contexto.TipoDocumento = CInt(swDocumentTypes_e.swDocASSEMBLY) AndAlso modoExportacion <> ModoGlbExportAR.Montado Then
                vistaExplosionada = ElegirVistaExplosionada(Me._modelo, contexto.Configuracion)
                If String.IsNullOrWhiteSpace(vistaExplosionada) Then
                    RegistrarAviso("El ensamblaje no tiene una vista explosionada; se exportará montado.")
                    modoExportacion = ModoGlbExportAR.Montado
                End If
            ElseIf contexto.TipoDocumento <> CInt(swDocumentTypes_e.swDocASSEMBLY) Then
                modoExportacion = ModoGlbExportAR.Montado
            End If
            ' detallePrivorix receives the PRIVORIX failure reason; it is surfaced as a warning
            ' only when no native fallback is attempted.
            If ExportarConPrivorix(Me._modelo, rutaSalida, modoExportacion, vistaExplosionada, detallePrivorix) Then
                Return True
            End If

            ' The native SOLIDWORKS exporter is used only as a fallback, only for assembled
            ' output, and only when the major revision number is at least 32. Exploded exports
            ' depend on PRIVORIX alone.
            If modoExportacion = ModoGlbExportAR.Montado AndAlso VersionSoportaGlbNativo() Then
                RegistrarAviso("PRIVORIX no pudo exportar el modelo; se intenta el exportador nativo de SOLIDWORKS.")
                Return ExportarGlbNativo(Me._modelo, rutaSalida)
            End If

            If Not String.IsNullOrWhiteSpace(detallePrivorix) Then
                RegistrarAviso("PRIVORIX: " & detallePrivorix)
            End If
            Return False
        Catch ex As Exception
            RegistrarAviso("Error exportando el modelo 3D: " & MensajeExcepcion(ex))
            Return False
        End Try
    End Function

    Private Function ExportarConPrivorix(modelo As ModelDoc2,
                                      rutaSalida As String,
                                      modo As ModoGlbExportAR,
                                      vistaExplosionada As String,
                                      ByRef detalle As String) As Boolean
        detalle = String.Empty
        ' La exportación debe dejar la sesión como estaba: se cierran los documentos
        ' auxiliares que se abran y se restaura la visibilidad de los existentes.
        Dim documentosAntes As HashSet(Of String) = Nothing
        Dim estadoAntes As Dictionary(Of String, Boolean?) = Nothing
        Dim documentosAuxiliares As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim documentoActivo As String = String.Empty
        Try
            ' The snapshot throws if any open document cannot be keyed, which aborts before
            ' PRIVORIX runs. Its keys also form the 'before' set used to detect documents PRIVORIX
            ' opens.
            estadoAntes = CapturarEstadoVisibilidadDocumentosSesion()
            documentosAntes = New HashSet(Of String)(estadoAntes.Keys, StringComparer.OrdinalIgnoreCase)

            Try
                ' Title of the currently active document, reactivated in the Finally so the user's
                ' focus returns to it.
                Dim activo As ModelDoc2 = TryCast(Me._swApp.ActiveDoc, ModelDoc2)
                If activo IsNot Nothing Then documentoActivo = activo.GetTitle()
            Catch
            End Try

            Dim tipoExportador As Type = ObtenerTipoExportadorPrivorix(detalle)
            If tipoExportador Is Nothing Then Return False

            ' A stale output is deleted first so EsGlbValido cannot pass on a leftover file.
            If File.Exists(rutaSalida) Then File.Delete(rutaSalida)
            ' The exporter is created and driven by reflection, so no compile-time reference to
            ' PRIVORIX is needed.
            Dim exportador = Activator.CreateInstance(tipoExportador)
            ' This throws when the loaded PRIVORIX build lacks both names of either setting. The
            ' catch below turns the exception into the returned detail, and no export is
            ' attempted.
            ConfigurarPrivorixParaExportacionAtomica(exportador)
            ' The remaining properties are set by reflection and are silently skipped when the
            ' PRIVORIX build does not have them.
            AsignarPropiedad(exportador, "swApp", Me._swApp)
            AsignarPropiedad(exportador, "UsarTexturasNivelEnsamblaje", True)
            AsignarPropiedad(exportador, "ExportarMaterialesLigeroSinTexturas", False)
            AsignarPropiedad(exportador, "ExportarTexturasColorBaseSinMapasPBR", True)
            If modelo.GetType() = CInt(swDocumentTypes_e.swDocASSEMBLY) Then
                AsignarPropiedad(exportador, "ModeloContextoEnsamblajeRaiz", modelo)
            End If

            ' Assembled output calls ExportModelToGlb. With an exploded view, the view name is set
            ' and either the animated or the static exploded method is called.
            Dim metodo = "ExportModelToGlb"
            If modo <> ModoGlbExportAR.Montado AndAlso Not String.IsNullOrWhiteSpace(vistaExplosionada) Then
                AsignarPropiedad(exportador, "NombreVistaExplosionadaSeleccionada", vistaExplosionada)
                metodo = If(modo = ModoGlbExportAR.AnimacionExplosionada,
                            "ExportModelToGlbWithExplodedAnimation",
                            "ExportModelToGlbExploded")
            End If

            ' This late-bound call passes the model and the desired path; its return value is
            ' taken as the path actually written.
            Dim rutaGenerada As String = Convert.ToString(CallByName(exportador,
                                                                     metodo,
                                                                     CallType.Method,
                                                                     modelo,
                                                                     rutaSalida))
            ' The returned file counts only after EsGlbValido checks its binary glTF structure.
            If String.IsNullOrWhiteSpace(rutaGenerada) OrElse Not EsGlbValido(rutaGenerada) Then
                detalle = "PRIVORIX no devolvió un modelo 3D válido."
                Return False
            End If

            ' Si PRIVORIX generó el archivo en otra ruta, se copia a la de salida y el original
            ' solo se borra cuando está dentro de la misma carpeta.
            If Not String.Equals(rutaGenerada, rutaSalida, StringComparison.OrdinalIgnoreCase) Then
                ' Copies over any file already at the output path.
                File.Copy(rutaGenerada, rutaSalida, True)
                If EsRutaDentroDeCarpeta(rutaGenerada, Path.GetDirectoryName(rutaSalida)) Then
                    Try
                        File.Delete(rutaGenerada)
                    Catch
                    End Try
                End If
            End If

            ' Validated again at the final location, so callers only see a structurally valid
            ' file.
            Return EsGlbValido(rutaSalida)
        Catch ex As Exception
            detalle = MensajeExcepcion(ex)
            Return False
        Finally
            ' Cleanup is skipped when the snapshot itself failed, since there is then no baseline
            ' to compare against.
            If documentosAntes IsNot Nothing Then
                Try
                    ' Documents that appeared since the snapshot go into both the run-wide set and
                    ' this call's set and are then closed. Anything left open stays in the
                    ' run-wide set for Exportar's final close.
                    RegistrarDocumentosNuevos(documentosAntes, documentosAuxiliares)
                    If documentosAuxiliares.Count > 0 Then
                        CerrarDocumentosPorClaves(documentosAuxiliares)
                    End If
                Catch ex As Exception
                    ' A cleanup failure only fills detalle when the export gave no reason, so the
                    ' original cause is kept.
                    If String.IsNullOrWhiteSpace(detalle) Then
                        detalle = "No se pudieron cerrar todos los documentos auxiliares de PRIVORIX: " &
                                  MensajeExcepcion(ex)
                    End If
                Finally
                    ' The active document and visibilities are restored even if closing threw.
                    ActivarDocumento(documentoActivo)
                    RestaurarVisibilidadDocumentosSesion(estadoAntes)
                    ActivarDocumento(documentoActivo)
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Native fallback: SaveAs to the .glb path. The result counts only if SOLIDWORKS reports
    ''' success and the file passes EsGlbValido; any exception gives False.
    ''' </summary>
    Private Function ExportarGlbNativo(modelo As ModelDoc2, rutaSalida As String) As Boolean
        Try
            If File.Exists(rutaSalida) Then File.Delete(rutaSalida)
            Dim errores As Integer = 0
            Dim advertencias As Integer = 0
            Dim opcionesGuardado As Integer = 33
            Return modelo.Extension.SaveAs(rutaSalida, CInt(swSaveAsVersion_e.swSaveAsCurrentVersion), opcionesGuardado, Nothing, errores, advertencias) _
                   AndAlso EsGlbValido(rutaSalida)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Structural check of a binary glTF file. It needs a 12-byte header (magic, version 2, total
    ''' length equal to the file size), then chunks of an 8-byte header plus payload that fill the
    ''' file exactly, the first chunk being JSON.
    ''' </summary>
    Private Function EsGlbValido(ruta As String) As Boolean
        Try
            If Not File.Exists(ruta) Then Return False
            Dim longitud = New FileInfo(ruta).Length
            ' 20 bytes is the 12-byte header plus one 8-byte chunk header; the upper bound matches
            ' the header's 32-bit length field.
            If longitud < 20 OrElse longitud > UInteger.MaxValue Then Return False

            Using stream As New FileStream(ruta, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using reader As New BinaryReader(stream, Encoding.UTF8, True)
                    If reader.ReadUInt32() <> 1179937895UI Then Return False ' "glTF"
                    If reader.ReadUInt32() <> 2UI Then Return False
                    ' The header's length must equal the real file size, which rejects truncated
                    ' or padded files.
                    If CLng(reader.ReadUInt32()) <> longitud Then Return False

                    Dim primerBloque As Boolean = True
                    Do While stream.Position < longitud
                        ' Fewer than 8 remaining bytes cannot hold another chunk header.
                        If (longitud - stream.Position) < 8 Then Return False
                        Dim longitudBloque = reader.ReadUInt32()
                        Dim tipoBloque = reader.ReadUInt32()
                        If primerBloque AndAlso tipoBloque <> 1313821514UI Then Return False ' "JSON"
                        primerBloque = False
                        ' A chunk claiming more bytes than remain is rejected before the seek past
                        ' it.
                        If CLng(longitudBloque) > longitud - stream.Position Then Return False
                        stream.Seek(CLng(longitudBloque), SeekOrigin.Current)
                    Loop
                    ' At least one chunk must exist and the last must end exactly at the file end.
                    ' E.g. a 12-byte header, a JSON chunk of 8 + 100 and a second chunk of 8 + 880
                    ' total 1008 bytes, which passes only if the header says 1008.
                    Return Not primerBloque AndAlso stream.Position = longitud
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    Private Function ObtenerTipoExportadorPrivorix(ByRef detalle As String) As Type
        Try
            ' The type is first looked up among assemblies that can already be resolved. Otherwise
            ' PRIVORIX.dll is loaded from the add-in folder, then the application folder, then the
            ' AppDomain base directory, skipping duplicate folders.
            Dim resuelto = Type.GetType("PRIVORIX.PRIVORIXExport, PRIVORIX", False)
            If resuelto IsNot Nothing Then Return resuelto

            Dim carpetas As New List(Of String)()
            Try
                carpetas.Add(Path.GetDirectoryName(GetType(ExportadorAR).Assembly.Location))
            Catch
            End Try
            Try
                carpetas.Add(My.Application.Info.DirectoryPath)
            Catch
            End Try
            Try
                carpetas.Add(AppDomain.CurrentDomain.BaseDirectory)
            Catch
            End Try

            ' Folders are deduplicated ignoring case. A DLL that loads but lacks the type does not
            ' stop the search, while an exception while loading ends it through the outer Catch.
            For Each carpeta In carpetas.Distinct(StringComparer.OrdinalIgnoreCase)
                If String.IsNullOrWhiteSpace(carpeta) Then Continue For
                Dim rutaPrivorix = Path.Combine(carpeta, "PRIVORIX.dll")
                If Not File.Exists(rutaPrivorix) Then Continue For
                Dim ensamblado = Reflection.Assembly.LoadFrom(rutaPrivorix)
                resuelto = ensamblado.GetType("PRIVORIX.PRIVORIXExport", False)
                If resuelto IsNot Nothing Then Return resuelto
            Next

            ' Reached only when no folder yielded the type.
            detalle = "No se encontró PRIVORIX.dll junto a ArTreeView.dll."
        Catch ex As Exception
            detalle = MensajeExcepcion(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Best-effort setter for optional PRIVORIX settings; the Boolean result is discarded.
    ''' </summary>
    Private Sub AsignarPropiedad(instancia As Object, nombre As String, valor As Object)
        TryAsignarPropiedad(instancia, nombre, valor)
    End Sub

    ''' <summary>
    ''' Sets a public writable property by name. Returns False when the object is null, the property
    ''' is missing or read-only, or setting it throws (for example on a type mismatch).
    ''' </summary>
    Private Function TryAsignarPropiedad(instancia As Object, nombre As String, valor As Object) As Boolean
        If instancia Is Nothing Then Return False
        Try
            Dim propiedad = instancia.GetType().GetProperty(nombre)
            If propiedad Is Nothing OrElse Not propiedad.CanWrite Then Return False
            propiedad.SetValue(instancia, valor, Nothing)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Sub ConfigurarPrivorixParaExportacionAtomica(exportador As Object)
        If exportador Is Nothing Then Throw New ArgumentNullException(NameOf(exportador))

        ' Each required setting may be exposed under an English or a Spanish property name. OrElse
        ' stops at the first name that can be set.
        Dim noAcumulaTrabajoDeUi As Boolean =
            TryAsignarPropiedad(exportador, "AllowUiPumpDuringGlbExport", False) OrElse
            TryAsignarPropiedad(exportador, "PermitirBombeoUiDuranteExportacion", False)
        Dim noCopiaBajoProyecto As Boolean =
            TryAsignarPropiedad(exportador, "DuplicateGeneratedGlbIntoProjectFolder", False) OrElse
            TryAsignarPropiedad(exportador, "DuplicarGlbGeneradoEnCarpetaProyecto", False)

        If Not noAcumulaTrabajoDeUi OrElse Not noCopiaBajoProyecto Then
            Throw New InvalidOperationException("La versión de PRIVORIX.dll no admite la exportación AR atómica y exclusivamente temporal.")
        End If
    End Sub

    ''' <summary>
    ''' Uses the same major-version parsing as CapturarContextoModelo but with a threshold of 32,
    ''' and any failure means not supported. E.g. '31.2.0' gives False and '32.0.0' gives True.
    ''' </summary>
    Private Function VersionSoportaGlbNativo() As Boolean
        Try
            Dim revision = Me._swApp.RevisionNumber()
            Dim versionPrincipal As Integer
            Return Integer.TryParse(revision.Split("."c)(0), versionPrincipal) AndAlso versionPrincipal >= 32
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prefers the exploded view currently shown if it is in the configuration's list, otherwise
    ''' the first listed view. An empty string means none, which callers treat as assembled export.
    ''' </summary>
    Private Function ElegirVistaExplosionada(modelo As ModelDoc2, configuracion As String) As String
        Try
            Dim ensamblaje As AssemblyDoc = TryCast(modelo, AssemblyDoc)
            If ensamblaje Is Nothing Then Return String.Empty

            Dim vistas = ObtenerVistasExplosionadas(ensamblaje, configuracion)
            If vistas.Count = 0 Then Return String.Empty

            Dim vistaActual As String = String.Empty
            Try
                ' IsExploded writes the shown view's name into vistaActual; an error here just
                ' falls through to the first view.
                If modelo.Extension.IsExploded(vistaActual) AndAlso Not String.IsNullOrWhiteSpace(vistaActual) Then
                    For Each vista In vistas
                        If String.Equals(vista, vistaActual, StringComparison.OrdinalIgnoreCase) Then Return vista
                    Next
                End If
            Catch
            End Try

            Return vistas(0)
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Normalises the API result, which may be an array or a single value, into a trimmed list
    ''' without case-insensitive duplicates. Any failure yields an empty list.
    ''' </summary>
    Private Function ObtenerVistasExplosionadas(ensamblaje As AssemblyDoc, configuracion As String) As List(Of String)
        Dim resultado As New List(Of String)()
        Try
            Dim bruto As Object = ensamblaje.GetExplodedViewNames2(configuracion)
            Dim coleccion = TryCast(bruto, Array)
            If coleccion IsNot Nothing Then
                For Each item In coleccion
                    Dim nombre = Convert.ToString(item).Trim()
                    If Not String.IsNullOrWhiteSpace(nombre) AndAlso
                       Not resultado.Exists(Function(v) String.Equals(v, nombre, StringComparison.OrdinalIgnoreCase)) Then
                        resultado.Add(nombre)
                    End If
                Next
            ElseIf bruto IsNot Nothing Then
                Dim nombre = Convert.ToString(bruto).Trim()
                If Not String.IsNullOrWhiteSpace(nombre) Then resultado.Add(nombre)
            End If
        Catch
        End Try
        Return resultado
    End Function

    ' Vista previa con ajustes temporales: se cambian dos preferencias de visualización
    ' de SOLIDWORKS, se encuadra el modelo y, al terminar, se restauran tanto los
    ' ajustes del usuario como la vista original de la sesión.
    Private Function ExportarPreview(contexto As ContextoModeloAR, rutaSalida As String) As Boolean
        Dim geometriaAnterior As Integer
        Dim anotacionesAnteriores As Integer
        Dim preferenciasCapturadas As Boolean = False
        Dim vistaActiva As ModelView = Nothing
        Dim orientacionOriginal As MathTransform = Nothing
        Dim traslacionOriginal As MathVector = Nothing
        Dim escalaOriginal As Double
        Dim vistaCapturada As Boolean = False

        Try
            ' If the active model has changed, the preview fails rather than capturing another
            ' document.
            If Not EsContextoPrincipalVigente(contexto) Then Return False
            If File.Exists(rutaSalida) Then File.Delete(rutaSalida)

            ' Capturar el estado actual de la vista activa para restaurarlo luego
            Try
                vistaActiva = TryCast(Me._modelo.ActiveView, ModelView)
                If vistaActiva IsNot Nothing Then
                    ' Orientation, translation and scale are saved together so the Finally can put
                    ' the camera back exactly.
                    orientacionOriginal = vistaActiva.Orientation3
                    traslacionOriginal = vistaActiva.Translation3
                    escalaOriginal = vistaActiva.Scale2
                    vistaCapturada = True
                End If
            Catch
                vistaCapturada = False
            End Try

            Try
                ' The Finally restores these preferences only when both values were read here.
                geometriaAnterior = Me._swApp.GetUserPreferenceIntegerValue(9)
                anotacionesAnteriores = Me._swApp.GetUserPreferenceIntegerValue(6)
                preferenciasCapturadas = True
            Catch
                preferenciasCapturadas = False
            End Try

            ' Preparar el modelo para la captura
            Try
                ' Zoom to fit frames the whole model before capture; a failure is ignored.
                Me._modelo.ViewZoomtofit2()
            Catch
            End Try

            Try
                Me._swApp.SetUserPreferenceIntegerValue(9, 250)
                Me._swApp.SetUserPreferenceIntegerValue(6, 0)
            Catch
            End Try

            ' Saving a copy to the .png path makes SOLIDWORKS write the current view as an image.
            ' The Copy option leaves the document's own path and title unchanged.
            Me._modelo.SaveAs3(rutaSalida, CInt(swSaveAsVersion_e.swSaveAsCurrentVersion), CInt(swSaveAsOptions_e.swSaveAsOptions_Copy))
            ' Success requires a non-empty file.
            Return File.Exists(rutaSalida) AndAlso New FileInfo(rutaSalida).Length > 0L
        Catch
            Return False
        Finally
            If preferenciasCapturadas Then
                Try
                    Me._swApp.SetUserPreferenceIntegerValue(9, geometriaAnterior)
                    Me._swApp.SetUserPreferenceIntegerValue(6, anotacionesAnteriores)
                Catch
                End Try
            End If
            ' The camera is restored only if it was captured, and the view is then redrawn.
            If vistaCapturada AndAlso vistaActiva IsNot Nothing Then
                Try
                    vistaActiva.Orientation3 = orientacionOriginal
                    vistaActiva.Translation3 = traslacionOriginal
                    vistaActiva.Scale2 = escalaOriginal
                    Me._modelo.GraphicsRedraw2()
                Catch
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing with a warning when the expected drawing is missing, and Nothing with an
    ''' error when PDF export or QR stamping fails. In both cases no main PDF is published.
    ''' </summary>
    Private Function PrepararPdfPrincipal(contexto As ContextoModeloAR, carpetaTemporal As String, rutaQr As String) As ArtefactoAR
        If String.IsNullOrWhiteSpace(contexto.RutaPlanoPrincipal) OrElse Not File.Exists(contexto.RutaPlanoPrincipal) Then
            RegistrarAviso("No se encontró el plano principal; se continúa sin PDF principal.")
            Return Nothing
        End If

        Informar(23, "Exportando el PDF principal...")
        ' The remote name is the drawing's lower-cased base name plus .pdf, cleaned by
        ' LimpiarNombreRemoto; e.g. 'Tapa Sup.SLDDRW' becomes 'tapa_sup.pdf'.
        Dim nombreRemoto As String = LimpiarNombreRemoto(Path.GetFileNameWithoutExtension(contexto.RutaPlanoPrincipal).ToLowerInvariant() & ".pdf")
        ' A dedicated subfolder keeps this file apart from component drawings that might clean to
        ' the same name.
        Dim carpeta As String = Path.Combine(carpetaTemporal, "principal")
        Directory.CreateDirectory(carpeta)
        Dim rutaLocal As String = Path.Combine(carpeta, nombreRemoto)

        ' The drawing is opened and saved on the SOLIDWORKS thread, and the main document's title
        ' is passed so it can be reactivated afterwards.
        If Not EnHiloSolidWorks(Function() ExportarPlanoAPdf(contexto.RutaPlanoPrincipal, rutaLocal, contexto.TituloDocumento)) Then
            RegistrarError("No se pudo exportar el PDF del plano principal.")
            Return Nothing
        End If

        ' Stamping is optional, but once requested a failure drops the PDF rather than publishing
        ' it without the QR.
        If _opciones.QrEnPlano Then
            If Not InsertarQrEnPdf(rutaLocal, rutaQr) Then
                RegistrarError("No se pudo insertar el QR en el PDF principal.")
                Return Nothing
            End If
        End If

        Return New ArtefactoAR() With {
            .RutaLocal = rutaLocal,
            .RutaRelativa = nombreRemoto
        }
    End Function

    ''' <summary>
    ''' Exports one PDF per distinct component node whose derived drawing file exists, skipping the
    ''' top model itself. It only runs for assemblies with PDF output enabled.
    ''' </summary>
    Private Function PrepararPlanosComponentes(contexto As ContextoModeloAR, carpetaTemporal As String) As List(Of ArtefactoAR)
        Dim resultado As New List(Of ArtefactoAR)()
        If Not _opciones.GenerarPdf OrElse contexto.TipoDocumento <> CInt(swDocumentTypes_e.swDocASSEMBLY) Then Return resultado

        Dim nodos As List(Of NodoArbolAR) = NodosUnicos(contexto.Raiz, Function(n) Not String.IsNullOrWhiteSpace(n.RutaCompleta))
        Dim usados As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim indice As Integer = 0

        For Each nodo In nodos
            ' The top model's own drawing is handled by PrepararPdfPrincipal.
            If String.Equals(nodo.RutaCompleta, contexto.RutaModelo, StringComparison.OrdinalIgnoreCase) Then Continue For
            If String.IsNullOrWhiteSpace(nodo.RutaPlano) OrElse Not File.Exists(nodo.RutaPlano) Then Continue For

            indice += 1
            ' Progress rises from 25 and stays at 29 once five drawings have been processed; e.g.
            ' the seventh drawing still reports 29.
            Informar(24 + Math.Min(5, indice), $"Exportando plano de componente: {Path.GetFileName(nodo.RutaPlano)}")
            ' Names are made unique by drawing path. Nodes resolving to the same drawing share a
            ' remote name, while a different drawing that cleans to the same name gets an MD5
            ' suffix.
            Dim nombreRemoto As String = NombreRemotoUnico($"{Path.GetFileNameWithoutExtension(nodo.RutaPlano).ToLowerInvariant()}.pdf", nodo.RutaPlano, usados)
            ' Each drawing gets its own numbered folder, so equal remote names cannot collide on
            ' disk.
            Dim carpeta As String = Path.Combine(carpetaTemporal, $"comp_{indice.ToString(Globalization.CultureInfo.InvariantCulture)}")
            Directory.CreateDirectory(carpeta)
            Dim rutaLocal As String = Path.Combine(carpeta, nombreRemoto)

            If EnHiloSolidWorks(Function() ExportarPlanoAPdf(nodo.RutaPlano, rutaLocal, contexto.TituloDocumento)) Then
                ' ClaveNodo ties the artifact to its tree node, so EscribirTree can add the pdf
                ' link to that node.
                resultado.Add(New ArtefactoAR() With {
                    .RutaLocal = rutaLocal,
                    .RutaRelativa = "planos/" & nombreRemoto,
                    .ClaveNodo = ClaveNodo(nodo)
                })
            Else
                ' A failed drawing is recorded as an error and left out of the tree.
                RegistrarError($"No se pudo exportar el plano de componente {Path.GetFileName(nodo.RutaPlano)}.")
            End If
        Next

        Return resultado
    End Function

    Private Function PrepararSubensamblajes(contexto As ContextoModeloAR, carpetaTemporal As String) As List(Of ArtefactoAR)
        Dim resultado As New List(Of ArtefactoAR)()
        If Not _opciones.ExportarSubensamblajes OrElse contexto.TipoDocumento <> CInt(swDocumentTypes_e.swDocASSEMBLY) Then Return resultado

        ' Collects distinct .sldasm nodes other than the top model, in tree order. A subassembly
        ' used in two configurations appears twice because ClaveNodo includes the configuration.
        Dim nodos As List(Of NodoArbolAR) = NodosUnicos(contexto.Raiz,
            Function(n) Not String.IsNullOrWhiteSpace(n.RutaCompleta) AndAlso
                        n.RutaCompleta.EndsWith(".sldasm", StringComparison.OrdinalIgnoreCase) AndAlso
                        Not String.Equals(n.RutaCompleta, contexto.RutaModelo, StringComparison.OrdinalIgnoreCase))
        Dim usados As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim indice As Integer = 0

        For Each nodo In nodos
            indice += 1
            ' Progress goes from 29 to at most 31.
            Informar(28 + Math.Min(3, indice), $"Exportando subensamblaje: {nodo.Archivo}")
            ' Uniqueness is keyed by ClaveNodo, so a second configuration of the same file gets a
            ' suffix: 'brazo.glb', then 'brazo_' followed by eight MD5 hex digits and '.glb'.
            Dim nombreRemoto As String = NombreRemotoUnico($"{Path.GetFileNameWithoutExtension(nodo.Archivo).ToLowerInvariant()}.glb", ClaveNodo(nodo), usados)
            ' Local names carry the index, so two artifacts cannot share a local path even when
            ' their remote names match.
            Dim rutaLocal As String = Path.Combine(carpetaTemporal, $"sub_{indice.ToString(Globalization.CultureInfo.InvariantCulture)}_{nombreRemoto}")

            If EnHiloSolidWorks(Function() ExportarSubensamblaje(nodo.RutaCompleta, nodo.Configuracion, rutaLocal, contexto.TituloDocumento)) Then
                resultado.Add(New ArtefactoAR() With {
                    .RutaLocal = rutaLocal,
                    .RutaRelativa = "subs/" & nombreRemoto,
                    .ClaveNodo = ClaveNodo(nodo)
                })
            Else
                RegistrarError($"No se pudo exportar el modelo 3D del subensamblaje {nodo.Archivo}.")
            End If
        Next

        Return resultado
    End Function

    ' Exporta un subensamblaje a GLB con PRIVORIX.dll o, si se exporta montado y la
    ' versión lo admite, con el exportador nativo de SOLIDWORKS.
    Private Function ExportarSubensamblaje(rutaModelo As String, configuracion As String, rutaSalida As String, tituloPrincipal As String) As Boolean
        ' Reuses the document if it is already open, otherwise opens it silent and read-only in
        ' the requested configuration, then exports it like the main model. The Finally restores
        ' configuration, visibility and the active document, and closes whatever this call opened.
        Dim documento As ModelDoc2 = Nothing
        Dim visibleAntes As Boolean
        Dim cargadoAqui As Boolean = False
        Dim documentoActivo As String = String.Empty
        Dim configuracionAntes As String = String.Empty
        Dim visibleCapturado As Boolean = False
        Dim documentosAntes As HashSet(Of String) = Nothing
        Dim estadoAntes As Dictionary(Of String, Boolean?) = Nothing
        Dim documentosAuxiliares As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            Try
                documento = TryCast(Me._swApp.GetOpenDocumentByName(rutaModelo), ModelDoc2)
            Catch
            End Try
            If documento Is Nothing Then
                ' The snapshot is taken only when the file must be opened, to learn which
                ' documents OpenDoc6 adds.
                estadoAntes = CapturarEstadoVisibilidadDocumentosSesion()
                documentosAntes = New HashSet(Of String)(estadoAntes.Keys, StringComparer.OrdinalIgnoreCase)
                Dim errores As Integer = 0
                Dim advertencias As Integer = 0
                Dim soloLeer As Integer = CInt(swOpenDocOptions_e.swOpenDocOptions_Silent) Or
                                          CInt(swOpenDocOptions_e.swOpenDocOptions_ReadOnly)
                Try
                    documento = CType(Me._swApp.OpenDoc6(rutaModelo, CInt(swDocumentTypes_e.swDocASSEMBLY),
                                                         soloLeer, configuracion, errores, advertencias), ModelDoc2)
                Finally
                    ' Aunque OpenDoc6 falle a partir de un cambio de configuración,
                    ' SOLIDWORKS puede haber creado un documento oculto que debe retirarse.
                    RegistrarDocumentosNuevos(documentosAntes, documentosAuxiliares)
                End Try
                ' cargadoAqui is True only if the returned document is among those that appeared
                ' during this call. A document already in the session keeps False, so it is
                ' restored rather than closed.
                cargadoAqui = DocumentoPerteneceAlConjunto(documento, documentosAuxiliares)
            End If
            If documento Is Nothing Then
                Return False
            End If

            Try
                visibleAntes = documento.Visible
                visibleCapturado = True
            Catch
                visibleCapturado = False
            End Try
            documentoActivo = documento.GetTitle()
            Try
                configuracionAntes = Convert.ToString(documento.GetActiveConfiguration().Name)
            Catch
            End Try
            If Not String.IsNullOrWhiteSpace(configuracion) AndAlso
               Not String.Equals(configuracionAntes, configuracion, StringComparison.OrdinalIgnoreCase) Then
                ' Switching the configuration of a document the user already had open changes
                ' their session; configuracionAntes lets the Finally switch it back.
                If Not documento.ShowConfiguration2(configuracion) Then Return False
            End If
            Dim configActual As String = String.Empty
            Try
                configActual = Convert.ToString(documento.GetActiveConfiguration().Name)
            Catch
            End Try
            ' Even after a reported switch, the active configuration is re-read, and a mismatch
            ' stops the export.
            If Not String.IsNullOrWhiteSpace(configuracion) AndAlso
               Not String.Equals(configActual, configuracion, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            ' The subassembly is activated before its view is chosen and it is exported; the main
            ' document is reactivated in the Finally.
            ActivarDocumento(documentoActivo)
            Dim vistaExplosionada = ElegirVistaExplosionada(documento, configActual)
            ' Subassemblies export exploded whenever a view exists, regardless of the user's
            ' chosen mode, and never as an animation.
            Dim modoExportacion As ModoGlbExportAR = If(String.IsNullOrWhiteSpace(vistaExplosionada),
                                                        ModoGlbExportAR.Montado,
                                                        ModoGlbExportAR.Explosionado)
            Dim detallePrivorix As String = String.Empty

            If ExportarConPrivorix(documento, rutaSalida, modoExportacion, vistaExplosionada, detallePrivorix) Then
                Return True
            End If
            If modoExportacion = ModoGlbExportAR.Montado AndAlso VersionSoportaGlbNativo() Then
                Return ExportarGlbNativo(documento, rutaSalida)
            End If
            Return False
        Catch
            Return False
        Finally
            ' The configuration is restored only for documents that were already open; documents
            ' opened here are closed instead.
            If documento IsNot Nothing AndAlso Not cargadoAqui AndAlso Not String.IsNullOrWhiteSpace(configuracionAntes) Then
                Try
                    documento.ShowConfiguration2(configuracionAntes)
                Catch
                End Try
            End If
            ActivarDocumento(tituloPrincipal)
            If documento IsNot Nothing Then
                If Not cargadoAqui AndAlso visibleCapturado Then
                    Try
                        documento.Visible = visibleAntes
                    Catch
                    End Try
                End If
            End If
            ' Closing and the visibility restore are nested in Try/Finally so the main document is
            ' reactivated even if either throws.
            Try
                If documentosAuxiliares.Count > 0 Then
                    CerrarDocumentosPorClaves(documentosAuxiliares)
                End If
            Catch
            Finally
                Try
                    RestaurarVisibilidadDocumentosSesion(estadoAntes)
                Catch
                Finally
                    ActivarDocumento(tituloPrincipal)
                End Try
            End Try
        End Try
    End Function

    ' Exporta el plano al PDF temporal y restaura la visibilidad y el estado
    ' memorizados del documento auxiliar tras completar la operación.
    Private Function ExportarPlanoAPdf(rutaPlano As String, rutaPdfTemporal As String, tituloPrincipal As String) As Boolean
        Dim documento As ModelDoc2 = Nothing
        Dim visibleAntes As Boolean
        Dim cargadoAqui As Boolean = False
        Dim documentoActivo As String = String.Empty
        Dim visibleCapturado As Boolean = False
        Dim documentosAntes As HashSet(Of String) = Nothing
        Dim estadoAntes As Dictionary(Of String, Boolean?) = Nothing
        Dim documentosAuxiliares As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            ' An existing target that cannot be opened exclusively makes the export fail.
            ' Otherwise it is deleted so EsPdfValido only judges fresh output.
            If File.Exists(rutaPdfTemporal) Then
                If ArchivoBloqueado(rutaPdfTemporal) Then
                    Return False
                End If
                File.Delete(rutaPdfTemporal)
            End If

            Try
                documento = TryCast(Me._swApp.GetOpenDocumentByName(rutaPlano), ModelDoc2)
            Catch
            End Try
            If documento Is Nothing Then
                estadoAntes = CapturarEstadoVisibilidadDocumentosSesion()
                documentosAntes = New HashSet(Of String)(estadoAntes.Keys, StringComparer.OrdinalIgnoreCase)
                Dim erroresApertura As Integer = 0
                Dim advertenciasApertura As Integer = 0
                Dim soloLeer As Integer = CInt(swOpenDocOptions_e.swOpenDocOptions_Silent) Or
                                          CInt(swOpenDocOptions_e.swOpenDocOptions_ReadOnly)
                Try
                    documento = CType(Me._swApp.OpenDoc6(rutaPlano, CInt(swDocumentTypes_e.swDocDRAWING),
                                                         soloLeer, String.Empty, erroresApertura, advertenciasApertura), ModelDoc2)
                Finally
                    RegistrarDocumentosNuevos(documentosAntes, documentosAuxiliares)
                End Try
                cargadoAqui = DocumentoPerteneceAlConjunto(documento, documentosAuxiliares)
            End If
            ' A file opened by name that is not a drawing is rejected.
            If documento Is Nothing OrElse documento.GetType() <> CInt(swDocumentTypes_e.swDocDRAWING) Then
                Return False
            End If

            Try
                visibleAntes = documento.Visible
                visibleCapturado = True
            Catch
                visibleCapturado = False
            End Try
            documentoActivo = documento.GetTitle()
            ' The drawing must be confirmed, by session key, as the active document before saving;
            ' otherwise the export fails.
            If Not ActivarDocumentoVerificado(documento, documentoActivo) Then
                Return False
            End If
            ' PDF export data comes from SOLIDWORKS and is set to 2D output. If it is unavailable,
            ' SaveAs receives Nothing and uses default settings.
            Dim datosExportacion As ExportPdfData = CType(Me._swApp.GetExportFileData(CInt(swExportDataFileType_e.swExportPdfData)), ExportPdfData)
            If datosExportacion IsNot Nothing Then
                datosExportacion.ExportAs3D = False
            End If
            Dim errores As Integer = 0
            Dim advertencias As Integer = 0
            ' Success also requires the written file to pass EsPdfValido.
            Return documento.Extension.SaveAs(rutaPdfTemporal,
                                              CInt(swSaveAsVersion_e.swSaveAsCurrentVersion),
                                              CInt(swSaveAsOptions_e.swSaveAsOptions_Silent),
                                              datosExportacion, errores, advertencias) AndAlso
                   EsPdfValido(rutaPdfTemporal)
        Catch
            Return False
        Finally
            ActivarDocumento(tituloPrincipal)
            If documento IsNot Nothing Then
                If Not cargadoAqui AndAlso visibleCapturado Then
                    Try
                        documento.Visible = visibleAntes
                    Catch
                    End Try
                End If
            End If
            Try
                If documentosAuxiliares.Count > 0 Then
                    CerrarDocumentosPorClaves(documentosAuxiliares)
                End If
            Catch
            Finally
                Try
                    RestaurarVisibilidadDocumentosSesion(estadoAntes)
                Catch
                Finally
                    ActivarDocumento(tituloPrincipal)
                End Try
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Stamps the QR image on page 1 through a temp file, then swaps the temp file in. A failure
    ''' before the swap leaves the original PDF untouched, and the temp file is deleted either way.
    ''' </summary>
    Private Function InsertarQrEnPdf(rutaPdf As String, rutaPng As String) As Boolean
        Dim rutaTemporal As String = rutaPdf & ".qr.tmp"
        Try
            If Not EsPdfValido(rutaPdf) OrElse Not File.Exists(rutaPng) Then Return False

            ' 72 points per inch divided by 25.4 mm per inch gives about 2.8346 points per mm;
            ' e.g. a 25 mm QR is 70.87 pt and a 5 mm margin is 14.17 pt.
            Dim puntosPorMm As Double = 72.0 / 25.4
            Dim tamanoQr As Single = CSng(CDbl(_opciones.QrTamMm) * puntosPorMm)
            Dim margen As Single = CSng(CDbl(_opciones.QrMargenMm) * puntosPorMm)
            Using lector As New iTextSharp.text.pdf.PdfReader(rutaPdf)
                Using salida As New FileStream(rutaTemporal, FileMode.Create, FileAccess.Write, FileShare.None)
                    Using stamper As New iTextSharp.text.pdf.PdfStamper(lector, salida)
                        ' Uses page 1's size with rotation applied, so the corners follow the
                        ' orientation in which the page is displayed. PDF coordinates start at the
                        ' lower-left corner.
                        Dim caja = lector.GetPageSizeWithRotation(1)
                        Dim x As Single
                        Dim y As Single

                        Select Case _opciones.QrPosicion
                            Case PosicionQrExportAR.SuperiorIzquierda
                                x = margen
                                y = caja.Height - tamanoQr - margen
                            ' Example on A4 landscape (841.89 × 595.28 pt) with a 25 mm QR and a 5
                            ' mm margin: x = 841.89 − 70.87 − 14.17 = 756.85 and y = 595.28 −
                            ' 70.87 − 14.17 = 510.24.
                            Case PosicionQrExportAR.SuperiorDerecha
                                x = caja.Width - tamanoQr - margen
                                y = caja.Height - tamanoQr - margen
                            Case PosicionQrExportAR.InferiorIzquierda
                                x = margen
                                y = margen
                            Case PosicionQrExportAR.InferiorDerecha
                                x = caja.Width - tamanoQr - margen
                                y = margen
                            Case PosicionQrExportAR.Personalizada
                                x = CSng(CDbl(_opciones.QrX) * puntosPorMm)
                                y = CSng(CDbl(_opciones.QrY) * puntosPorMm)
                            ' Any other position value falls back to the lower-left corner.
                            Case Else
                                x = margen
                                y = margen
                        End Select

                        Dim imagen = iTextSharp.text.Image.GetInstance(rutaPng)
                        imagen.ScaleAbsolute(tamanoQr, tamanoQr)
                        imagen.SetAbsolutePosition(x, y)
                        stamper.GetOverContent(1).AddImage(imagen)

                        ' The existing document info is copied, and only Title is replaced with
                        ' the PDF's base name.
                        Dim metadatos As New Dictionary(Of String, String)(CType(lector.Info, IDictionary(Of String, String)))
                        metadatos("Title") = Path.GetFileNameWithoutExtension(rutaPdf)
                        stamper.MoreInfo = New System.util.NullValueDictionary(Of String, String)(metadatos)
                    End Using
                End Using
            End Using
            ' The stamped file must validate and the original must not be locked before the
            ' original is replaced.
            If Not EsPdfValido(rutaTemporal) Then Return False
            If ArchivoBloqueado(rutaPdf) Then Return False
            If File.Exists(rutaPdf) Then
                ' File.Replace swaps contents without keeping a backup; Move covers the case where
                ' the original has disappeared.
                File.Replace(rutaTemporal, rutaPdf, Nothing, True)
            Else
                File.Move(rutaTemporal, rutaPdf)
            End If
            Return EsPdfValido(rutaPdf)
        Catch
            Return False
        Finally
            ' Removes the temp file whether or not the swap happened.
            Try
                If File.Exists(rutaTemporal) Then File.Delete(rutaTemporal)
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' A cheap sanity check rather than a full parse: the file needs at least 1024 bytes, must
    ''' start with '%PDF' and must contain '%%EOF' in its last 2048 bytes (or the whole file if
    ''' smaller).
    ''' </summary>
    Private Function EsPdfValido(ruta As String) As Boolean
        Try
            If Not File.Exists(ruta) Then Return False
            Dim info As New FileInfo(ruta)
            If info.Length < 1024L Then Return False

            Using stream As New FileStream(ruta, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim cabecera(3) As Byte
                If stream.Read(cabecera, 0, 4) <> 4 Then Return False
                If cabecera(0) <> Asc("%"c) OrElse cabecera(1) <> Asc("P"c) OrElse
                   cabecera(2) <> Asc("D"c) OrElse cabecera(3) <> Asc("F"c) Then
                    Return False
                End If

                Dim colaLongitud As Integer = CInt(Math.Min(2048L, info.Length))
                Dim cola(colaLongitud - 1) As Byte
                stream.Seek(-colaLongitud, SeekOrigin.End)
                Dim leidos As Integer = 0
                ' Read may return fewer bytes than requested, so it is looped until the tail is
                ' filled or the stream ends.
                While leidos < colaLongitud
                    Dim bloque As Integer = stream.Read(cola, leidos, colaLongitud - leidos)
                    If bloque <= 0 Then Exit While
                    leidos += bloque
                End While
                Dim texto As String = Encoding.ASCII.GetString(cola, 0, leidos)
                Return texto.Contains("%%EOF")
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A file counts as locked when it cannot be opened for read/write with no sharing; a missing
    ''' file is not locked.
    ''' </summary>
    Private Function ArchivoBloqueado(ruta As String) As Boolean
        If Not File.Exists(ruta) Then Return False
        Try
            Using stream As New FileStream(ruta, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
            Return False
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Encodes the public model URL as UTF-8 bytes with medium error correction and 6 pixels per
    ''' module, black on white. The PNG must be non-empty to count as success.
    ''' </summary>
    Private Function GenerarQr(url As String, rutaSalida As String) As Boolean
        Try
            Dim encoder As New ThoughtWorks.QRCode.Codec.QRCodeEncoder()
            encoder.QRCodeEncodeMode = ThoughtWorks.QRCode.Codec.QRCodeEncoder.ENCODE_MODE.BYTE
            encoder.QRCodeScale = 6
            encoder.QRCodeErrorCorrect = ThoughtWorks.QRCode.Codec.QRCodeEncoder.ERROR_CORRECTION.M
            encoder.QRCodeVersion = 0
            encoder.QRCodeBackgroundColor = Drawing.Color.White
            encoder.QRCodeForegroundColor = Drawing.Color.Black

            Using imagen As Drawing.Bitmap = encoder.Encode(url, Encoding.UTF8)
                imagen.Save(rutaSalida, Drawing.Imaging.ImageFormat.Png)
            End Using
            Return File.Exists(rutaSalida) AndAlso New FileInfo(rutaSalida).Length > 0L
        Catch
            Return False
        End Try
    End Function

    ' Guarda una copia del QR en el perfil local del usuario para que sobreviva a la carpeta
    ' temporal de exportación.
    Private Function GuardarQrPersistente(rutaQr As String, checksum As String) As String
        Try
            Dim carpeta As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Dalrelio", "ExportAR")
            Directory.CreateDirectory(carpeta)
            ' Named by the model's checksum, so re-exporting the same model overwrites the same
            ' copy. An empty return means the copy failed.
            Dim rutaDestino As String = Path.Combine(carpeta, checksum & ".png")
            File.Copy(rutaQr, rutaDestino, True)
            Return rutaDestino
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Writes a minimal viewer page that loads the model-viewer web component and refers to the GLB
    ''' by relative name, so the page works only next to that GLB in the same remote folder.
    ''' </summary>
    Private Sub EscribirHtml(ruta As String, contexto As ContextoModeloAR)
        ' The floor orientation maps to 'floor' placement and any other value to 'wall';
        ' EscribirMeta uses the same mapping.
        Dim placement As String = If(_opciones.Orientacion = OrientacionExportAR.Suelo, "floor", "wall")
        Dim titulo As String = contexto.NombreModelo
        Dim glbRelativo As String = contexto.HashModelo & ".glb"

        Dim sb As New StringBuilder()
        sb.AppendLine("<!doctype html>")
        sb.AppendLine("<html lang=""es"">")
        sb.AppendLine("<head>")
        sb.AppendLine("  <meta charset=""utf-8"">")
        sb.AppendLine("  <meta name=""viewport"" content=""width=device-width,initial-scale=1"">")
        ' The title and src are HTML-encoded because the model name comes from the file name.
        sb.AppendLine("  <title>" & System.Net.WebUtility.HtmlEncode(titulo) & "</title>")
        sb.AppendLine("  <script type=""module"" src=""https://unpkg.com/@google/model-viewer/dist/model-viewer.min.js""></script>")
        sb.AppendLine("  <style>html,body,model-viewer{width:100%;height:100%;margin:0}body{background:#f4f6f8}</style>")
        sb.AppendLine("</head>")
        sb.AppendLine("<body>")
        sb.Append("  <model-viewer src=""").Append(System.Net.WebUtility.HtmlEncode(glbRelativo)).Append("""")
        sb.Append(" alt=""").Append(System.Net.WebUtility.HtmlEncode(titulo)).Append(""" camera-controls ar")
        sb.Append(" ar-modes=""webxr scene-viewer quick-look"" ar-placement=""").Append(placement).AppendLine(""">")
        sb.AppendLine("  </model-viewer>")
        sb.AppendLine("</body>")
        sb.AppendLine("</html>")
        ' Written as UTF-8 without a BOM, like meta.json and tree.json.
        File.WriteAllText(ruta, sb.ToString(), New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Returns the currently published meta.json as a JObject, or an empty one when none exists, so
    ''' EscribirMeta can keep its fields. Any unreliable answer aborts the export before upload.
    ''' </summary>
    Private Function LeerMetaWeb(contexto As ContextoModeloAR) As JObject
        Dim existeMetaWeb As Boolean = False
        Dim contenidoMetaWeb As String = String.Empty
        ' The key uses the same prefix as SubirArtefacto, so the file read is the one later
        ' overwritten.
        Dim rutaRemotaMeta As String = contexto.PrefijoR2.TrimEnd("/"c) & "/meta.json"
        Dim estadoLectura = R2_API.R2_LeerMetaDetallada(_opciones.ApiBase.TrimEnd("/"c),
                                                         _opciones.ApiKey,
                                                         rutaRemotaMeta,
                                                         existeMetaWeb,
                                                         contenidoMetaWeb)
        ' Only a temporary failure is retried, once, after 350 ms; a second temporary failure ends
        ' in Fallar below.
        If estadoLectura = R2_API.R2EstadoLecturaMeta.Temporal Then
            Threading.Thread.Sleep(350)
            estadoLectura = R2_API.R2_LeerMetaDetallada(_opciones.ApiBase.TrimEnd("/"c),
                                                         _opciones.ApiKey,
                                                         rutaRemotaMeta,
                                                         existeMetaWeb,
                                                         contenidoMetaWeb)
        End If

        Select Case estadoLectura
            Case R2_API.R2EstadoLecturaMeta.Correcta
                ' Caso normal: meta.json existe o no existe tras una lectura autenticada.
            Case R2_API.R2EstadoLecturaMeta.EndpointNoDisponible
                ' When the authenticated endpoint is missing, the public copy is used instead, but
                ' only if it answered 200 or 404.
                Exigir(IntentarLeerMetaWebPublica(contexto, existeMetaWeb, contenidoMetaWeb),
                       "La lectura autenticada de metadatos aún no está desplegada y no se pudo comprobar la copia pública.")
                RegistrarAviso("La lectura autenticada de metadatos aún no está desplegada; se utilizó la copia pública.")
            Case R2_API.R2EstadoLecturaMeta.NoAutorizada
                Fallar("La API AR rechazó la credencial al leer los metadatos existentes.")
            Case R2_API.R2EstadoLecturaMeta.RutaInvalida
                Fallar("La API AR rechazó la ruta de meta.json.")
            Case R2_API.R2EstadoLecturaMeta.DemasiadoGrande
                Fallar("Los metadatos web existentes superan el tamaño máximo permitido.")
            Case R2_API.R2EstadoLecturaMeta.Temporal
                Fallar("La API AR no está disponible para leer los metadatos existentes.")
            Case R2_API.R2EstadoLecturaMeta.RespuestaInvalida
                Fallar("La API AR devolvió una respuesta de metadatos no válida.")
            Case Else
                Fallar("No se pudieron leer los metadatos web existentes.")
        End Select

        ' No remote file yields an empty object, so EscribirMeta fills every field with defaults.
        If Not existeMetaWeb Then Return New JObject()
        Try
            Return JObject.Parse(contenidoMetaWeb)
        Catch
            ' Exigir(False, ...) always throws, so the export stops rather than overwrite metadata
            ' it could not parse.
            Exigir(False, "Los metadatos web existentes no contienen JSON válido.")
            Return New JObject()
        End Try
    End Function

    ' Compatibilidad de transición: mientras el backend no esté desplegado, se acepta
    ' la copia ya publicada y se exige que la lectura haya sido fiable (200 o 404).
    Private Function IntentarLeerMetaWebPublica(contexto As ContextoModeloAR, ByRef existe As Boolean, ByRef contenido As String) As Boolean
        existe = False
        contenido = String.Empty
        Try
            ' The URL is re-checked against the fixed HTTPS host and path prefix before any
            ' request is made.
            Dim urlMeta As String = CombinarUrl(contexto.CarpetaPublica, "meta.json")
            Dim direccion As New Uri(urlMeta, UriKind.Absolute)
            If Not (String.Equals(direccion.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(direccion.Host, "ar.dalrelio.example", StringComparison.OrdinalIgnoreCase) AndAlso
                    direccion.IsDefaultPort AndAlso String.IsNullOrWhiteSpace(direccion.UserInfo)) OrElse
               Not direccion.AbsolutePath.StartsWith("/arfilesr2/ar-", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            Dim builder As New UriBuilder(direccion)
            ' A tick-based query value makes each request URL unique, so intermediate caches
            ' cannot answer with an old copy.
            builder.Query = "_dalrelio_no_cache=" & DateTime.UtcNow.Ticks.ToString(Globalization.CultureInfo.InvariantCulture)
            Dim request = CType(Net.WebRequest.Create(builder.Uri), Net.HttpWebRequest)
            request.Method = Net.WebRequestMethods.Http.Get
            request.Accept = "application/json"
            request.UserAgent = "DalrelioAR-Addin/1.0"
            request.Timeout = 20000
            request.ReadWriteTimeout = 20000
            ' Redirects are not followed; a redirect response is not 200, so the method returns
            ' False.
            request.AllowAutoRedirect = False
            request.AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate
            request.Headers(Net.HttpRequestHeader.CacheControl) = "no-cache, no-store"

            Try
                Using response = CType(request.GetResponse(), Net.HttpWebResponse)
                    If response.StatusCode <> Net.HttpStatusCode.OK Then Return False
                    ' ContentLength is -1 when unknown, which passes this test; the streaming loop
                    ' enforces the same limit.
                    If response.ContentLength > LimiteMetaWebBytes Then Return False
                    Using flujo = response.GetResponseStream()
                        If flujo Is Nothing Then Return False
                        Using memoria As New MemoryStream()
                            Dim buffer(8191) As Byte
                            Do
                                Dim leidos = flujo.Read(buffer, 0, buffer.Length)
                                If leidos <= 0 Then Exit Do
                                If memoria.Length + leidos > LimiteMetaWebBytes Then Return False
                                memoria.Write(buffer, 0, leidos)
                            Loop
                            contenido = Encoding.UTF8.GetString(memoria.ToArray())
                        End Using
                    End Using
                End Using
                ' A leading BOM is removed so JObject.Parse receives plain JSON.
                If contenido.Length > 0 AndAlso contenido(0) = ChrW(&HFEFF) Then
                    contenido = contenido.Substring(1)
                End If
                existe = True
                Return True
            Catch ex As Net.WebException
                Dim respuesta = TryCast(ex.Response, Net.HttpWebResponse)
                If respuesta Is Nothing Then Return False
                Try
                    ' A 404 is a reliable 'no metadata yet' and counts as success with existe =
                    ' False. Any other error status, or a network failure with no response,
                    ' returns False.
                    If respuesta.StatusCode = Net.HttpStatusCode.NotFound Then
                        existe = False
                        contenido = String.Empty
                        Return True
                    End If
                    Return False
                Finally
                    respuesta.Close()
                End Try
            End Try
        Catch
            existe = False
            contenido = String.Empty
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts from a deep copy of the remote metadata, so each write in a run builds on the same
    ''' original. Fields managed by the exporter are overwritten, and other fields are kept.
    ''' </summary>
    Private Sub EscribirMeta(ruta As String, contexto As ContextoModeloAR, pdfRelativo As String, qrRelativo As String, metaWeb As JObject)
        Dim orientacion As String = If(_opciones.Orientacion = OrientacionExportAR.Suelo, "floor", "wall")
        Dim meta As JObject = If(metaWeb Is Nothing, New JObject(), DirectCast(metaWeb.DeepClone(), JObject))
        ' name is set only when missing or blank: an existing 'Soporte lateral' stays, while a new
        ' file gets, e.g., 'TAPA.SLDPRT'.
        If meta.Property("name") Is Nothing OrElse String.IsNullOrWhiteSpace(Convert.ToString(meta("name"))) Then
            meta("name") = contexto.NombreArchivo.ToUpperInvariant()
        End If
        meta("config") = contexto.Configuracion.ToUpperInvariant()
        meta("drawing") = contexto.NombrePlano.ToUpperInvariant()
        ' pdf and qr stay empty until those files are confirmed uploaded.
        meta("pdf") = If(pdfRelativo, String.Empty)
        meta("qr") = If(qrRelativo, String.Empty)
        meta("glb") = contexto.HashModelo & ".glb"
        meta("orientation") = orientacion
        ' Display flags get defaults only when absent, so an existing tree:false stays false.
        If meta.Property("showControls") Is Nothing Then meta("showControls") = True
        If meta.Property("dimensions") Is Nothing Then meta("dimensions") = False
        If meta.Property("tree") Is Nothing Then meta("tree") = True
        ' date is refreshed on every write, in ISO 8601 round-trip UTC format.
        meta("date") = DateTime.UtcNow.ToString("o", Globalization.CultureInfo.InvariantCulture)

        File.WriteAllText(ruta, meta.ToString(Newtonsoft.Json.Formatting.None), New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Builds {"version":1,"root":…} by hand. Each node lists name, optional file, cfg, qty,
    ''' optional pdf and glb links, props and children.
    ''' </summary>
    Private Sub EscribirTree(ruta As String, raiz As NodoArbolAR, planos As Dictionary(Of String, String), subensamblajes As Dictionary(Of String, String))
        Dim sb As New StringBuilder()
        sb.Append("{""version"":1,""root"":")
        AppendNodoJson(sb, raiz, planos, subensamblajes)
        sb.Append("}")
        File.WriteAllText(ruta, sb.ToString(), New UTF8Encoding(False))
    End Sub

    Private Sub AppendNodoJson(sb As StringBuilder,
                               nodo As NodoArbolAR,
                               planos As Dictionary(Of String, String),
                               subensamblajes As Dictionary(Of String, String))
        sb.Append("{""name"":""").Append(JsonEscape(nodo.Nombre)).Append("""")
        If Not String.IsNullOrWhiteSpace(nodo.Archivo) Then
            sb.Append(",""file"":""").Append(JsonEscape(nodo.Archivo)).Append("""")
        End If
        sb.Append(",""cfg"":""").Append(JsonEscape(nodo.Configuracion)).Append("""")
        ' Quantity is written as at least 1.
        sb.Append(",""qty"":").Append(Math.Max(1, nodo.Cantidad).ToString(Globalization.CultureInfo.InvariantCulture))

        Dim valor As String = Nothing
        ' Links are looked up by ClaveNodo, so every occurrence of the same path and configuration
        ' in the tree gets the same pdf and glb link.
        If planos IsNot Nothing AndAlso planos.TryGetValue(ClaveNodo(nodo), valor) Then
            sb.Append(",""pdf"":""").Append(JsonEscape(valor)).Append("""")
        End If
        valor = Nothing
        If subensamblajes IsNot Nothing AndAlso subensamblajes.TryGetValue(ClaveNodo(nodo), valor) Then
            sb.Append(",""glb"":""").Append(JsonEscape(valor)).Append("""")
        End If

        sb.Append(",""props"":{")
        Dim primerProp As Boolean = True
        For Each par In nodo.Propiedades
            If Not primerProp Then sb.Append(",")
            primerProp = False
            sb.Append("""").Append(JsonEscape(par.Key)).Append(""":""")
            sb.Append(JsonEscape(par.Value)).Append("""")
        Next
        sb.Append("},""children"":[")
        For i As Integer = 0 To nodo.Hijos.Count - 1
            If i > 0 Then sb.Append(",")
            AppendNodoJson(sb, nodo.Hijos(i), planos, subensamblajes)
        Next
        sb.Append("]}")
    End Sub

    Private Function JsonEscape(texto As String) As String
        If texto Is Nothing Then Return String.Empty
        Dim sb As New StringBuilder()
        For Each c As Char In texto
            Select Case c
                Case """"c
                    sb.Append("\""")
                Case "\"c
                    sb.Append("\\")
                Case ControlChars.Lf
                    sb.Append("\n")
                Case ControlChars.Cr
                    sb.Append("\r")
                Case ControlChars.Tab
                    sb.Append("\t")
                Case Else
                    If c < " "c Then
                        sb.Append("\u").Append(Convert.ToInt32(c).ToString("x4", Globalization.CultureInfo.InvariantCulture))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    '===============================================================
    '  Subida R2
    '===============================================================
    Private Function SubirArtefactosRelacionados(artefactos As List(Of ArtefactoAR),
                                                 contexto As ContextoModeloAR,
                                                 urlsPurgar As List(Of String),
                                                 carpetaTemporal As String,
                                                 progresoInicial As Integer,
                                                 progresoFinal As Integer,
                                                 descripcion As String) As Dictionary(Of String, String)
        Dim resultado As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If artefactos Is Nothing OrElse artefactos.Count = 0 Then Return resultado

        For i As Integer = 0 To artefactos.Count - 1
            Dim artefacto = artefactos(i)
            ' Progress is spread over the range by position. E.g. 4 files from 48 to 58 report 50,
            ' 53, 56 and 58, because CInt rounds 2.5 to 2 and 7.5 to 8.
            Dim progreso = progresoInicial + CInt((CDbl(i + 1) / CDbl(artefactos.Count)) * Math.Max(0, progresoFinal - progresoInicial))
            Dim nombre As String = Path.GetFileNameWithoutExtension(artefacto.RutaLocal)
            Informar(progreso, "Subiendo " & descripcion & ": " & nombre)

            ' Each file is tried once and deleted locally on success.
            If SubirTemporal(artefacto.RutaLocal, contexto, artefacto.RutaRelativa, urlsPurgar, carpetaTemporal) Then
                ' Backslashes become slashes so the links in tree.json are URL-style.
                resultado(artefacto.ClaveNodo) = artefacto.RutaRelativa.Replace("\"c, "/"c)
            Else
                RegistrarError("No se pudo subir " & descripcion & ": " & nombre & "; no se enlazará en tree.json.")
            End If
        Next

        Return resultado
    End Function

    ''' <summary>
    ''' Uploads one local file to key PrefijoR2 + '/' + relative path and, on success, records the
    ''' matching public URL for purging. E.g. prefix 'arfilesr2/ar-acme/9/a/3a/123456789' with
    ''' 'planos/tapa.pdf' gives that prefix followed by '/planos/tapa.pdf'.
    ''' </summary>
    Private Function SubirArtefacto(rutaLocal As String,
                                    contexto As ContextoModeloAR,
                                    rutaRelativa As String,
                                    urlsPurgar As List(Of String)) As Boolean
        Try
            If Not File.Exists(rutaLocal) Then Return False
            Dim longitud = New FileInfo(rutaLocal).Length
            If longitud > LimiteSeguroApiR2Bytes Then
                RegistrarError($"El archivo {Path.GetFileNameWithoutExtension(rutaLocal)} supera el límite de subida actual de 255 MB.")
                Return False
            End If

            Dim relativa = rutaRelativa.Replace("\"c, "/"c).TrimStart("/"c)
            Dim clave = contexto.PrefijoR2.TrimEnd("/"c) & "/" & relativa
            Dim ok = R2_API.R2_SubirArchivo(_opciones.ApiBase.TrimEnd("/"c), _opciones.ApiKey, rutaLocal, clave)
            If ok AndAlso urlsPurgar IsNot Nothing Then
                ' The public URL goes through CombinarUrl, which escapes each path segment.
                urlsPurgar.Add(CombinarUrl(contexto.CarpetaPublica, relativa))
            End If
            Return ok
        Catch
            Return False
        End Try
    End Function

    Private Function SubirConReintento(rutaLocal As String,
                                       contexto As ContextoModeloAR,
                                       rutaRelativa As String,
                                       urlsPurgar As List(Of String),
                                       intentos As Integer) As Boolean
        ' Attempts follow one another immediately with no delay; a count below 1 is treated as 1.
        Dim totalIntentos As Integer = Math.Max(1, intentos)
        For intento As Integer = 1 To totalIntentos
            If SubirArtefacto(rutaLocal, contexto, rutaRelativa, urlsPurgar) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Function SubirTemporal(rutaLocal As String,
                                   contexto As ContextoModeloAR,
                                   rutaRelativa As String,
                                   urlsPurgar As List(Of String),
                                   carpetaTemporal As String) As Boolean
        ' Deletes the local file after a successful upload. A file that cannot be deleted is
        ' queued for a final retry and does not fail the upload.
        Dim publicado = SubirArtefacto(rutaLocal, contexto, rutaRelativa, urlsPurgar)
        If publicado AndAlso Not EliminarArchivoTemporalSubidoSeguro(rutaLocal, carpetaTemporal) Then
            RegistrarTemporalSubidoPendiente(rutaLocal, carpetaTemporal)
        End If
        Return publicado
    End Function

    Private Function SubirTemporalConReintento(rutaLocal As String,
                                               contexto As ContextoModeloAR,
                                               rutaRelativa As String,
                                               urlsPurgar As List(Of String),
                                               intentos As Integer,
                                               carpetaTemporal As String) As Boolean
        Dim publicado = SubirConReintento(rutaLocal, contexto, rutaRelativa, urlsPurgar, intentos)
        If publicado AndAlso Not EliminarArchivoTemporalSubidoSeguro(rutaLocal, carpetaTemporal) Then
            RegistrarTemporalSubidoPendiente(rutaLocal, carpetaTemporal)
        End If
        Return publicado
    End Function

    Private Sub PurgarCacheAlFinal(urls As List(Of String))
        If urls Is Nothing OrElse urls.Count = 0 Then Return
        ' Purging is optional; a missing zone id or token only produces a progress message.
        If String.IsNullOrWhiteSpace(_opciones.CloudflareZoneId) OrElse String.IsNullOrWhiteSpace(_opciones.CloudflarePurgeToken) Then
            Informar(97, "Purga de caché omitida: no hay credenciales de Cloudflare configuradas.")
            Return
        End If

        ' Duplicates are removed and URLs are sent in batches of 30; e.g. 65 URLs make batches of
        ' 30, 30 and 5.
        Dim unicas = urls.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        For i As Integer = 0 To unicas.Count - 1 Step 30
            Dim lote = unicas.Skip(i).Take(30).ToList()
            Try
                ' Forces TLS 1.2 for the whole process before each batch; errors setting it are
                ' ignored.
                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            Catch
            End Try
            Try
                Dim endpoint = "https://api.cloudflare.com/client/v4/zones/" & Uri.EscapeDataString(_opciones.CloudflareZoneId.Trim()) & "/purge_cache"
                Dim sb As New StringBuilder("{""files"":[")
                For j As Integer = 0 To lote.Count - 1
                    If j > 0 Then sb.Append(",")
                    ' Each URL is normalised through Uri.AbsoluteUri and then JSON-escaped.
                    sb.Append("""").Append(JsonEscape(New Uri(lote(j)).AbsoluteUri)).Append("""")
                Next
                sb.Append("]}")
                Dim datos = Encoding.UTF8.GetBytes(sb.ToString())
                Dim solicitud = CType(Net.WebRequest.Create(endpoint), Net.HttpWebRequest)
                solicitud.Method = "POST"
                solicitud.ContentType = "application/json"
                solicitud.Headers.Add("Authorization", "Bearer " & _opciones.CloudflarePurgeToken)
                solicitud.Timeout = 15000
                solicitud.ContentLength = datos.Length
                Using salida = solicitud.GetRequestStream()
                    salida.Write(datos, 0, datos.Length)
                End Using
                Using respuesta = CType(solicitud.GetResponse(), Net.HttpWebResponse)
                    ' Non-success statuses are only warnings. HttpWebRequest also throws for error
                    ' statuses, which the Catch turns into a warning. The export result is not
                    ' affected either way.
                    If CInt(respuesta.StatusCode) < 200 OrElse CInt(respuesta.StatusCode) >= 300 Then
                        RegistrarAviso("Cloudflare no aceptó la purga de caché.")
                    End If
                End Using
            Catch ex As Exception
                RegistrarAviso("No se pudo purgar la caché de Cloudflare: " & ex.Message)
            End Try
        Next
    End Sub

    '===============================================================
    '  Utilidades de nombres y rutas
    '===============================================================
    Private Function NodosUnicos(raiz As NodoArbolAR, predicado As Func(Of NodoArbolAR, Boolean)) As List(Of NodoArbolAR)
        ' A pre-order walk that keeps the first node for each ClaveNodo that satisfies the
        ' predicate. Nodes without a path never qualify because their key is empty.
        Dim resultado As New List(Of NodoArbolAR)()
        Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        RecogerNodosUnicos(raiz, predicado, vistos, resultado)
        Return resultado
    End Function

    Private Sub RecogerNodosUnicos(nodo As NodoArbolAR,
                                   predicado As Func(Of NodoArbolAR, Boolean),
                                   vistos As HashSet(Of String),
                                   resultado As List(Of NodoArbolAR))
        If nodo Is Nothing Then Return
        If predicado(nodo) Then
            Dim clave As String = ClaveNodo(nodo)
            If Not String.IsNullOrWhiteSpace(clave) AndAlso vistos.Add(clave) Then
                resultado.Add(nodo)
            End If
        End If
        For Each hijo In nodo.Hijos
            RecogerNodosUnicos(hijo, predicado, vistos, resultado)
        Next
    End Sub

    ''' <summary>
    ''' Identity of a node across the tree: full path, '|', then configuration, e.g.
    ''' 'C:\m\brazo.sldasm|Default'. It is empty when the path is blank.
    ''' </summary>
    Private Function ClaveNodo(nodo As NodoArbolAR) As String
        If nodo Is Nothing OrElse String.IsNullOrWhiteSpace(nodo.RutaCompleta) Then Return String.Empty
        Return nodo.RutaCompleta & "|" & If(nodo.Configuracion, String.Empty)
    End Function

    ''' <summary>
    ''' Returns the cleaned name if it is free or already held by the same identity. Otherwise it
    ''' appends '_' and the first 8 hex digits of the identity's MD5 before the extension, and
    ''' registers that name too.
    ''' </summary>
    Private Function NombreRemotoUnico(nombreDeseado As String,
                                       identidad As String,
                                       usados As Dictionary(Of String, String)) As String
        Dim nombre As String = LimpiarNombreRemoto(nombreDeseado)
        Dim ocupante As String = Nothing
        If Not usados.TryGetValue(nombre, ocupante) Then
            usados(nombre) = identidad
            Return nombre
        End If
        If String.Equals(ocupante, identidad, StringComparison.OrdinalIgnoreCase) Then
            Return nombre
        End If

        Dim base As String = Path.GetFileNameWithoutExtension(nombre)
        Dim extension As String = Path.GetExtension(nombre)
        nombre = base & "_" & Md5Hex(identidad).Substring(0, 8) & extension
        usados(nombre) = identidad
        Return nombre
    End Function

    ''' <summary>
    ''' Keeps ASCII letters, digits, '.', '_' and '-' and turns everything else into '_'. Runs of
    ''' '_' are then collapsed and '_' and '.' trimmed from both ends; e.g. 'Soporte (v2).pdf' gives
    ''' 'Soporte_v2_.pdf'. An empty result becomes 'archivo'.
    ''' </summary>
    Private Function LimpiarNombreRemoto(nombre As String) As String
        Dim sb As New StringBuilder()
        For Each c As Char In nombre
            If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse Char.IsDigit(c) OrElse c = "."c OrElse c = "_"c OrElse c = "-"c Then
                sb.Append(c)
            Else
                sb.Append("_"c)
            End If
        Next
        Dim limpio = Regex.Replace(sb.ToString(), "_+", "_").Trim("_"c, "."c)
        Return If(String.IsNullOrWhiteSpace(limpio), "archivo", limpio)
    End Function

    ''' <summary>
    ''' Derives, without opening anything, the drawing expected next to the model: NumeroPlano of
    ''' the named (or else active) configuration plus '.slddrw'. It falls back to the model's own
    ''' base name.
    ''' </summary>
    Private Function ObtenerRutaPlano(modelo As ModelDoc2, configuracion As String) As String
        Try
            Dim config As Configuration = Nothing
            If Not String.IsNullOrWhiteSpace(configuracion) Then
                config = CType(modelo.GetConfigurationByName(configuracion), Configuration)
            End If
            If config Is Nothing Then config = CType(modelo.GetActiveConfiguration(), Configuration)
            If config Is Nothing Then Return RutaPlanoPorNombre(modelo.GetPathName())

            Dim numeroPlano As String = Me.NumeroPlano(modelo, config, 0)
            If String.IsNullOrWhiteSpace(numeroPlano) Then
                numeroPlano = Path.GetFileNameWithoutExtension(modelo.GetPathName())
            End If
            Return Path.Combine(Path.GetDirectoryName(modelo.GetPathName()), numeroPlano & ".slddrw")
        Catch
            Return RutaPlanoPorNombre(modelo.GetPathName())
        End Try
    End Function

    ''' <summary>
    ''' Chooses by the configuration's BOMPartNoSource: 2 gives the configuration name, 8 the
    ''' alternate name and 4 repeats on the parent configuration. Any other value gives the file's
    ''' base name. A missing configuration or depth beyond 10 returns empty, which ObtenerRutaPlano
    ''' replaces with the file name.
    ''' </summary>
    Private Function NumeroPlano(modelo As ModelDoc2, configuracion As Configuration, profundidad As Integer) As String
        If configuracion Is Nothing OrElse profundidad > 10 Then Return String.Empty
        Select Case configuracion.BOMPartNoSource
            Case 2
                Return configuracion.Name
            Case 8
                Return configuracion.AlternateName
            Case 1
                Return Path.GetFileNameWithoutExtension(modelo.GetPathName())
            Case 4
                Return NumeroPlano(modelo, configuracion.GetParent(), profundidad + 1)
            Case 3
        End Select
        Return Path.GetFileNameWithoutExtension(modelo.GetPathName())
    End Function

    ''' <summary>
    ''' Fallback drawing path with the same folder and base name as the model; e.g.
    ''' 'C:\m\tapa.sldprt' gives 'C:\m\tapa.slddrw'.
    ''' </summary>
    Private Function RutaPlanoPorNombre(rutaModelo As String) As String
        If String.IsNullOrWhiteSpace(rutaModelo) Then Return String.Empty
        Try
            Return Path.Combine(Path.GetDirectoryName(rutaModelo), Path.GetFileNameWithoutExtension(rutaModelo) & ".slddrw")
        Catch
            Return String.Empty
        End Try
    End Function

    Private Function TipoDesdeExtension(ruta As String) As Integer
        If ruta.EndsWith(".sldasm", StringComparison.OrdinalIgnoreCase) Then Return CInt(swDocumentTypes_e.swDocASSEMBLY)
        If ruta.EndsWith(".sldprt", StringComparison.OrdinalIgnoreCase) Then Return CInt(swDocumentTypes_e.swDocPART)
        Return CInt(swDocumentTypes_e.swDocNONE)
    End Function

    Private Function ConstruirCarpetaPublica(basePublica As String,
                                             cliente As String,
                                             intermedias As String,
                                             checksum As String) As String
        ' The base's trailing slash is removed so the client id joins directly onto the base's
        ' last segment.
        Dim baseNormalizada = basePublica.Trim().TrimEnd("/"c)
        Return baseNormalizada & cliente & "/" & intermedias.Trim("/"c) & "/" & checksum & "/"
    End Function

    Private Function EsApiBaseSegura(valor As String) As Boolean
        Dim direccion As Uri = Nothing
        ' Uri.TryCreate rejects relative strings; the path check below allows only '/' or nothing
        ' after the host.
        If Not Uri.TryCreate(valor, UriKind.Absolute, direccion) Then Return False
        Return direccion.Scheme = Uri.UriSchemeHttps AndAlso
               String.Equals(direccion.Host, "api.dalrelio.example", StringComparison.OrdinalIgnoreCase) AndAlso
               direccion.IsDefaultPort AndAlso String.IsNullOrEmpty(direccion.UserInfo) AndAlso
               String.IsNullOrEmpty(direccion.Query) AndAlso String.IsNullOrEmpty(direccion.Fragment) AndAlso
               String.IsNullOrEmpty(direccion.AbsolutePath.Trim("/"c))
    End Function

    Private Function EsPublicBaseSegura(valor As String) As Boolean
        Dim direccion As Uri = Nothing
        ' Trailing slashes on the path are ignored, so the base may be configured with or without
        ' one.
        If Not Uri.TryCreate(valor, UriKind.Absolute, direccion) Then Return False
        Return direccion.Scheme = Uri.UriSchemeHttps AndAlso
               String.Equals(direccion.Host, "ar.dalrelio.example", StringComparison.OrdinalIgnoreCase) AndAlso
               direccion.IsDefaultPort AndAlso String.IsNullOrEmpty(direccion.UserInfo) AndAlso
               String.IsNullOrEmpty(direccion.Query) AndAlso String.IsNullOrEmpty(direccion.Fragment) AndAlso
               String.Equals(direccion.AbsolutePath.TrimEnd("/"c), "/arfilesr2/ar-", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function UrlPublicaAClave(url As String) As String
        Dim direccion As Uri = Nothing
        ' For an absolute URL the key is its path without leading or trailing slashes; any other
        ' value is passed to R2_API.R2_RutaToKey.
        If Uri.TryCreate(url, UriKind.Absolute, direccion) Then
            Return direccion.AbsolutePath.Trim("/"c)
        End If
        Return R2_API.R2_RutaToKey(url).Trim("/"c)
    End Function

    Private Function CombinarUrl(baseUrl As String, relativa As String) As String
        Dim baseNormalizada = baseUrl.TrimEnd("/"c) & "/"
        ' Each segment of the relative path is percent-escaped separately so the '/' separators
        ' survive; e.g. 'planos\a b.pdf' becomes the base plus 'planos/a%20b.pdf'.
        Dim partes = relativa.Replace("\"c, "/"c).TrimStart("/"c).Split("/"c)
        Dim segura = String.Join("/", partes.Select(Function(s) Uri.EscapeDataString(s)).ToArray())
        Return baseNormalizada & segura
    End Function

    ''' <summary>
    ''' Builds a three-level path from the seed: the last digit of the seed's decimal CRC-32, the
    ''' first non-digit character of the MD5 hex ('0' if all are digits) and the first two hex
    ''' characters. E.g. CRC 3735928559 with MD5 '3a9f…' gives '9/a/3a'.
    ''' </summary>
    Private Function CalcularCarpetasIntermedias(semilla As String, hashMd5 As String) As String
        Dim crc = Crc32(Encoding.UTF8.GetBytes(semilla.ToLowerInvariant())).ToString(Globalization.CultureInfo.InvariantCulture)
        Dim ultimo As String = crc.Substring(crc.Length - 1, 1)

        Dim primeraLetra As String = "0"
        For Each c In hashMd5
            If Not Char.IsDigit(c) Then
                primeraLetra = c.ToString()
                Exit For
            End If
        Next

        Dim dosPrimeros As String = If(hashMd5.Length >= 2, hashMd5.Substring(0, 2), hashMd5.PadRight(2, "0"c))
        Return (ultimo & "/" & primeraLetra & "/" & dosPrimeros).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Lower-case 32-character hex MD5 of the UTF-8 bytes; Nothing is hashed as an empty string.
    ''' </summary>
    Private Function Md5Hex(texto As String) As String
        Using algoritmo As MD5 = MD5.Create()
            Dim bytes = algoritmo.ComputeHash(Encoding.UTF8.GetBytes(If(texto, String.Empty)))
            Dim sb As New StringBuilder(bytes.Length * 2)
            For Each b In bytes
                sb.Append(b.ToString("x2", Globalization.CultureInfo.InvariantCulture))
            Next
            Return sb.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Standard reflected CRC-32 table with polynomial 0xEDB88320. Each entry is its index shifted
    ''' right eight times, XOR-ing the polynomial whenever the bit shifted out is 1.
    ''' </summary>
    Private Shared Function CrearTablaCrc32() As UInteger()
        Dim tabla(255) As UInteger
        For i As Integer = 0 To tabla.Length - 1
            Dim valor As UInteger = CType(i, UInteger)
            For j As Integer = 0 To 7
                If (valor And 1UI) = 1UI Then
                    valor = (valor >> 1) Xor &HEDB88320UI
                Else
                    valor = valor >> 1
                End If
            Next
            tabla(i) = valor
        Next
        Return tabla
    End Function

    ''' <summary>
    ''' Table-driven CRC-32 with initial value 0xFFFFFFFF and a final inversion, the variant used by
    ''' ZIP and PNG; the ASCII text '123456789' gives 0xCBF43926.
    ''' </summary>
    Private Shared Function Crc32(bytes As Byte()) As UInteger
        Dim valor As UInteger = UInteger.MaxValue
        For Each b In bytes
            Dim indice As Byte = CType((valor And 255UI) Xor b, Byte)
            valor = (valor >> 8) Xor TablaCrc32(indice)
        Next
        Return Not valor
    End Function

    '===============================================================
    '  Apertura y cierre controlado de documentos auxiliares
    '===============================================================
    ' El añadido no debe dejar documentos auxiliares visibles ni cambiar la visibilidad
    ' de los que ya existían al iniciar la exportación.
    Private Function CapturarEstadoVisibilidadDocumentosSesion() As Dictionary(Of String, Boolean?)
        ' Maps each open document's session key to its visibility, or to Nothing when visibility
        ' cannot be read. It throws if any document has no key, so callers stop before opening
        ' documents they could not tell apart later.
        Dim estado As New Dictionary(Of String, Boolean?)(StringComparer.OrdinalIgnoreCase)
        For Each documento In ObtenerDocumentosSesion()
            Dim clave As String = ClaveDocumentoSesion(documento)
            If String.IsNullOrWhiteSpace(clave) Then
                Throw New InvalidOperationException("No se pudo identificar de forma segura un documento abierto en SOLIDWORKS.")
            End If
            Dim visible As Boolean? = Nothing
            Try
                visible = documento.Visible
            Catch
            End Try
            estado(clave) = visible
        Next
        Return estado
    End Function

    ''' <summary>
    ''' Key set of all open documents, built from the same snapshot and subject to the same
    ''' exception.
    ''' </summary>
    Private Function CapturarClavesDocumentosSesion() As HashSet(Of String)
        Dim estado As Dictionary(Of String, Boolean?) = CapturarEstadoVisibilidadDocumentosSesion()
        Return New HashSet(Of String)(estado.Keys, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Restores only documents that are in the snapshot with a known visibility; documents opened
    ''' afterwards are left alone. Returns False if a document cannot be keyed or its visibility
    ''' cannot be set.
    ''' </summary>
    Private Function RestaurarVisibilidadDocumentosSesion(estado As Dictionary(Of String, Boolean?)) As Boolean
        If estado Is Nothing Then Return True
        Dim correcto As Boolean = True
        For Each documento In ObtenerDocumentosSesion()
            Dim clave As String = ClaveDocumentoSesion(documento)
            If String.IsNullOrWhiteSpace(clave) Then
                correcto = False
                Continue For
            End If
            Dim visibleAntes As Boolean? = Nothing
            If estado.TryGetValue(clave, visibleAntes) AndAlso visibleAntes.HasValue Then
                Try
                    documento.Visible = visibleAntes.Value
                Catch
                    correcto = False
                End Try
            End If
        Next
        Return correcto
    End Function

    ''' <summary>
    ''' Adds the key of each open document absent from clavesAntes to the run-wide set and, if
    ''' given, to the caller's set. Keys are recorded before the exception for unkeyed documents is
    ''' thrown, so the identified newcomers are still tracked for closing.
    ''' </summary>
    Private Sub RegistrarDocumentosNuevos(clavesAntes As HashSet(Of String), clavesDeLaLlamada As HashSet(Of String))
        If clavesAntes Is Nothing Then Return
        Dim hayNoIdentificados As Boolean = False
        For Each documento In ObtenerDocumentosSesion()
            Dim clave As String = ClaveDocumentoSesion(documento)
            If String.IsNullOrWhiteSpace(clave) Then
                hayNoIdentificados = True
            ElseIf Not clavesAntes.Contains(clave) Then
                Me._documentosPropiedadExportador.Add(clave)
                If clavesDeLaLlamada IsNot Nothing Then clavesDeLaLlamada.Add(clave)
            End If
        Next

        If hayNoIdentificados Then
            Throw New InvalidOperationException("SOLIDWORKS abrió un documento auxiliar que no pudo identificarse con seguridad.")
        End If
    End Sub

    ''' <summary>
    ''' True when the document's key is in the set; used to tell whether OpenDoc6 returned a
    ''' document this call opened or one already in the session.
    ''' </summary>
    Private Function DocumentoPerteneceAlConjunto(documento As ModelDoc2, claves As HashSet(Of String)) As Boolean
        If documento Is Nothing OrElse claves Is Nothing Then Return False
        Dim clave As String = ClaveDocumentoSesion(documento)
        Return Not String.IsNullOrWhiteSpace(clave) AndAlso claves.Contains(clave)
    End Function

    Private Function CerrarDocumentosPropiedadExportador() As Boolean
        Return CerrarDocumentosPorClaves(Me._documentosPropiedadExportador)
    End Function

    Private Function CerrarDocumentosPorClaves(claves As HashSet(Of String)) As Boolean
        If claves Is Nothing OrElse claves.Count = 0 Then Return True

        ' Se vuelve al modelo original antes de gestionar auxiliares.
        Dim objetivo As New HashSet(Of String)(claves, StringComparer.OrdinalIgnoreCase)
        Dim documentoActivo As String = String.Empty
        Try
            documentoActivo = Me._modelo.GetTitle()
        Catch
        End Try
        ActivarDocumento(documentoActivo)

        ' Se hacen dos pasadas: algunos documentos solo se cierran cuando ya se han
        ' cerrado los que dependen de ellos.
        For intento As Integer = 1 To 2
            For Each documento In ObtenerDocumentosSesion()
                Dim clave As String = ClaveDocumentoSesion(documento)
                ' Only documents in the target set are closed. Keys enter these sets only for
                ' documents that were absent from an earlier snapshot, so documents open
                ' beforehand are not closed here.
                If String.IsNullOrWhiteSpace(clave) OrElse Not objetivo.Contains(clave) Then Continue For

                Dim ruta As String = String.Empty
                Dim titulo As String = String.Empty
                Try
                    ruta = documento.GetPathName()
                Catch
                End Try
                Try
                    titulo = documento.GetTitle()
                Catch
                End Try
                CerrarDocumentoSeguro(documento, ruta, titulo)
            Next
        Next

        ' Los auxiliares que siguen abiertos se ocultan y conservan su clave para un
        ' cierre posterior; solo se olvidan los que ya no aparecen en la sesión.
        Dim clavesActuales As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim cierreCompleto As Boolean = True
        ActivarDocumento(documentoActivo)
        For Each documento In ObtenerDocumentosSesion()
            Dim clave As String = ClaveDocumentoSesion(documento)
            If String.IsNullOrWhiteSpace(clave) Then
                cierreCompleto = False
                Continue For
            End If
            clavesActuales.Add(clave)
            If objetivo.Contains(clave) Then
                Try
                    ' A document that survived both passes is hidden rather than left visible to
                    ' the user.
                    documento.Visible = False
                Catch
                End Try
            End If
        Next

        Dim todosIdentificados As Boolean = cierreCompleto
        For Each clave In objetivo
            If clavesActuales.Contains(clave) Then
                cierreCompleto = False
                Continue For
            End If
            ' Keys are forgotten only when every open document could be identified; otherwise an
            ' unkeyed document might still be one of the targets, so its key is kept for a later
            ' attempt.
            If todosIdentificados Then
                Me._documentosPropiedadExportador.Remove(clave)
                claves.Remove(clave)
            End If
        Next
        ActivarDocumento(documentoActivo)
        ' True only when no target document remains open and every open document could be
        ' identified.
        Return cierreCompleto
    End Function

    Private Function ObtenerDocumentosSesion() As List(Of ModelDoc2)
        Dim documentos As New List(Of ModelDoc2)()
        ' GetDocuments may return an array or a single object; both are turned into a list of
        ' ModelDoc2.
        Dim datos As Object = Me._swApp.GetDocuments()
        Dim lista = TryCast(datos, Array)
        If lista IsNot Nothing Then
            For Each item In lista
                Dim documento = TryCast(item, ModelDoc2)
                If documento IsNot Nothing Then documentos.Add(documento)
            Next
        Else
            Dim documento = TryCast(datos, ModelDoc2)
            If documento IsNot Nothing Then documentos.Add(documento)
        End If
        Return documentos
    End Function

    ''' <summary>
    ''' Saved documents are keyed 'P|' + full path with backslashes, e.g. 'P|C:\m\tapa.slddrw';
    ''' unsaved ones 'T|' + document type + '|' + title. An empty key means the document cannot be
    ''' identified, which callers treat as a reason to stop or keep tracking.
    ''' </summary>
    Private Function ClaveDocumentoSesion(documento As ModelDoc2) As String
        If documento Is Nothing Then Return String.Empty
        Dim ruta As String = String.Empty
        Try
            ruta = documento.GetPathName().Trim()
        Catch
        End Try
        If Not String.IsNullOrWhiteSpace(ruta) Then
            Try
                ruta = Path.GetFullPath(ruta)
            Catch
            End Try
            Return "P|" & ruta.Replace("/"c, "\"c)
        End If

        Dim titulo As String = String.Empty
        Try
            titulo = documento.GetTitle().Trim()
        Catch
        End Try
        If String.IsNullOrWhiteSpace(titulo) Then Return String.Empty
        Dim tipo As Integer
        Try
            tipo = documento.GetType()
        Catch
            Return String.Empty
        End Try
        Return "T|" & tipo.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & titulo
    End Function

    ''' <summary>
    ''' Closes by title, using the known title, the title read now or the file name from the path,
    ''' in that order. When no title is available or CloseDoc throws, the document is hidden instead
    ''' and False is returned.
    ''' </summary>
    Private Function CerrarDocumentoSeguro(documento As ModelDoc2, ruta As String, tituloConocido As String) As Boolean
        If documento Is Nothing Then Return True
        Dim titulo As String = If(tituloConocido, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(titulo) Then
            Try
                titulo = documento.GetTitle().Trim()
            Catch
            End Try
        End If
        If String.IsNullOrWhiteSpace(titulo) AndAlso Not String.IsNullOrWhiteSpace(ruta) Then
            Try
                titulo = Path.GetFileName(ruta)
            Catch
            End Try
        End If
        If String.IsNullOrWhiteSpace(titulo) Then
            Try
                documento.Visible = False
            Catch
            End Try
            Return False
        End If
        Try
            Me._swApp.CloseDoc(titulo)
            Return True
        Catch
            Try
                documento.Visible = False
            Catch
            End Try
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Best-effort activation by title; blank titles and all errors are ignored.
    ''' </summary>
    Private Sub ActivarDocumento(titulo As String)
        If String.IsNullOrWhiteSpace(titulo) Then Return
        Try
            Dim errores As Integer = 0
            Me._swApp.ActivateDoc2(titulo, True, errores)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Activates by title, then confirms through session keys that the expected document is the
    ''' active one.
    ''' </summary>
    Private Function ActivarDocumentoVerificado(documentoEsperado As ModelDoc2, titulo As String) As Boolean
        If documentoEsperado Is Nothing OrElse String.IsNullOrWhiteSpace(titulo) Then Return False
        Try
            Dim errores As Integer = 0
            Me._swApp.ActivateDoc2(titulo, True, errores)
            Dim activo = TryCast(Me._swApp.ActiveDoc, ModelDoc2)
            If activo Is Nothing Then Return False
            Dim claveEsperada As String = ClaveDocumentoSesion(documentoEsperado)
            Dim claveActiva As String = ClaveDocumentoSesion(activo)
            Return Not String.IsNullOrWhiteSpace(claveEsperada) AndAlso
                   String.Equals(claveEsperada, claveActiva, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    '===============================================================
    '  Ejecución en el hilo principal y control de errores
    '===============================================================
    Private Function EnHiloSolidWorks(Of T)(accion As Func(Of T)) As T
        ' From another thread the function runs on the invoker's thread and the caller waits for
        ' its result; on the invoker's own thread it is called directly.
        If Me._invocador.InvokeRequired Then
            Return CType(Me._invocador.Invoke(accion, New Object() {}), T)
        Else
            Return accion()
        End If
    End Function

    Private Sub Informar(porcentaje As Integer, texto As String)
        Try
            ' Clamps to 0..100 and never lowers the reported value, so calls with 0 from errors
            ' and warnings keep the current percentage; e.g. after 44, Informar(0, …) raises
            ' Progreso(44, …).
            Dim valor As Integer = Math.Max(0, Math.Min(100, porcentaje))
            If valor > Me._ultimoProgreso Then Me._ultimoProgreso = valor
            RaiseEvent Progreso(Me._ultimoProgreso, If(texto, String.Empty))
        Catch
        End Try
    End Sub

    Private Sub RegistrarError(mensaje As String)
        If String.IsNullOrWhiteSpace(mensaje) Then Return
        SyncLock Me._errores
            ' Identical messages are stored once; each one is also echoed through Progreso with an
            ' 'ERROR:' prefix.
            If Not Me._errores.Contains(mensaje) Then Me._errores.Add(mensaje)
        End SyncLock
        Informar(0, "ERROR: " & mensaje)
    End Sub

    Private Sub RegistrarAviso(mensaje As String)
        If String.IsNullOrWhiteSpace(mensaje) Then Return
        SyncLock Me._avisos
            If Not Me._avisos.Contains(mensaje) Then Me._avisos.Add(mensaje)
        End SyncLock
        Informar(0, "AVISO: " & mensaje)
    End Sub

    Private Sub Exigir(condicion As Boolean, mensaje As String)
        If condicion Then Return
        Fallar(mensaje)
    End Sub

    Private Sub Fallar(mensaje As String)
        ' Records the message before throwing, so Exportar's Catch for this exception type does
        ' not log it again.
        RegistrarError(mensaje)
        Throw New ExportacionARControladaException(mensaje)
    End Sub

    ''' <summary>
    ''' Joins the distinct, non-blank messages of the exception and its inner chain with ' | ',
    ''' outermost first; e.g. 'A' wrapping 'B' wrapping 'A' gives 'A | B'.
    ''' </summary>
    Private Function MensajeExcepcion(ex As Exception) As String
        Dim mensajes As New List(Of String)
        Dim actual As Exception = ex
        Do While actual IsNot Nothing
            If Not String.IsNullOrWhiteSpace(actual.Message) AndAlso Not mensajes.Contains(actual.Message) Then
                mensajes.Add(actual.Message)
            End If
            actual = actual.InnerException
        Loop
        Return String.Join(" | ", mensajes)
    End Function

    ' Comprueba, con rutas canónicas, que la ruta está inequívocamente dentro de la
    ' carpeta indicada.
    Private Function EsRutaDentroDeCarpeta(ruta As String, carpeta As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ruta) OrElse String.IsNullOrWhiteSpace(carpeta) Then Return False
            ' A separator is appended to the folder so prefix matching respects folder boundaries:
            ' 'C:\t\abc' contains 'C:\t\abc\x.glb' but not 'C:\t\abcd\x.glb'.
            Dim carpetaCompleta As String = Path.GetFullPath(carpeta).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim rutaCompleta As String = Path.GetFullPath(ruta)
            Return rutaCompleta.StartsWith(carpetaCompleta, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts a folder only if it sits directly inside the system temp folder and its name is the
    ''' temp prefix plus 32 hex digits. The normalised path is returned in completa for the delete
    ''' helpers.
    ''' </summary>
    Private Function IntentarObtenerCarpetaTemporalPropia(carpeta As String, ByRef completa As String) As Boolean
        completa = String.Empty
        Try
            If String.IsNullOrWhiteSpace(carpeta) Then Return False

            completa = Path.GetFullPath(carpeta).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim carpetaTemporal As String =
                Path.GetFullPath(Path.GetTempPath()).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)

            Dim padre As DirectoryInfo = Directory.GetParent(completa)
            If padre Is Nothing OrElse
               Not String.Equals(padre.FullName.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
                                 carpetaTemporal,
                                 StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            ' Solo el formato generado por esta exportación puede ser tocado en limpieza.
            Dim patron As String = "^" & Regex.Escape(PrefijoTemporal) & "[0-9a-f]{32}$"
            Return Regex.IsMatch(Path.GetFileName(completa),
                                 patron,
                                 RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        Catch
            completa = String.Empty
            Return False
        End Try
    End Function

    ' Un archivo subido se trata como error recuperable si el sistema temporal aún
    ' conserva un bloqueo transitorio; primero se intenta liberar y después borrar.
    Private Function EliminarArchivoTemporalSubidoSeguro(rutaArchivo As String,
                                                          carpetaTemporal As String) As Boolean
        Dim completaTemporal As String = String.Empty
        ' Deletion is refused for files outside a folder of this run's shape.
        If Not IntentarObtenerCarpetaTemporalPropia(carpetaTemporal, completaTemporal) Then
            Return False
        End If
        If Not EsRutaDentroDeCarpeta(rutaArchivo, completaTemporal) Then Return False

        Dim completaArchivo As String
        Try
            completaArchivo = Path.GetFullPath(rutaArchivo)
        Catch
            Return False
        End Try

        ' Up to three tries, each clearing attributes such as read-only before deleting. Failed
        ' tries are followed by pauses of 75, 150 and 225 ms, 450 ms at most.
        For intento As Integer = 1 To 3
            Try
                If Not File.Exists(completaArchivo) Then Return True
                File.SetAttributes(completaArchivo, FileAttributes.Normal)
                File.Delete(completaArchivo)
                If Not File.Exists(completaArchivo) Then Return True
            Catch
            End Try
            Threading.Thread.Sleep(75 * intento)
        Next

        Return Not File.Exists(completaArchivo)
    End Function

    ' Los archivos bloqueados persistentes se recuerdan para un reintento silencioso
    ' al final de la exportación, sin interrumpir ni alargar la publicación de los datos finales.
    Private Sub RegistrarTemporalSubidoPendiente(rutaArchivo As String,
                                                  carpetaTemporal As String)
        Dim completaTemporal As String = String.Empty
        If Not IntentarObtenerCarpetaTemporalPropia(carpetaTemporal, completaTemporal) OrElse
           Not EsRutaDentroDeCarpeta(rutaArchivo, completaTemporal) Then
            Return
        End If

        Try
            ' Stored as a full path so the set's ignore-case comparison treats different spellings
            ' of the same file as one entry.
            Me._temporalesSubidosPendientes.Add(Path.GetFullPath(rutaArchivo))
        Catch
        End Try
    End Sub

    Private Sub ReintentarEliminacionTemporalesSubidos(carpetaTemporal As String)
        ' Iterates over a copy so entries can be removed from the set during the loop.
        For Each rutaPendiente In New List(Of String)(Me._temporalesSubidosPendientes)
            If EliminarArchivoTemporalSubidoSeguro(rutaPendiente, carpetaTemporal) Then
                Me._temporalesSubidosPendientes.Remove(rutaPendiente)
            End If
        Next
    End Sub

    ' Después de borrar el contenido esperado, solo se quita la carpeta si está vacía;
    ' así no se eliminarán archivos nuevos o inesperados de forma accidental.
    Private Function EliminarDirectoriosTemporalesVaciosSeguro(carpeta As String) As Boolean
        Dim completaTemporal As String = String.Empty
        If Not IntentarObtenerCarpetaTemporalPropia(carpeta, completaTemporal) Then
            Return False
        End If

        Try
            If Not Directory.Exists(completaTemporal) Then Return True

            ' Se recorren de la ruta más larga a la más corta para borrar primero
            ' las subcarpetas más profundas que estén vacías.
            Dim subcarpetas As New List(Of String)(
                Directory.GetDirectories(completaTemporal, "*", SearchOption.AllDirectories))
            ' Longest paths come first, so children are visited before their parents and nested
            ' empty folders disappear bottom-up in one pass.
            subcarpetas.Sort(Function(a, b) b.Length.CompareTo(a.Length))
            For Each subcarpeta In subcarpetas
                Try
                    If Directory.Exists(subcarpeta) AndAlso
                       Directory.GetFileSystemEntries(subcarpeta).Length = 0 Then
                        Directory.Delete(subcarpeta, False)
                    End If
                Catch
                End Try
            Next

            If Directory.Exists(completaTemporal) AndAlso
               Directory.GetFileSystemEntries(completaTemporal).Length = 0 Then
                Directory.Delete(completaTemporal, False)
            End If
            ' True when the run folder is gone; leftover files keep it in place, and Exportar then
            ' warns.
            Return Not Directory.Exists(completaTemporal)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Contexto que resume el modelo activo y se captura una única vez en el hilo principal.
    ''' </summary>
    Private Class ContextoModeloAR
        Public Property RutaModelo As String
        Public Property NombreArchivo As String
        Public Property NombreModelo As String
        Public Property TituloDocumento As String
        Public Property Configuracion As String
        ''' <summary>
        ''' swDocumentTypes_e value of the active model, stored as Integer.
        ''' </summary>
        Public Property TipoDocumento As Integer
        Public Property RutaPlanoPrincipal As String
        Public Property NombrePlano As String
        ''' <summary>
        ''' 32-character lower-case MD5 of file name plus configuration; base name of the GLB and
        ''' HTML.
        ''' </summary>
        Public Property HashModelo As String
        ''' <summary>
        ''' Three-segment path such as '9/a/3a' from CalcularCarpetasIntermedias.
        ''' </summary>
        Public Property CarpetasIntermedias As String
        ''' <summary>
        ''' Decimal CRC-32 of HashModelo; last segment of the public folder and base name of the QR
        ''' and preview PNGs.
        ''' </summary>
        Public Property ChecksumCarpeta As String
        ''' <summary>
        ''' Public folder URL, ending in '/'.
        ''' </summary>
        Public Property CarpetaPublica As String
        ''' <summary>
        ''' R2 key prefix without leading or trailing slashes.
        ''' </summary>
        Public Property PrefijoR2 As String
        ''' <summary>
        ''' Public URL of the HTML page; it is what the QR encodes.
        ''' </summary>
        Public Property UrlModelo As String
        Public Property Raiz As NodoArbolAR
    End Class

    ''' <summary>
    ''' Nodo del árbol con sus propiedades personalizadas y sus hijos.
    ''' </summary>
    Private Class NodoArbolAR
        Public Property Nombre As String = String.Empty
        Public Property RutaCompleta As String = String.Empty
        Public Property Archivo As String = String.Empty
        Public Property Configuracion As String = String.Empty
        ''' <summary>
        ''' Number of siblings sharing this node's path and referenced configuration, not a total
        ''' across the whole assembly.
        ''' </summary>
        Public Property Cantidad As Integer = 1
        ''' <summary>
        ''' swDocumentTypes_e value; swDocNONE when the document was not loaded and the extension
        ''' was not recognised.
        ''' </summary>
        Public Property TipoDocumento As Integer
        ''' <summary>
        ''' Derived drawing path, which may name a file that does not exist.
        ''' </summary>
        Public Property RutaPlano As String = String.Empty
        ''' <summary>
        ''' Custom properties with resolved values only, keyed ignoring case.
        ''' </summary>
        Public Property Propiedades As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Property Hijos As New List(Of NodoArbolAR)()
    End Class

    ''' <summary>
    ''' Artefacto generado localmente para un subensamblaje o plano de componente.
    ''' </summary>
    Private Class ArtefactoAR
        ''' <summary>
        ''' Local file inside the run's temp folder.
        ''' </summary>
        Public Property RutaLocal As String
        ''' <summary>
        ''' Path relative to the model's remote folder, e.g. 'planos/tapa.pdf' or 'subs/brazo.glb'.
        ''' </summary>
        Public Property RutaRelativa As String
        ''' <summary>
        ''' ClaveNodo of the tree node the file belongs to; left unset for the main PDF.
        ''' </summary>
        Public Property ClaveNodo As String
    End Class

    ''' <summary>
    ''' Señala que un documento ya no cumple los requisitos y debe cortarse el proceso.
    ''' </summary>
    Private Class ExportacionARControladaException
        Inherits Exception
        ''' <summary>
        ''' Created only by Fallar, after the message is already in the error list.
        ''' </summary>
        Public Sub New(mensaje As String)
            MyBase.New(mensaje)
        End Sub
    End Class

End Class
