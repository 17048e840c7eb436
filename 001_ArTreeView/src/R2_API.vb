Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Cliente de la API de almacenamiento AR (R2). Todas las llamadas van por HTTPS a la base de la
''' API recibida y llevan la API key en la cabecera X-Api-Key. Los objetos se guardan bajo una
''' clave que coincide con la ruta de su URL pública, por ejemplo
''' "arfilesr2/ar-cliente/7/f/3f/123456789/meta.json".
''' </summary>
''' <remarks>
''' Protocolo:
''' PUT {api}/upload?key={clave}  cuerpo = bytes del archivo; 2xx = subido.
''' GET {api}/meta?key={clave}    200 con {"exists":true,"content":"..."} o {"exists":false}.
''' 401/403 = credencial rechazada, 400 = clave no válida, 413 = demasiado grande,
''' 404/405/501 = lectura de metadatos no desplegada, 408/429/5xx o red = fallo temporal.
''' </remarks>
Public Module R2_API

    Private Const CabeceraApiKey As String = "X-Api-Key"
    Private Const AgenteUsuario As String = "DalrelioAR-Addin/1.0"
    ' Same limit as the public meta.json read in ExportadorAR: 1 MiB of content.
    Private Const LimiteMetaBytes As Integer = 1024 * 1024
    ' The JSON envelope escapes the content, so the response itself may be larger.
    Private Const LimiteRespuestaMetaBytes As Integer = 8 * LimiteMetaBytes

    ''' <summary>
    ''' Resultado de una lectura autenticada de metadatos.
    ''' </summary>
    Public Enum R2EstadoLecturaMeta
        ''' <summary>La lectura se completó: el objeto existe o no existe.</summary>
        Correcta = 0
        ''' <summary>La API no ofrece todavía la lectura de metadatos.</summary>
        EndpointNoDisponible = 1
        ''' <summary>La API rechazó la API key.</summary>
        NoAutorizada = 2
        ''' <summary>La API rechazó la clave pedida.</summary>
        RutaInvalida = 3
        ''' <summary>El objeto supera el tamaño máximo de metadatos.</summary>
        DemasiadoGrande = 4
        ''' <summary>Fallo de red o del servidor que puede reintentarse.</summary>
        Temporal = 5
        ''' <summary>La respuesta no tiene el formato esperado.</summary>
        RespuestaInvalida = 6
    End Enum

    ''' <summary>
    ''' Sube un archivo local bajo la clave indicada. Devuelve True solo con una respuesta 2xx.
    ''' </summary>
    Public Function R2_SubirArchivo(apiBase As String, apiKey As String, rutaLocal As String, clave As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(apiBase) OrElse String.IsNullOrWhiteSpace(apiKey) Then Return False
            If String.IsNullOrWhiteSpace(rutaLocal) OrElse Not File.Exists(rutaLocal) Then Return False
            Dim claveNormalizada = R2_RutaToKey(clave)
            If String.IsNullOrWhiteSpace(claveNormalizada) Then Return False

            Dim solicitud = CrearSolicitud(apiBase, "upload", claveNormalizada, apiKey)
            solicitud.Method = "PUT"
            solicitud.ContentType = TipoContenido(rutaLocal)
            solicitud.Timeout = 300000
            solicitud.ReadWriteTimeout = 300000
            ' The file is streamed, never held whole in memory (uploads reach 255 MB).
            solicitud.AllowWriteStreamBuffering = False
            Using origen As New FileStream(rutaLocal, FileMode.Open, FileAccess.Read, FileShare.Read)
                solicitud.ContentLength = origen.Length
                Using destino = solicitud.GetRequestStream()
                    origen.CopyTo(destino, 81920)
                End Using
            End Using
            Using respuesta = CType(solicitud.GetResponse(), HttpWebResponse)
                Return CInt(respuesta.StatusCode) >= 200 AndAlso CInt(respuesta.StatusCode) < 300
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lee un objeto de metadatos con la API key. Con Correcta, <paramref name="existe"/> dice si
    ''' el objeto está publicado y <paramref name="contenido"/> trae su texto.
    ''' </summary>
    Public Function R2_LeerMetaDetallada(apiBase As String,
                                         apiKey As String,
                                         rutaRemota As String,
                                         ByRef existe As Boolean,
                                         ByRef contenido As String) As R2EstadoLecturaMeta
        existe = False
        contenido = String.Empty
        Dim clave = R2_RutaToKey(rutaRemota)
        If String.IsNullOrWhiteSpace(clave) Then Return R2EstadoLecturaMeta.RutaInvalida
        If String.IsNullOrWhiteSpace(apiBase) OrElse String.IsNullOrWhiteSpace(apiKey) Then Return R2EstadoLecturaMeta.NoAutorizada

        Dim cuerpo As String
        Try
            Dim solicitud = CrearSolicitud(apiBase, "meta", clave, apiKey)
            solicitud.Method = "GET"
            solicitud.Accept = "application/json"
            solicitud.Timeout = 20000
            solicitud.ReadWriteTimeout = 20000
            Using respuesta = CType(solicitud.GetResponse(), HttpWebResponse)
                If respuesta.StatusCode <> HttpStatusCode.OK Then Return EstadoDesdeCodigo(CInt(respuesta.StatusCode))
                If respuesta.ContentLength > LimiteRespuestaMetaBytes Then Return R2EstadoLecturaMeta.DemasiadoGrande
                Dim bytes = LeerLimitado(respuesta.GetResponseStream(), LimiteRespuestaMetaBytes)
                If bytes Is Nothing Then Return R2EstadoLecturaMeta.DemasiadoGrande
                cuerpo = Encoding.UTF8.GetString(bytes)
            End Using
        Catch ex As WebException
            Dim respuesta = TryCast(ex.Response, HttpWebResponse)
            If respuesta Is Nothing Then Return R2EstadoLecturaMeta.Temporal
            Try
                Return EstadoDesdeCodigo(CInt(respuesta.StatusCode))
            Finally
                respuesta.Close()
            End Try
        Catch
            Return R2EstadoLecturaMeta.Temporal
        End Try

        Try
            Dim sobre = Newtonsoft.Json.Linq.JObject.Parse(cuerpo)
            Dim marca = sobre("exists")
            If marca Is Nothing OrElse marca.Type <> Newtonsoft.Json.Linq.JTokenType.Boolean Then Return R2EstadoLecturaMeta.RespuestaInvalida
            If Not CBool(marca) Then Return R2EstadoLecturaMeta.Correcta
            Dim texto = sobre("content")
            If texto Is Nothing OrElse texto.Type <> Newtonsoft.Json.Linq.JTokenType.String Then Return R2EstadoLecturaMeta.RespuestaInvalida
            Dim valor = CStr(texto)
            If Encoding.UTF8.GetByteCount(valor) > LimiteMetaBytes Then Return R2EstadoLecturaMeta.DemasiadoGrande
            If valor.Length > 0 AndAlso valor(0) = ChrW(&HFEFF) Then valor = valor.Substring(1)
            existe = True
            contenido = valor
            Return R2EstadoLecturaMeta.Correcta
        Catch
            Return R2EstadoLecturaMeta.RespuestaInvalida
        End Try
    End Function

    ''' <summary>
    ''' Convierte una URL o ruta en clave de almacenamiento: sin esquema ni host, sin consulta ni
    ''' fragmento, con "/" como separador y sin barras al principio ni al final.
    ''' Ejemplo: "https://ar.dalrelio.example/arfilesr2/ar-x/a.glb" da "arfilesr2/ar-x/a.glb".
    ''' </summary>
    Public Function R2_RutaToKey(ruta As String) As String
        If String.IsNullOrWhiteSpace(ruta) Then Return String.Empty
        Dim texto = ruta.Trim().Replace("\"c, "/"c)
        Dim esquema = texto.IndexOf("://", StringComparison.Ordinal)
        If esquema >= 0 Then
            Dim inicioRuta = texto.IndexOf("/"c, esquema + 3)
            texto = If(inicioRuta < 0, String.Empty, texto.Substring(inicioRuta))
        End If
        Dim corte = texto.IndexOfAny(New Char() {"?"c, "#"c})
        If corte >= 0 Then texto = texto.Substring(0, corte)
        Dim partes = texto.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
        Return String.Join("/", partes.Select(Function(p) Uri.UnescapeDataString(p)).ToArray())
    End Function

    Private Function CrearSolicitud(apiBase As String, operacion As String, clave As String, apiKey As String) As HttpWebRequest
        Dim direccion = apiBase.Trim().TrimEnd("/"c) & "/" & operacion & "?key=" & Uri.EscapeDataString(clave)
        Dim solicitud = CType(WebRequest.Create(direccion), HttpWebRequest)
        solicitud.UserAgent = AgenteUsuario
        ' The key travels only in its header, and redirects are not followed so it never reaches
        ' another host.
        solicitud.AllowAutoRedirect = False
        solicitud.Headers(CabeceraApiKey) = apiKey.Trim()
        Return solicitud
    End Function

    Private Function EstadoDesdeCodigo(codigo As Integer) As R2EstadoLecturaMeta
        Select Case codigo
            Case 401, 403
                Return R2EstadoLecturaMeta.NoAutorizada
            Case 400, 422
                Return R2EstadoLecturaMeta.RutaInvalida
            Case 413
                Return R2EstadoLecturaMeta.DemasiadoGrande
            Case 404, 405, 501
                Return R2EstadoLecturaMeta.EndpointNoDisponible
            Case 408, 429
                Return R2EstadoLecturaMeta.Temporal
            Case Is >= 500
                Return R2EstadoLecturaMeta.Temporal
            Case Else
                Return R2EstadoLecturaMeta.RespuestaInvalida
        End Select
    End Function

    ' Devuelve Nothing cuando el flujo supera el límite.
    Private Function LeerLimitado(flujo As Stream, limite As Integer) As Byte()
        If flujo Is Nothing Then Return New Byte() {}
        Using memoria As New MemoryStream()
            Dim buffer(8191) As Byte
            Do
                Dim leidos = flujo.Read(buffer, 0, buffer.Length)
                If leidos <= 0 Then Exit Do
                If memoria.Length + leidos > limite Then Return Nothing
                memoria.Write(buffer, 0, leidos)
            Loop
            Return memoria.ToArray()
        End Using
    End Function

    Private Function TipoContenido(ruta As String) As String
        Select Case Path.GetExtension(ruta).ToLowerInvariant()
            Case ".glb" : Return "model/gltf-binary"
            Case ".html" : Return "text/html; charset=utf-8"
            Case ".json" : Return "application/json"
            Case ".png" : Return "image/png"
            Case ".pdf" : Return "application/pdf"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

End Module
