Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Resources
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq
Imports Xunit

Public Class LicenciaTests

    ''' <summary>Starts the refusing licence server stand-in on a free port; returns its base URL.</summary>
    Private Shared Function IniciarServidor(ByRef proceso As Process) As String
        ' Binding to port 0 makes the OS pick a free port; the listener is stopped at once only to
        ' free that port for the server process, which gets the number as its sole argument.
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim port As Integer = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        proceso = Process.Start(New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicenseServer.exe"), port.ToString()) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reading one line of the server's output blocks until it prints something, so no request
        ' is sent before it is up; the line itself is discarded.
        proceso.StandardOutput.ReadLine()
        Return $"http://127.0.0.1:{port}"
    End Function

    <Fact>
    Public Async Function ApiCalls_AgainstRefusingServer_ReturnErrorWithDetails() As Task
        ' Stays Nothing if IniciarServidor throws, but then the Try is never entered, so Finally
        ' never calls Kill on Nothing.
        Dim proceso As Process = Nothing
        ' Every trailing slash of the base URL goes, so the route stays "/api/...".
        Dim baseUrl As String = IniciarServidor(proceso) & "//"
        Try
            Dim cliente As New LicenseApiClient()
            ' The three awaits in the initializer run one after another, and each key is the last
            ' segment of the route that call hits, which the loop then checks in the server's
            ' refusal body.
            Dim respuestas As New Dictionary(Of String, String) From {
                {"info", Await cliente.GetLicenseDetailsAsync("S-1", baseUrl, "k", "u", "p")},
                {"activate", Await cliente.ActivateLicenseAsync("S-1", "D-1", baseUrl, "k", "u", "p")},
                {"deactivate", Await cliente.DeactivateLicenseAsync("S-1", "D-1", baseUrl, "k", "u", "p")}}
            For Each par In respuestas
                Dim json As JObject = JObject.Parse(par.Value)
                ' A refused call does not throw: each method answers with a JSON string whose
                ' Error holds the status code and reason and whose Details holds the response
                ' body.
                Assert.Equal("HTTP Error: 403 - Forbidden", json("Error").ToString())
                ' The body's double quotes become single quotes inside Details.
                Assert.Equal("{'error':'License request refused','path':'/api/license/" & par.Key & "'}", json("Details").ToString())
            Next
            ' For the product and variable calls only the route is checked inside Details, not the
            ' whole body.
            Assert.Contains("/api/product/list", JObject.Parse(Await cliente.GetProductInfoAsync(7, baseUrl, "k", "u", "p"))("Details").ToString())
            Assert.Contains("/api/dalrelio/variable", JObject.Parse(Await cliente.GetDalrelioVariableAsync("V", baseUrl, "k", "u", "p"))("Details").ToString())
            ' The connection check turns the same 403 into False instead of a JSON string.
            Assert.False(Await cliente.CheckApiConnectionAsync(baseUrl, "k", "u", "p"))
            ' An error answer is not a licence, so FromJson yields Nothing for it.
            Assert.Null(License.FromJson(respuestas("info")))
        Finally
            ' Kill runs even when an assert fails, so the server process does not outlive the
            ' test.
            proceso.Kill()
        End Try
    End Function

    <Fact>
    Public Async Function ApiCalls_CheckArgumentsInOrderBeforeAnyRequest() As Task
        Dim cliente As New LicenseApiClient()
        ' Nothing listens on port 1, so any request would give a request error instead.
        Dim url As String = "http://127.0.0.1:1"
        ' Awaits a call and keeps just its Error text, so each line below compares one message.
        Dim mensaje As Func(Of Task(Of String), Task(Of String)) = Async Function(t) JObject.Parse(Await t)("Error").ToString()
        ' Every argument is empty here, so the message shows the serial number is checked first;
        ' each following line fills one more argument to reach the next check.
        Assert.Equal("El número de serie no puede estar vacío.", Await mensaje(cliente.GetLicenseDetailsAsync("", "", "", "", "")))
        ' A base URL of a single space counts as empty.
        Assert.Equal("La URL base de la API no puede estar vacía.", Await mensaje(cliente.GetLicenseDetailsAsync("S", " ", "", "", "")))
        Assert.Equal("La API Key no puede estar vacía.", Await mensaje(cliente.GetLicenseDetailsAsync("S", url, "", "", "")))
        ' A user name without a password fails the same check as both missing.
        Assert.Equal("El nombre de usuario y la contraseña son requeridos.", Await mensaje(cliente.GetLicenseDetailsAsync("S", url, "k", "u", "")))
        ' Serial set, device ID and URL both empty: the device ID is checked before the URL.
        Assert.Equal("El Device ID no puede estar vacío.", Await mensaje(cliente.ActivateLicenseAsync("S", "", "", "", "", "")))
        Assert.Equal("El número de serie no puede estar vacío.", Await mensaje(cliente.DeactivateLicenseAsync(" ", "", url, "k", "u", "p")))
        Assert.Equal("El Device ID no puede estar vacío.", Await mensaje(cliente.DeactivateLicenseAsync("S", "", url, "k", "u", "p")))
        ' A Product ID of zero is refused before the empty URL is looked at.
        Assert.Equal("El Product ID debe ser mayor que 0.", Await mensaje(cliente.GetProductInfoAsync(0, "", "", "", "")))
        Assert.Equal("El nombre de la variable no puede estar vacío.", Await mensaje(cliente.GetDalrelioVariableAsync("", "", "", "", "")))
        ' This method has no error text to give: a missing password means False with no request
        ' made.
        Assert.False(Await cliente.CheckApiConnectionAsync(url, "k", "u", ""))
    End Function

    <Fact>
    Public Async Function ValidateLicense_RefusesWithoutServerSignedCopy() As Task
        ' A new Guid per run gives a registry subkey no other run uses; it is removed in Finally.
        Dim familyId As String = "MELRONO.Tests." & Guid.NewGuid().ToString("N")
        Dim proceso As Process = Nothing
        Dim baseUrl As String = IniciarServidor(proceso)
        Try
            Dim cliente As New LicenseApiClient()
            ' With nothing saved for the family, validation stops at the registry lookup even
            ' though online is True.
            Dim resultado = Await cliente.ValidateLicenseAsync(True, baseUrl, "k", "u", "p", familyId)
            Assert.False(resultado.IsValid)
            Assert.Equal("License key not found in the local registry for this product family.", resultado.Message)

            ' A copy that would pass every other rule, but whose signature is not the server's.
            Dim device As String = GenerateLocalDeviceID()
            ' Today's date as yyyy-MM-dd keeps the expiration from being already past, and the
            ' activation lists this machine's device ID, so only the signature "AAAA" is left to
            ' fail.
            Dim copia As String = $"{{""license_key"":""S-1"",""license_status"":""Active"",""expiration_date"":""{Date.Today:yyyy-MM-dd}"",""activations"":[{{""device_id"":""{device}""}}],""signature"":""AAAA""}}"
            SaveLicenseToRegistry(License.FromJson(copia), familyId, device)
            ' Online and offline give the same offline-check message, so the online path also goes
            ' through the saved local copy and fails on it.
            For Each online As Boolean In {True, False}
                resultado = Await cliente.ValidateLicenseAsync(online, baseUrl, "k", "u", "p", familyId)
                Assert.False(resultado.IsValid)
                Assert.Null(resultado.License)
                Assert.Equal("Offline license check failed: Failed to load license from registry or signature is invalid.", resultado.Message)
            Next
        Finally
            proceso.Kill()
            ' DeleteSubKeyTree with False does not throw when the subkey was never created.
            Registry.CurrentUser.DeleteSubKeyTree(BASE_de_registro & familyId, False)
        End Try
    End Function

    <Fact>
    Public Sub GenerateSerial_IsStableAndThisMachines()
        Dim serial As Guid = UniqueSerialGenerator.GenerateSerial()
        ' Two calls must give the same Guid, so the serial is computed from the machine rather
        ' than drawn at random.
        Assert.Equal(serial, UniqueSerialGenerator.GenerateSerial())
        ' The hash of no input at all would be the same Guid on every machine.
        Using md5 As MD5 = MD5.Create()
            ' MD5 gives 16 bytes, exactly one Guid, so this is the serial an empty input would
            ' produce.
            Assert.NotEqual(New Guid(md5.ComputeHash(New Byte() {})), serial)
        End Using
        Assert.NotEqual(Guid.Empty, serial)
    End Sub

    <Fact>
    Public Sub Traducir_FromResxFileAndEmbedded11Lic()
        Dim archivo As String = Path.Combine(Path.GetTempPath(), $"melrono_{Guid.NewGuid():N}.resx")
        Using writer As New ResXResourceWriter(archivo)
            ' Keys are a name, an underscore and a language code; button1 and the message have en
            ' and es entries, Form1 only en.
            writer.AddResource("Form1_en", "Licence")
            writer.AddResource("button1_en", "Check")
            writer.AddResource("button1_es", "Comprobar")
            writer.AddResource("MSG_Licencia_Activada_en", "Licence activated")
            writer.AddResource("MSG_Licencia_Activada_es", "Licencia activada")
        End Using
        ' LoadMessageTranslations overwrites this shared field, so its value is kept here and put
        ' back in Finally for the other tests.
        Dim original As String = Messages_LicManager.MSG_Licencia_Activada
        Try
            Using form As New Form With {.Name = "Form1"}
                ' The button sits inside a panel, so its translated text shows nested controls are
                ' reached.
                Dim panel As New Panel With {.Name = "panel1"}
                Dim boton As New Button With {.Name = "button1"}
                panel.Controls.Add(boton)
                form.Controls.Add(panel)
                ApplyTranslations(form, archivo, "en")
                Assert.Equal("Licence", form.Text)
                Assert.Equal("Check", boton.Text)

                ' New names that the embedded 11_lic.resources has English entries for, since the
                ' resx file holds none for them.
                boton.Name = "ActivateBtn"
                form.Name = "main_form_licenciamiento"
                ApplyTranslationsFromEmbedded(form, "MELRONO", "11_lic.resources", "en")
                Assert.Equal("Activate", boton.Text)
                Assert.Equal("Licensing", form.Text)
            End Using

            ' Fields of the given type are matched by name against the loaded entries of the
            ' requested language.
            LoadMessageTranslations(archivo, "en", GetType(Messages_LicManager))
            Assert.Equal("Licence activated", Messages_LicManager.MSG_Licencia_Activada)

            ' Messages come in the language last loaded; a name without an entry stays as it is.
            LoadTranslations(archivo, "es")
            Assert.Equal("Comprobar", TranslateMessage("button1"))
            Assert.Equal("Form1", TranslateMessage("Form1"))
            ' No language is passed here: the fields take the es texts loaded just before, not the
            ' earlier en ones.
            ApplyMessageTranslations()
            Assert.Equal("Licencia activada", Messages_LicManager.MSG_Licencia_Activada)
        Finally
            Messages_LicManager.MSG_Licencia_Activada = original
            File.Delete(archivo)
        End Try
    End Sub

End Class
