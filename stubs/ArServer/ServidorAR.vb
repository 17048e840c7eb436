' Stand-in for the AR storage API (https://api.dalrelio.example) and the public AR file host
' (https://ar.dalrelio.example), both served on one HTTPS port. It speaks the protocol of
' 001_ArTreeView/src/R2_API.vb:
'   PUT /upload?key=K   (header X-Api-Key)  stores the body under K            -> 201
'   GET /meta?key=K     (header X-Api-Key)  {"exists":true,"content":"..."} or {"exists":false}
'   wrong or missing API key -> 403; a key not under "arfilesr2/ar-" or with "."/".." -> 400;
'   upload over 255 MiB or metadata over 1 MiB -> 413; anything else -> 404.
' The public host answers GET /K with the stored file (404 when absent). Files live in the
' folder given at start, one file per key. scripts/ar-hosts.sh maps both names to 127.0.0.1 and
' makes the certificate's CA trusted.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Public Class ServidorAR

    Public Const HostApi As String = "api.dalrelio.example"
    Public Const HostPublico As String = "ar.dalrelio.example"
    Private Const PrefijoClaves As String = "arfilesr2/ar-"
    Private Const LimiteSubidaBytes As Long = 255L * 1024L * 1024L
    Private Const LimiteMetaBytes As Long = 1024L * 1024L

    Private ReadOnly _carpeta As String
    Private ReadOnly _apiKey As String
    Private ReadOnly _certificado As X509Certificate2
    Private ReadOnly _puerto As Integer
    Private _escucha As TcpListener
    Private _hilo As Thread

    ''' <summary>Writes one line per request; Console by default.</summary>
    Public Property Registro As Action(Of String) = Sub(linea) Console.WriteLine(linea)

    Public Sub New(carpeta As String, apiKey As String, certificado As X509Certificate2, Optional puerto As Integer = 443)
        _carpeta = Path.GetFullPath(carpeta)
        _apiKey = apiKey
        _certificado = certificado
        _puerto = puerto
    End Sub

    ''' <summary>The server certificate made by scripts/ar-hosts.sh: server.pfx in
    ''' $DALRELIO_AR_CERTS, by default /var/lib/dalrelio-ar.</summary>
    Public Shared Function CertificadoPredeterminado() As X509Certificate2
        Dim carpeta = Environment.GetEnvironmentVariable("DALRELIO_AR_CERTS")
        Dim ruta = Path.Combine(If(String.IsNullOrWhiteSpace(carpeta), "/var/lib/dalrelio-ar", carpeta), "server.pfx")
        If Not File.Exists(ruta) Then Throw New FileNotFoundException("No " & ruta & ": run scripts/ar-hosts.sh first.")
        Return New X509Certificate2(ruta, "dalrelio", X509KeyStorageFlags.Exportable)
    End Function

    Public Sub Iniciar()
        Directory.CreateDirectory(_carpeta)
        _escucha = New TcpListener(IPAddress.Loopback, _puerto)
        _escucha.Start()
        _hilo = New Thread(AddressOf Aceptar) With {.IsBackground = True, .Name = "ArServer"}
        _hilo.Start()
    End Sub

    Public Sub Detener()
        Try
            _escucha?.Stop()
        Catch
        End Try
    End Sub

    Private Sub Aceptar()
        Do
            Dim cliente As TcpClient
            Try
                cliente = _escucha.AcceptTcpClient()
            Catch
                Return
            End Try
            ThreadPool.QueueUserWorkItem(Sub(estado) Atender(cliente))
        Loop
    End Sub

    Private Sub Atender(cliente As TcpClient)
        Try
            Using cliente
                cliente.ReceiveTimeout = 60000
                cliente.SendTimeout = 60000
                Using ssl As New SslStream(cliente.GetStream(), False)
                    ssl.AuthenticateAsServer(_certificado, False, SslProtocols.Tls12, False)
                    Dim peticion = LeerPeticion(ssl)
                    If peticion Is Nothing Then Return
                    Dim codigo = Responder(ssl, peticion)
                    Registro?.Invoke($"{peticion.Metodo} {peticion.Host}{peticion.Ruta} -> {codigo}")
                End Using
            End Using
        Catch ex As Exception
            Registro?.Invoke("connection failed: " & ex.Message)
        End Try
    End Sub

    Private Function Responder(ssl As Stream, peticion As Peticion) As Integer
        If String.Equals(peticion.Host, HostPublico, StringComparison.OrdinalIgnoreCase) Then
            If peticion.Metodo <> "GET" Then Return Enviar(ssl, 405, "method not allowed")
            Dim claveUrl = String.Join("/", peticion.Ruta.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries).
                                               Select(Function(p) Uri.UnescapeDataString(p)))
            Dim rutaPublica = RutaDeClave(claveUrl)
            If rutaPublica Is Nothing OrElse Not File.Exists(rutaPublica) Then Return Enviar(ssl, 404, "not found")
            Return EnviarArchivo(ssl, rutaPublica)
        End If
        If Not String.Equals(peticion.Host, HostApi, StringComparison.OrdinalIgnoreCase) Then
            Return Enviar(ssl, 404, "unknown host")
        End If

        Dim operacion = peticion.Ruta.Trim("/"c)
        If operacion <> "upload" AndAlso operacion <> "meta" Then Return Enviar(ssl, 404, "not found")
        If String.IsNullOrEmpty(_apiKey) OrElse Not String.Equals(peticion.Cabecera("x-api-key"), _apiKey, StringComparison.Ordinal) Then
            Return Enviar(ssl, 403, "{""error"":""forbidden""}", "application/json")
        End If
        Dim clave = peticion.Parametro("key")
        Dim ruta = RutaDeClave(clave)
        If ruta Is Nothing Then Return Enviar(ssl, 400, "{""error"":""invalid key""}", "application/json")

        If operacion = "meta" Then
            If peticion.Metodo <> "GET" Then Return Enviar(ssl, 405, "method not allowed")
            If Not File.Exists(ruta) Then Return Enviar(ssl, 200, "{""exists"":false}", "application/json")
            If New FileInfo(ruta).Length > LimiteMetaBytes Then Return Enviar(ssl, 413, "{""error"":""too large""}", "application/json")
            Dim sobre As New Newtonsoft.Json.Linq.JObject()
            sobre("exists") = True
            sobre("content") = File.ReadAllText(ruta, Encoding.UTF8)
            Return Enviar(ssl, 200, sobre.ToString(Newtonsoft.Json.Formatting.None), "application/json")
        End If

        If peticion.Metodo <> "PUT" Then Return Enviar(ssl, 405, "method not allowed")
        Dim longitud As Long
        If Not Long.TryParse(peticion.Cabecera("content-length"), longitud) OrElse longitud < 0 Then Return Enviar(ssl, 411, "length required")
        If longitud > LimiteSubidaBytes Then Return Enviar(ssl, 413, "{""error"":""too large""}", "application/json")
        If String.Equals(peticion.Cabecera("expect"), "100-continue", StringComparison.OrdinalIgnoreCase) Then
            Dim continuar = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            ssl.Write(continuar, 0, continuar.Length)
            ssl.Flush()
        End If
        ' The body goes to a side file and replaces the stored object only once complete.
        Directory.CreateDirectory(Path.GetDirectoryName(ruta))
        Dim temporal = ruta & "." & Guid.NewGuid().ToString("N") & ".part"
        Try
            Using destino As New FileStream(temporal, FileMode.CreateNew, FileAccess.Write)
                Dim buffer(81919) As Byte
                Dim pendiente = longitud
                Do While pendiente > 0
                    Dim leidos = ssl.Read(buffer, 0, CInt(Math.Min(buffer.Length, pendiente)))
                    If leidos <= 0 Then Throw New IOException("upload cut short")
                    destino.Write(buffer, 0, leidos)
                    pendiente -= leidos
                Loop
            End Using
            If File.Exists(ruta) Then File.Delete(ruta)
            File.Move(temporal, ruta)
        Finally
            If File.Exists(temporal) Then File.Delete(temporal)
        End Try
        Return Enviar(ssl, 201, "{""ok"":true}", "application/json")
    End Function

    ' A key maps to one file under the folder; Nothing when it is outside "arfilesr2/ar-" or has
    ' empty, "." or ".." segments.
    Private Function RutaDeClave(clave As String) As String
        If String.IsNullOrEmpty(clave) OrElse clave.Length > 1024 Then Return Nothing
        If Not clave.StartsWith(PrefijoClaves, StringComparison.Ordinal) Then Return Nothing
        Dim partes = clave.Split("/"c)
        For Each parte In partes
            If parte.Length = 0 OrElse parte = "." OrElse parte = ".." OrElse parte.Contains("\") OrElse
               parte.Any(Function(c) c < " "c) Then Return Nothing
        Next
        Return Path.Combine(_carpeta, Path.Combine(partes))
    End Function

    Private Function Enviar(ssl As Stream, codigo As Integer, texto As String, Optional tipo As String = "text/plain; charset=utf-8") As Integer
        Dim cuerpo = Encoding.UTF8.GetBytes(texto)
        EscribirCabecera(ssl, codigo, tipo, cuerpo.Length)
        ssl.Write(cuerpo, 0, cuerpo.Length)
        ssl.Flush()
        Return codigo
    End Function

    Private Function EnviarArchivo(ssl As Stream, ruta As String) As Integer
        Using origen As New FileStream(ruta, FileMode.Open, FileAccess.Read, FileShare.Read)
            EscribirCabecera(ssl, 200, TipoContenido(ruta), origen.Length)
            origen.CopyTo(ssl)
        End Using
        ssl.Flush()
        Return 200
    End Function

    Private Sub EscribirCabecera(ssl As Stream, codigo As Integer, tipo As String, longitud As Long)
        Dim texto = $"HTTP/1.1 {codigo} {CType(codigo, HttpStatusCode)}" & vbCrLf &
                    $"Content-Type: {tipo}" & vbCrLf &
                    $"Content-Length: {longitud}" & vbCrLf &
                    "Cache-Control: no-store" & vbCrLf &
                    "Connection: close" & vbCrLf & vbCrLf
        Dim bytes = Encoding.ASCII.GetBytes(texto)
        ssl.Write(bytes, 0, bytes.Length)
    End Sub

    Private Shared Function TipoContenido(ruta As String) As String
        Select Case Path.GetExtension(ruta).ToLowerInvariant()
            Case ".glb" : Return "model/gltf-binary"
            Case ".html" : Return "text/html; charset=utf-8"
            Case ".json" : Return "application/json"
            Case ".png" : Return "image/png"
            Case ".pdf" : Return "application/pdf"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    ' Reads the request line and headers (up to 64 KB); the body stays in the stream.
    Private Function LeerPeticion(ssl As Stream) As Peticion
        Dim cabecera As New List(Of Byte)()
        Do
            Dim b = ssl.ReadByte()
            If b < 0 Then Return Nothing
            cabecera.Add(CByte(b))
            If cabecera.Count > 65536 Then Return Nothing
        Loop Until cabecera.Count >= 4 AndAlso cabecera(cabecera.Count - 4) = 13 AndAlso cabecera(cabecera.Count - 3) = 10 AndAlso
                   cabecera(cabecera.Count - 2) = 13 AndAlso cabecera(cabecera.Count - 1) = 10
        Dim lineas = Encoding.ASCII.GetString(cabecera.ToArray()).Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim primera = lineas(0).Split(" "c)
        If primera.Length < 3 Then Return Nothing
        Dim peticion As New Peticion() With {.Metodo = primera(0).ToUpperInvariant()}
        Dim destino = primera(1)
        Dim interrogacion = destino.IndexOf("?"c)
        peticion.Ruta = If(interrogacion >= 0, destino.Substring(0, interrogacion), destino)
        If interrogacion >= 0 Then
            For Each par In destino.Substring(interrogacion + 1).Split("&"c)
                Dim igual = par.IndexOf("="c)
                If igual > 0 Then peticion.Parametros(Uri.UnescapeDataString(par.Substring(0, igual))) = Uri.UnescapeDataString(par.Substring(igual + 1).Replace("+", " "))
            Next
        End If
        For Each linea In lineas.Skip(1)
            Dim dosPuntos = linea.IndexOf(":"c)
            If dosPuntos > 0 Then peticion.Cabeceras(linea.Substring(0, dosPuntos).Trim()) = linea.Substring(dosPuntos + 1).Trim()
        Next
        Dim host = peticion.Cabecera("host")
        Dim puerto = host.IndexOf(":"c)
        peticion.Host = If(puerto >= 0, host.Substring(0, puerto), host)
        Return peticion
    End Function

    Private Class Peticion
        Public Property Metodo As String
        Public Property Host As String
        Public Property Ruta As String
        Public ReadOnly Property Parametros As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Public ReadOnly Property Cabeceras As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Function Cabecera(nombre As String) As String
            Dim valor As String = Nothing
            Return If(Cabeceras.TryGetValue(nombre, valor), valor, String.Empty)
        End Function

        Public Function Parametro(nombre As String) As String
            Dim valor As String = Nothing
            Return If(Parametros.TryGetValue(nombre, valor), valor, String.Empty)
        End Function
    End Class

End Class
