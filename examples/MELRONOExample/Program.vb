' Example for MELRONO: starts the licence server stand-in (stubs/LicenseServer, which refuses
' every request) on a free local port, asks it for a licence's details and validates a licence
' online and offline, printing each result.
'   mono MELRONOExample.exe [serial] [familyId]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports MELRONO

Module Program

    Sub Main(args As String())
        Dim serial As String = If(args.Length > 0, args(0), "EXAMPLE-SERIAL-0001")
        Dim familyId As String = If(args.Length > 1, args(1), "2")

        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim port As Integer = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()

        Dim servidor As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicenseServer.exe"), port.ToString()) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using proceso As Process = Process.Start(servidor)
            Console.WriteLine(proceso.StandardOutput.ReadLine())
            Try
                Dim baseUrl As String = $"http://127.0.0.1:{port}/"
                Dim cliente As New LicenseApiClient()
                Console.WriteLine("Device ID: " & GenerateLocalDeviceID())
                Console.WriteLine("Details: " & cliente.GetLicenseDetailsAsync(serial, baseUrl, "example-api-key", "example-user", "example-password").Result)
                For Each online As Boolean In {True, False}
                    Dim resultado As LicenseValidationResult = cliente.ValidateLicenseAsync(online, baseUrl, "example-api-key", "example-user", "example-password", familyId, serial).Result
                    Console.WriteLine($"Validation (online={online}): IsValid={resultado.IsValid} - {resultado.Message}")
                Next
            Finally
                proceso.Kill()
            End Try
        End Using
    End Sub

End Module
