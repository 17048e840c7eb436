Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports ArServer
Imports ArTreeView
Imports Newtonsoft.Json.Linq
Imports SolidWorks.Interop.sldworks
Imports Xunit

' The AR server stand-in on 127.0.0.1:443 for the whole class (scripts/ar-hosts.sh, run by
' install.sh, maps its names and makes Mono trust its certificate).
Public Class ServidorARPruebas
    Implements IDisposable
    ''' <summary>
    ''' The only key the test server accepts; calls with any other key, such as "otra" or
    ''' "YOUR-API-KEY", are refused.
    ''' </summary>
    Public Const ApiKey As String = "clave-pruebas"
    ''' <summary>
    ''' A fresh store folder for each fixture; uploaded files land under it along the same path as
    ''' their public URL.
    ''' </summary>
    Public ReadOnly Property Almacen As String = Path.Combine(Path.GetTempPath(), "ar_almacen_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Field initializers run in declaration order, so Almacen is already set when the server is
    ''' built.
    ''' </summary>
    Private ReadOnly _servidor As New ServidorAR(Almacen, ApiKey, ServidorAR.CertificadoPredeterminado())

    ''' <summary>
    ''' xUnit builds this fixture once for the class and disposes it after its last test.
    ''' </summary>
    Public Sub New()
        _servidor.Registro = Nothing
        _servidor.Iniciar()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped before its store is deleted, so no request writes into a folder
        ' being removed.
        _servidor.Detener()
        Directory.Delete(Almacen, True)
    End Sub
End Class

''' <summary>
''' Through IClassFixture every test of the class shares one server, passed to the constructor.
''' </summary>
Public Class ExportadorARTests
    Implements IClassFixture(Of ServidorARPruebas)

    ''' <summary>
    ''' The API base the R2_API tests vary: an added path segment, another port, or the public host.
    ''' </summary>
    Private Const Api As String = "https://api.dalrelio.example"
    Private ReadOnly _almacen As String
    Private Shared ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "exportador_ar_" & Guid.NewGuid().ToString("N"))

    Public Sub New(servidor As ServidorARPruebas)
        _almacen = servidor.Almacen
        ' Runs for each test instance; CreateDirectory does nothing when the folder already
        ' exists.
        Directory.CreateDirectory(Carpeta)
    End Sub

    Private Shared Function Modelo(nombre As String, json As String) As String
        Dim ruta = Path.Combine(Carpeta, nombre)
        File.WriteAllText(ruta, json)
        Return ruta
    End Function

    ' A part whose body is a box from the origin to (l, l/2, l/4): its 12 triangles.
    Private Shared Function Caja(nombre As String, l As Double) As String
        ' Bits of the corner index pick each coordinate: bit 0 gives x = l, bit 1 gives y = l/2,
        ' bit 2 gives z = l/4, so i = 5 gives (l, 0, l/4); invariant culture keeps '.' decimals in
        ' the JSON.
        Dim v = Function(i As Integer) String.Join(",", {If((i And 1) = 0, 0, l), If((i And 2) = 0, 0, l / 2), If((i And 4) = 0, 0, l / 4)}.
                                                    Select(Function(n) n.ToString(Globalization.CultureInfo.InvariantCulture)))
        Dim caras = {({0, 1, 3, 2}), ({4, 5, 7, 6}), ({0, 1, 5, 4}), ({2, 3, 7, 6}), ({0, 2, 6, 4}), ({1, 3, 7, 5})}
        ' Each face quad (a, b, c, d) is split into triangles (a, b, c) and (a, c, d): six faces
        ' give the 12 triangles.
        Dim triangulos = caras.Select(Function(c) String.Join(",", {c(0), c(1), c(2), c(0), c(2), c(3)}.Select(v)))
        Return "{""bodies"":[{""name"":""" & nombre & """,""faces"":[{""name"":""c"",""triangles"":[" & String.Join(",", triangulos) & "]}]}]}"
    End Function

    Private Shared Function Plano(modelo As String) As String
        ' One sheet of 0.42 by 0.297 with a single view of the given model file; a drawing is
        ' matched to a model by sharing its base name.
        Return "{""sheets"":[{""name"":""Hoja1"",""width"":0.42,""height"":0.297,""views"":[{""name"":""Alzado"",""type"":7,""model"":""" & modelo & """,""position"":[0.2,0.15]}]}]}"
    End Function

    Private Shared Function Exportar(sw As SldWorks, opciones As OpcionesExportAR) As ResultadoExportAR
        Using invocador As New Form()
            ' A throwaway Form stands as the calling window and is disposed once the export
            ' returns.
            Return New ExportadorAR(sw, DirectCast(sw.ActiveDoc, ModelDoc2), opciones, invocador).Exportar()
        End Using
    End Function

    Private Shared Function Privado(nombre As String, ParamArray args() As Object) As Object
        ' Built with Nothing for every argument, so only methods that need no document or options
        ' can be called this way.
        Dim exportador As New ExportadorAR(Nothing, Nothing, Nothing, Nothing)
        Return GetType(ExportadorAR).GetMethod(nombre, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic).Invoke(exportador, args)
    End Function

    <Fact>
    Public Sub A2_ExportaEnsamblajeExplosionadoConPlanosYSubensamblaje_YConservaMetadatos()
        Modelo("tornillo.sldprt", Caja("Tornillo", 0.05))
        Modelo("soporte.sldprt", Caja("Soporte", 0.2).Replace("{""bodies""", "{""properties"":[{""name"":""Material"",""value"":""S275""}],""bodies"""))
        Modelo("soporte.slddrw", Plano("soporte.sldprt"))
        Modelo("grupo.sldasm", "{""components"":[{""name"":""tornillo-1"",""path"":""tornillo.sldprt""}]}")
        Modelo("bastidor.slddrw", Plano("bastidor.sldasm"))
        ' grupo-1 has an identity rotation and a 0.2 shift along x; the exploded step then moves
        ' it 0.1 along z, giving the screw (0.2, 0, 0.1) checked below.
        Dim ruta = Modelo("bastidor.sldasm", "{""components"":[{""name"":""soporte-1"",""path"":""soporte.sldprt""}," &
                          "{""name"":""grupo-1"",""path"":""grupo.sldasm"",""transform"":[1,0,0,0,1,0,0,0,1,0.2,0,0,1]}]," &
                          """explodedViews"":[{""name"":""ExplView1"",""steps"":[{""name"":""P1"",""components"":[""grupo-1""],""translation"":[0,0,0.1]}]}]}")
        Dim sw As New SldWorksClass()
        Dim e1, e2 As Integer
        ' Document type 2 is an assembly in the OpenDoc6 API, and 1 a part.
        sw.OpenDoc6(ruta, 2, 0, "", e1, e2)
        Dim opciones As New OpcionesExportAR() With {.IdCliente = "Cliente_1", .ApiKey = ServidorARPruebas.ApiKey,
                                                     .ModoGlb = ModoGlbExportAR.Explosionado}
        ' Counts the exporter's temp folders beforehand, so the count afterwards proves it removed
        ' its own.
        Dim temporalesAntes = Directory.GetDirectories(Path.GetTempPath(), "dalrelio_exportar_*").Length

        Dim resultado = Exportar(sw, opciones)

        Assert.True(resultado.Ok, String.Join(" | ", resultado.Errores))
        ' The account folder is "ar-" plus the lower-cased client id: "Cliente_1" becomes
        ' "ar-cliente_1".
        Assert.StartsWith("https://ar.dalrelio.example/arfilesr2/ar-cliente_1/", resultado.UrlModelo)
        ' The URL path maps onto the store, and its parent folder holds every artifact of this
        ' model.
        Dim carpeta = Path.Combine(_almacen, New Uri(resultado.UrlModelo).AbsolutePath.Trim("/"c).Replace("/"c, Path.DirectorySeparatorChar))
        carpeta = Path.GetDirectoryName(carpeta)
        Dim hash = Path.GetFileNameWithoutExtension(resultado.UrlModelo)
        Dim glb = File.ReadAllBytes(Path.Combine(carpeta, hash & ".glb"))
        Assert.Equal("glTF", Encoding.ASCII.GetString(glb, 0, 4))
        ' Exploded: the subassembly's screw is placed by the subassembly and moved by the step.
        Dim gltf = JObject.Parse(Encoding.UTF8.GetString(glb, 20, BitConverter.ToInt32(glb, 12)))
        Dim tornillo = DirectCast(gltf("nodes"), JArray).Single(Function(n As JToken) CStr(n("name")) = "grupo-1/tornillo-1")
        ' glTF matrices are column-major, so elements 12 to 14 are the translation.
        Assert.Equal({0.2, 0.0, 0.1}, DirectCast(tornillo("matrix"), JArray).Skip(12).Take(3).Select(Function(v As JToken) Math.Round(CDbl(v), 4)))
        Assert.Contains(hash & ".glb", File.ReadAllText(Path.Combine(carpeta, hash & ".html")))
        Dim meta = JObject.Parse(File.ReadAllText(Path.Combine(carpeta, "meta.json")))
        Assert.Equal("bastidor.pdf", CStr(meta("pdf")))
        Assert.Equal(Path.GetFileName(carpeta) & ".png", CStr(meta("qr")))
        Assert.True(File.Exists(Path.Combine(carpeta, "prev_" & Path.GetFileName(carpeta) & ".png")))
        Dim pdf = File.ReadAllBytes(Path.Combine(carpeta, "bastidor.pdf"))
        ' "/Image" in the PDF shows the drawing was embedded as an image.
        Assert.Contains("/Image", Encoding.ASCII.GetString(pdf))
        Assert.True(File.Exists(Path.Combine(carpeta, "planos", "soporte.pdf")))
        Assert.True(File.Exists(Path.Combine(carpeta, "subs", "grupo.glb")))
        Dim arbol = File.ReadAllText(Path.Combine(carpeta, "tree.json"))
        ' tree.json holds the nested component names, relative links to the part drawing and the
        ' subassembly GLB, and the custom property value.
        For Each nombre In {"soporte-1", "grupo-1", "tornillo-1", """pdf"":""planos/soporte.pdf""", """glb"":""subs/grupo.glb""", "S275"}
            Assert.Contains(nombre, arbol)
        Next
        ' The QR shown in the form is a local copy; the temporary folder is gone.
        Assert.True(File.Exists(resultado.RutaQrPng))
        Assert.Equal(temporalesAntes, Directory.GetDirectories(Path.GetTempPath(), "dalrelio_exportar_*").Length)

        ' A second export keeps what the web panel published in meta.json.
        meta("name") = "Bastidor de prueba"
        meta("showControls") = False
        File.WriteAllText(Path.Combine(carpeta, "meta.json"), meta.ToString())
        ' The same model exports into the same folder; fields edited by the panel survive, and
        ' "pdf" is still set.
        Assert.True(Exportar(sw, opciones).Ok)
        Dim segundo = JObject.Parse(File.ReadAllText(Path.Combine(carpeta, "meta.json")))
        Assert.Equal("Bastidor de prueba", CStr(segundo("name")))
        Assert.False(CBool(segundo("showControls")))
        Assert.Equal("bastidor.pdf", CStr(segundo("pdf")))
    End Sub

    <Fact>
    Public Sub Exportar_SinClienteOConClaveRechazada_SeDetieneConSuMensaje()
        Dim sw As New SldWorksClass()
        Dim e1, e2 As Integer
        sw.OpenDoc6(Modelo("pieza.sldprt", Caja("Pieza", 0.1)), 1, 0, "", e1, e2)

        ' Without a client id the export stops with one message and nothing else.
        Dim sinCliente = Exportar(sw, New OpcionesExportAR() With {.ApiKey = ServidorARPruebas.ApiKey})
        Assert.False(sinCliente.Ok)
        Assert.Equal({"No se ha encontrado el identificador de licencia/cliente."}, sinCliente.Errores)

        Dim rechazada = Exportar(sw, New OpcionesExportAR() With {.IdCliente = "rechazado", .ApiKey = "YOUR-API-KEY"})
        Assert.False(rechazada.Ok)
        ' A rejected key is caught when reading the existing metadata, before anything is written
        ' under the account folder.
        Assert.Equal({"La API AR rechazó la credencial al leer los metadatos existentes."}, rechazada.Errores)
        Assert.False(Directory.Exists(Path.Combine(_almacen, "arfilesr2", "ar-rechazado")))
    End Sub

    <Fact>
    Public Sub R2_API_LecturaDeMetadatos_CadaResultado()
        Dim clave = "arfilesr2/ar-r2/1/meta.json"
        Dim existe As Boolean, contenido As String = Nothing
        ' A missing file is still a successful read, with existe set to False.
        Assert.Equal(R2_API.R2EstadoLecturaMeta.Correcta, R2_API.R2_LeerMetaDetallada(Api, ServidorARPruebas.ApiKey, clave, existe, contenido))
        Assert.False(existe)

        Dim local = Path.Combine(Carpeta, "meta.json")
        File.WriteAllText(local, "{""name"":""Ñ""}")
        ' A leading '/' in the key is accepted, while a wrong key makes the upload fail.
        Assert.True(R2_API.R2_SubirArchivo(Api, ServidorARPruebas.ApiKey, local, "/" & clave))
        Assert.False(R2_API.R2_SubirArchivo(Api, "otra", local, clave))
        Assert.Equal(R2_API.R2EstadoLecturaMeta.Correcta, R2_API.R2_LeerMetaDetallada(Api, ServidorARPruebas.ApiKey, clave, existe, contenido))
        Assert.True(existe)
        ' The content comes back byte for byte, non-ASCII included.
        Assert.Equal("{""name"":""Ñ""}", contenido)

        Assert.Equal(R2_API.R2EstadoLecturaMeta.NoAutorizada, R2_API.R2_LeerMetaDetallada(Api, "otra", clave, existe, contenido))
        ' A '..' segment in the key is refused as an invalid path.
        Assert.Equal(R2_API.R2EstadoLecturaMeta.RutaInvalida, R2_API.R2_LeerMetaDetallada(Api, ServidorARPruebas.ApiKey, "otra/../meta.json", existe, contenido))
        Assert.Equal(R2_API.R2EstadoLecturaMeta.EndpointNoDisponible, R2_API.R2_LeerMetaDetallada(Api & "/v0", ServidorARPruebas.ApiKey, clave, existe, contenido))
        ' Nothing listens on that port, so the failure is reported as temporary rather than as a
        ' missing endpoint.
        Assert.Equal(R2_API.R2EstadoLecturaMeta.Temporal, R2_API.R2_LeerMetaDetallada(Api & ":9", ServidorARPruebas.ApiKey, clave, existe, contenido))
        File.WriteAllText(local, New String("x"c, 1024 * 1024 + 1))
        Assert.True(R2_API.R2_SubirArchivo(Api, ServidorARPruebas.ApiKey, local, "arfilesr2/ar-r2/2/meta.json"))
        ' A file one byte over 1 MiB uploads fine but is refused on reading, so the read limit is
        ' 1 MiB.
        Assert.Equal(R2_API.R2EstadoLecturaMeta.DemasiadoGrande, R2_API.R2_LeerMetaDetallada(Api, ServidorARPruebas.ApiKey, "arfilesr2/ar-r2/2/meta.json", existe, contenido))
        ' The public host answers with the stored file itself, not the API's envelope.
        File.WriteAllText(local, "{""name"":""Ñ""}")
        Assert.True(R2_API.R2_SubirArchivo(Api, ServidorARPruebas.ApiKey, local, "arfilesr2/ar-r2/3/meta"))
        Assert.Equal(R2_API.R2EstadoLecturaMeta.RespuestaInvalida, R2_API.R2_LeerMetaDetallada("https://ar.dalrelio.example/arfilesr2/ar-r2/3", ServidorARPruebas.ApiKey, clave, existe, contenido))
        Assert.False(existe)
    End Sub

    <Theory>
    <InlineData("https://api.dalrelio.example", True)>
    <InlineData("https://API.dalrelio.example/", True)>
    <InlineData("http://api.dalrelio.example", False)>
    <InlineData("https://api.dalrelio.example:8443", False)>
    <InlineData("https://user@api.dalrelio.example", False)>
    <InlineData("https://api.dalrelio.example/v1", False)>
    <InlineData("https://api.dalrelio.example?x=1", False)>
    <InlineData("https://api.vendor.example", False)>
    Public Sub EsApiBaseSegura_SoloHttpsSinRutaNiCredenciales(valor As String, esperado As Boolean)
        ' Only https on the default port with no user info, path or query is accepted, and only
        ' for the expected host; host case and a trailing '/' do not matter.
        Assert.Equal(esperado, CBool(Privado("EsApiBaseSegura", valor)))
    End Sub

    <Theory>
    <InlineData("https://ar.dalrelio.example/arfilesr2/ar-", True)>
    <InlineData("https://ar.dalrelio.example/arfilesr2/ar-/", True)>
    <InlineData("https://ar.dalrelio.example/arfilesr2/", False)>
    <InlineData("http://ar.dalrelio.example/arfilesr2/ar-", False)>
    <InlineData("https://ar.dalrelio.example:444/arfilesr2/ar-", False)>
    <InlineData("https://ar.dalrelio.example/arfilesr2/ar-#x", False)>
    Public Sub EsPublicBaseSegura_SoloLaCarpetaPublicaDeCuentas(valor As String, esperado As Boolean)
        ' Only the public account prefix folder over https, on the default port and without a
        ' fragment, is accepted, with or without a trailing '/'.
        Assert.Equal(esperado, CBool(Privado("EsPublicBaseSegura", valor)))
    End Sub

    <Fact>
    Public Sub Crc32_CarpetasIntermedias_Y_NombresRemotos()
        ' The standard CRC-32 check value for "123456789", and 0 for empty input.
        Assert.Equal(&HCBF43926UI, CUInt(Privado("Crc32", Encoding.ASCII.GetBytes("123456789"))))
        Assert.Equal(0UI, CUInt(Privado("Crc32", New Byte() {})))
        ' CRC-32 of "abc" is 891568578 (last digit 8), of the lower-cased seed; then the hash's
        ' first letter ("0" when it has none) and its first two characters.
        Assert.Equal("8/f/3f", CStr(Privado("CalcularCarpetasIntermedias", "ABC", "3F9A0000")))
        ' The seed is lower-cased, so "abc" gives the same digit 8; "1234" has no letter, hence
        ' "0", then "12".
        Assert.Equal("8/0/12", CStr(Privado("CalcularCarpetasIntermedias", "abc", "1234")))

        Assert.Equal("Base_rev_A_.pdf", CStr(Privado("LimpiarNombreRemoto", "Base (rev A).pdf")))
        Assert.Equal("and_.pdf", CStr(Privado("LimpiarNombreRemoto", "Ñandú.pdf")))
        ' As the cases show, runs of characters outside ASCII letters and digits become one '_', a
        ' leading one is dropped, and a name with nothing usable left becomes "archivo".
        Assert.Equal("archivo", CStr(Privado("LimpiarNombreRemoto", "(__)..")))
    End Sub

    <Fact>
    Public Sub EsGlbValido_CompruebaCabeceraBloquesYLongitud()
        ' Padded with spaces to four bytes, the length GLB chunks must have.
        Dim json = Encoding.ASCII.GetBytes("{}  ")
        Dim valido As New List(Of Byte)
        valido.AddRange(Encoding.ASCII.GetBytes("glTF")) : valido.AddRange(BitConverter.GetBytes(2UI))
        ' Total length = 12-byte header + 8-byte chunk header + 4 bytes of JSON = 24.
        valido.AddRange(BitConverter.GetBytes(CUInt(12 + 8 + json.Length)))
        valido.AddRange(BitConverter.GetBytes(CUInt(json.Length))) : valido.AddRange(Encoding.ASCII.GetBytes("JSON")) : valido.AddRange(json)
        Dim casos As New Dictionary(Of String, Byte())
        casos("valido") = valido.ToArray()
        Dim version = valido.ToArray() : version(4) = 1 : casos("version") = version
        Dim longitud = valido.ToArray() : longitud(8) = 99 : casos("longitud") = longitud
        Dim bloque = valido.ToArray() : bloque(12) = 200 : casos("bloque") = bloque
        Dim tipo = valido.ToArray() : tipo(16) = Asc("B"c) : casos("tipo") = tipo
        ' Each case breaks exactly one field: version 1, a wrong total length, a chunk longer than
        ' the file, chunk type "BSON", or a file cut short inside the chunk header.
        casos("corto") = valido.Take(16).ToArray()
        For Each caso In casos
            Dim ruta = Path.Combine(Carpeta, caso.Key & ".glb")
            File.WriteAllBytes(ruta, caso.Value)
            ' Only the intact file may pass; the case name labels any failure.
            Assert.True(CBool(Privado("EsGlbValido", ruta)) = (caso.Key = "valido"), caso.Key)
        Next
    End Sub

    <Fact>
    Public Sub Subida_RechazaMasDe255MB_Y_LimpiezaSoloBorraSuCarpetaTemporalVacia()
        Dim exportador As New ExportadorAR(Nothing, Nothing, Nothing, Nothing)
        Dim llamar = Function(nombre As String, args() As Object) GetType(ExportadorAR).GetMethod(nombre, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(exportador, args)
        Dim grande = Path.Combine(Carpeta, "grande.glb")
        Using f As New FileStream(grande, FileMode.Create)
            ' SetLength makes a file one byte over 255 MiB without writing its data.
            f.SetLength(255L * 1024 * 1024 + 1)
        End Using
        Assert.False(CBool(llamar("SubirArtefacto", {grande, Nothing, "grande.glb", New List(Of String)})))
        ' The refusal is recorded in the exporter's private error list rather than thrown.
        Dim errores = DirectCast(GetType(ExportadorAR).GetField("_errores", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(exportador), List(Of String))
        Assert.Equal({"El archivo grande supera el límite de subida actual de 255 MB."}, errores)
        File.Delete(grande)

        Dim propia = Path.Combine(Path.GetTempPath(), "dalrelio_exportar_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(propia, "principal"))
        Directory.CreateDirectory(Path.Combine(propia, "comp_1"))
        File.WriteAllText(Path.Combine(propia, "comp_1", "resto.pdf"), "x")
        ' Empty subfolders are removed, but a file left inside keeps the root, and the call
        ' reports False.
        Assert.False(CBool(llamar("EliminarDirectoriosTemporalesVaciosSeguro", {propia})))
        Assert.False(Directory.Exists(Path.Combine(propia, "principal")))
        Assert.True(File.Exists(Path.Combine(propia, "comp_1", "resto.pdf")))
        File.Delete(Path.Combine(propia, "comp_1", "resto.pdf"))
        ' Once nothing remains, the whole folder goes and the call returns True.
        Assert.True(CBool(llamar("EliminarDirectoriosTemporalesVaciosSeguro", {propia})))
        Assert.False(Directory.Exists(propia))

        ' A folder of another shape or place is never touched.
        For Each ajena In {Path.Combine(Path.GetTempPath(), "dalrelio_exportar_otra"), Path.Combine(Carpeta, "dalrelio_exportar_" & Guid.NewGuid().ToString("N"))}
            Directory.CreateDirectory(ajena)
            Assert.False(CBool(llamar("EliminarDirectoriosTemporalesVaciosSeguro", {ajena})))
            Assert.True(Directory.Exists(ajena))
            Directory.Delete(ajena)
        Next
    End Sub

End Class
