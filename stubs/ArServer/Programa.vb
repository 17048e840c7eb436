' Stand-in for the AR storage API and public file host: starts ServidorAR and runs until the process is
' stopped. Usage: ArServer.exe --folder DIR --api-key KEY [--port 443]
Module Programa

    Sub Main(args As String())
        Dim carpeta = Argumento(args, "--folder", Path.Combine(Path.GetTempPath(), "dalrelio-ar"))
        Dim apiKey = Argumento(args, "--api-key", String.Empty)
        Dim puerto = CInt(Argumento(args, "--port", "443"))
        If String.IsNullOrWhiteSpace(apiKey) Then
            Console.Error.WriteLine("Usage: ArServer.exe --folder DIR --api-key KEY [--port 443]")
            Environment.Exit(2)
        End If
        Dim servidor As New ServidorAR(carpeta, apiKey, ServidorAR.CertificadoPredeterminado(), puerto)
        servidor.Iniciar()
        Console.WriteLine($"ArServer listening on 127.0.0.1:{puerto}, storing in {Path.GetFullPath(carpeta)}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Private Function Argumento(args As String(), nombre As String, predeterminado As String) As String
        Dim indice = Array.IndexOf(args, nombre)
        Return If(indice >= 0 AndAlso indice + 1 < args.Length, args(indice + 1), predeterminado)
    End Function

End Module
