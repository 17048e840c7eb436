' Sends authenticated JSON requests to a license web service and decides whether the local product
' license is valid. Every request method checks its inputs, adds an API-key header and a Basic
' Authorization header to its own request, posts a small JSON body, and returns the response body
' as text. Failures come back as a JSON string with an "Error" field instead of an exception.
' ValidateLicenseAsync links these pieces: it pings the service, fetches the license details,
' stores or clears the local copy, and runs the same status, expiry and device checks on either
' the server copy or the stored copy.
Imports System.Management
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json

' =============================================================================
' LICENSE VALIDATION
' =============================================================================

''' <summary>
''' Client for interacting with the DalreLio API.
''' </summary>
Public Class LicenseApiClient

    ''' <summary>
    ''' One client is shared by every call and every instance because the field is Shared.
    ''' Credentials are set on each HttpRequestMessage rather than on DefaultRequestHeaders, so
    ''' concurrent calls with different keys or users do not overwrite each other's headers.
    ''' </summary>
    Private Shared ReadOnly client As HttpClient = New HttpClient()


    ''' <summary>
    ''' Gets detailed information for a specific license.
    ''' </summary>
    ''' <param name="serialNumber">The serial number of the license.</param>
    ''' <returns>A JSON string with the license details.</returns>
    Public Async Function GetLicenseDetailsAsync(serialNumber As String, baseApiUrl As String, apiKey As String, username As String, password As String) As Task(Of String)
        ' Guards run in order and the first blank input decides which error JSON comes back. No
        ' request is sent in these cases, so callers must look for an "Error" property rather than
        ' catch exceptions.
        If String.IsNullOrWhiteSpace(serialNumber) Then Return "{ ""Error"": ""El número de serie no puede estar vacío."" }"
        If String.IsNullOrWhiteSpace(baseApiUrl) Then Return "{ ""Error"": ""La URL base de la API no puede estar vacía."" }"
        If String.IsNullOrWhiteSpace(apiKey) Then Return "{ ""Error"": ""La API Key no puede estar vacía."" }"
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(password) Then
            Return "{ ""Error"": ""El nombre de usuario y la contraseña son requeridos."" }"
        End If
        ' TrimEnd strips every trailing slash, so a base ending in "/" or "//" still joins the
        ' path with exactly one slash.
        Dim fullUrl = $"{baseApiUrl.TrimEnd("/"c)}/api/license/info"
        Try

            ' The Using block disposes the request message and its content once the response has
            ' been read or an error string has been built.
            Using request As New HttpRequestMessage(HttpMethod.Post, fullUrl)

                request.Headers.Add("X-API-Key", apiKey)
                Dim credentials = $"{username}:{password}"
                ' Basic credentials are "username:password" as UTF-8, then Base64. For example,
                ' "a:b" becomes "YTpi", which is sent as "Basic YTpi".
                Dim encodedCredentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials))
                request.Headers.Authorization = New Headers.AuthenticationHeaderValue("Basic", encodedCredentials)
                request.Headers.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))
                ' The body is built by string interpolation, with the serial number placed inside
                ' a JSON string literal.
                Dim jsonContent = $"{{ ""SerialNumber"": ""{serialNumber}"" }}"
                request.Content = New StringContent(jsonContent, Encoding.UTF8, "application/json")
                Dim response = Await client.SendAsync(request)
                ' The body is read before the status is checked so that the failure branch can
                ' embed whatever the server sent.
                Dim responseBody = Await response.Content.ReadAsStringAsync()
                If response.IsSuccessStatusCode Then
                    Return responseBody
                Else
                    ' VB's & turns the status enum into its number, so a 404 gives "HTTP Error:
                    ' 404 - Not Found". Double quotes in the body become single quotes so that
                    ' Details stays one JSON string literal. For example, {"m":"x"} becomes
                    ' {'m':'x'}.
                    Return "{ ""Error"": ""HTTP Error: " & response.StatusCode & " - " & response.ReasonPhrase & """, ""Details"": """ & responseBody.Replace("""", "'") & """ }"
                End If
            End Using
        Catch ex1 As HttpRequestException
            ' HttpRequestException is caught first so that transport failures get their own
            ' message. Anything else, including the TaskCanceledException that HttpClient raises
            ' on a timeout, falls to the general catch.
            Return $"{{ ""Error"": ""Error de solicitud HTTP: {ex1.Message}"" }}"
        Catch ex As Exception
            Return $"{{ ""Error"": ""Ocurrió una excepción: {ex.Message}"" }}"
        End Try
    End Function

    ''' <summary>
    ''' Activates a license on a specific device.
    ''' </summary>
    ''' <param name="serialNumber">The serial number of the license.</param>
    ''' <param name="deviceID">The device ID.</param>
    ''' <param name="baseApiUrl">The base API URL.</param>
    ''' <param name="apiKey">The API Key.</param>
    ''' <param name="username">The username for Basic Authentication.</param>
    ''' <param name="password">The password for Basic Authentication.</param>
    ''' <returns>A JSON string with the activation result.</returns>
    Public Async Function ActivateLicenseAsync(serialNumber As String, deviceID As String, baseApiUrl As String, apiKey As String, username As String, password As String) As Task(Of String)
        ' The pipeline matches GetLicenseDetailsAsync, except that a device ID is also required
        ' and is sent alongside the serial number.
        If String.IsNullOrWhiteSpace(serialNumber) Then Return "{ ""Error"": ""El número de serie no puede estar vacío."" }"
        If String.IsNullOrWhiteSpace(deviceID) Then Return "{ ""Error"": ""El Device ID no puede estar vacío."" }"
        If String.IsNullOrWhiteSpace(baseApiUrl) Then Return "{ ""Error"": ""La URL base de la API no puede estar vacía."" }"
        If String.IsNullOrWhiteSpace(apiKey) Then Return "{ ""Error"": ""La API Key no puede estar vacía."" }"
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(password) Then
            Return "{ ""Error"": ""El nombre de usuario y la contraseña son requeridos."" }"
        End If
        Dim fullUrl = $"{baseApiUrl.TrimEnd("/"c)}/api/license/activate"
        Try
            Using request As New HttpRequestMessage(HttpMethod.Post, fullUrl)
                request.Headers.Add("X-API-Key", apiKey)
                ' The fixed value "ActivationForm" is sent on activation and on deactivation
                ' requests. The info, product and variable requests do not send it.
                request.Headers.Add("X-Activation-Source", "ActivationForm")
                Dim credentials = $"{username}:{password}"
                Dim encodedCredentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials))
                request.Headers.Authorization = New Headers.AuthenticationHeaderValue("Basic", encodedCredentials)
                request.Headers.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))

                ' Both values are placed as JSON strings, for example { "SerialNumber": "S1",
                ' "DeviceID": "D1" }.
                Dim jsonContent = $"{{ ""SerialNumber"": ""{serialNumber}"", ""DeviceID"": ""{deviceID}"" }}"
                request.Content = New StringContent(jsonContent, Encoding.UTF8, "application/json")

                Dim response = Await client.SendAsync(request)
                Dim responseBody = Await response.Content.ReadAsStringAsync()

                If response.IsSuccessStatusCode Then
                    Return responseBody
                Else
                    Return "{ ""Error"": ""HTTP Error: " & response.StatusCode & " - " & response.ReasonPhrase & """, ""Details"": """ & responseBody.Replace("""", "'") & """ }"
                End If
            End Using
        Catch ex1 As HttpRequestException
            Return $"{{ ""Error"": ""Error de solicitud HTTP: {ex1.Message}"" }}"
        Catch ex As Exception
            Return $"{{ ""Error"": ""Ocurrió una excepción: {ex.Message}"" }}"
        End Try
    End Function

    ''' <summary>
    ''' Deactivates a license from a specific device.
    ''' </summary>
    ''' <param name="serialNumber">The serial number of the license.</param>
    ''' <param name="deviceID">The device ID.</param>
    ''' <param name="baseApiUrl">The base API URL.</param>
    ''' <param name="apiKey">The API Key.</param>
    ''' <param name="username">The username for Basic Authentication.</param>
    ''' <param name="password">The password for Basic Authentication.</param>
    ''' <returns>A JSON string with the deactivation result.</returns>
    Public Async Function DeactivateLicenseAsync(serialNumber As String, deviceID As String, baseApiUrl As String, apiKey As String, username As String, password As String) As Task(Of String)
        ' Only the serial number and device ID are checked here. The URL, key and credentials go
        ' straight into the request, so a Nothing base URL makes TrimEnd throw before the Try is
        ' entered.
        If String.IsNullOrWhiteSpace(serialNumber) Then Return "{ ""Error"": ""El número de serie no puede estar vacío."" }"
        If String.IsNullOrWhiteSpace(deviceID) Then Return "{ ""Error"": ""El Device ID no puede estar vacío."" }"

        Dim fullUrl = $"{baseApiUrl.TrimEnd("/"c)}/api/license/deactivate"
        Try
            Using request As New HttpRequestMessage(HttpMethod.Post, fullUrl)
                request.Headers.Add("X-API-Key", apiKey)
                request.Headers.Add("X-Activation-Source", "ActivationForm")
                Dim credentials = $"{username}:{password}"
                Dim encodedCredentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials))
                request.Headers.Authorization = New Headers.AuthenticationHeaderValue("Basic", encodedCredentials)
                request.Headers.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))
                Dim jsonContent = $"{{ ""SerialNumber"": ""{serialNumber}"", ""DeviceID"": ""{deviceID}"" }}"
                request.Content = New StringContent(jsonContent, Encoding.UTF8, "application/json")

                Dim response = Await client.SendAsync(request)
                Dim responseBody = Await response.Content.ReadAsStringAsync()

                If response.IsSuccessStatusCode Then
                    Return responseBody
                Else
                    Return "{ ""Error"": ""HTTP Error: " & response.StatusCode & " - " & response.ReasonPhrase & """, ""Details"": """ & responseBody.Replace("""", "'") & """ }"
                End If
            End Using
        Catch ex1 As HttpRequestException
            Return $"{{ ""Error"": ""Error de solicitud HTTP: {ex1.Message}"" }}"
        Catch ex As Exception
            Return $"{{ ""Error"": ""Ocurrió una excepción: {ex.Message}"" }}"
        End Try
    End Function

    ''' <summary>
    ''' Only positive product IDs pass the guard, so 0 and negative values return an error without a
    ''' request. The ID goes to the product/list path.
    ''' </summary>
    Public Async Function GetProductInfoAsync(productId As Integer, baseApiUrl As String, apiKey As String, username As String, password As String) As Task(Of String)
        If productId <= 0 Then Return "{ ""Error"": ""El Product ID debe ser mayor que 0."" }"
        If String.IsNullOrWhiteSpace(baseApiUrl) Then Return "{ ""Error"": ""La URL base de la API no puede estar vacía."" }"
        If String.IsNullOrWhiteSpace(apiKey) Then Return "{ ""Error"": ""La API Key no puede estar vacía."" }"
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(password) Then
            Return "{ ""Error"": ""El nombre de usuario y la contraseña son requeridos."" }"
        End If

        Dim fullUrl = $"{baseApiUrl.TrimEnd("/"c)}/api/product/list"

        Try
            Using request As New HttpRequestMessage(HttpMethod.Post, fullUrl)
                request.Headers.Add("X-API-Key", apiKey)
                Dim credentials = $"{username}:{password}"
                Dim encodedCredentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials))
                request.Headers.Authorization = New Headers.AuthenticationHeaderValue("Basic", encodedCredentials)
                request.Headers.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))

                ' The ID is written as a bare JSON number, unquoted. For example, 7 gives {
                ' "ProductId": 7 }.
                Dim jsonContent = $"{{ ""ProductId"": {productId} }}"
                request.Content = New StringContent(jsonContent, Encoding.UTF8, "application/json")

                Dim response = Await client.SendAsync(request)
                Dim responseBody = Await response.Content.ReadAsStringAsync()

                If response.IsSuccessStatusCode Then
                    Return responseBody
                Else
                    Return "{ ""Error"": ""HTTP Error: " & response.StatusCode & " - " & response.ReasonPhrase & """, ""Details"": """ & responseBody.Replace("""", "'") & """ }"
                End If
            End Using
        Catch ex1 As HttpRequestException
            Return $"{{ ""Error"": ""Error de solicitud HTTP: {ex1.Message}"" }}"
        Catch ex As Exception
            Return $"{{ ""Error"": ""Ocurrió una excepción: {ex.Message}"" }}"
        End Try
    End Function

    ''' <summary>
    ''' Gets a global variable from the FamilyProduct.Metadata JSON.
    ''' Securely reads the global variable from the database without exposing the master key.
    ''' </summary>
    ''' <param name="variableName">The name of the global variable to retrieve.</param>
    ''' <param name="baseApiUrl">The base API URL.</param>
    ''' <param name="apiKey">The API Key.</param>
    ''' <param name="username">The username for Basic Authentication.</param>
    ''' <param name="password">The password for Basic Authentication.</param>
    ''' <returns>A JSON string with the variable value.</returns>
    Public Async Function GetDalrelioVariableAsync(variableName As String, baseApiUrl As String, apiKey As String, username As String, password As String) As Task(Of String)
        ' Posts the variable name and returns the server's reply unchanged. Any parsing of the
        ' value is left to the caller.
        If String.IsNullOrWhiteSpace(variableName) Then Return "{ ""Error"": ""El nombre de la variable no puede estar vacío."" }"
        If String.IsNullOrWhiteSpace(baseApiUrl) Then Return "{ ""Error"": ""La URL base de la API no puede estar vacía."" }"
        If String.IsNullOrWhiteSpace(apiKey) Then Return "{ ""Error"": ""La API Key no puede estar vacía."" }"
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(password) Then
            Return "{ ""Error"": ""El nombre de usuario y la contraseña son requeridos."" }"
        End If

        Dim fullUrl = $"{baseApiUrl.TrimEnd("/"c)}/api/dalrelio/variable"

        Try
            Using request As New HttpRequestMessage(HttpMethod.Post, fullUrl)
                request.Headers.Add("X-API-Key", apiKey)
                Dim credentials = $"{username}:{password}"
                Dim encodedCredentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials))
                request.Headers.Authorization = New Headers.AuthenticationHeaderValue("Basic", encodedCredentials)
                request.Headers.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))

                Dim jsonContent = $"{{ ""Variable"": ""{variableName}"" }}"
                request.Content = New StringContent(jsonContent, Encoding.UTF8, "application/json")

                Dim response = Await client.SendAsync(request)
                Dim responseBody = Await response.Content.ReadAsStringAsync()

                If response.IsSuccessStatusCode Then
                    Return responseBody
                Else
                    Return "{ ""Error"": ""HTTP Error: " & response.StatusCode & " - " & response.ReasonPhrase & """, ""Details"": """ & responseBody.Replace("""", "'") & """ }"
                End If
            End Using
        Catch ex1 As HttpRequestException
            Return $"{{ ""Error"": ""Error de solicitud HTTP: {ex1.Message}"" }}"
        Catch ex As Exception
            Return $"{{ ""Error"": ""Ocurrió una excepción: {ex.Message}"" }}"
        End Try
    End Function
    ''' <summary>
    ''' Retrieves the connection to the API.
    ''' </summary>
    ''' <param name="baseApiUrl">The base API URL.</param>
    ''' <param name="apiKey">The API Key.</param>
    ''' <param name="username">The username for Basic Authentication.</param>
    ''' <param name="password">The password for Basic Authentication.</param>
    Public Async Function CheckApiConnectionAsync(baseApiUrl As String, apiKey As String, username As String, password As String) As Task(Of Boolean)
        ' All four inputs must be non-blank. Otherwise the method reports the service as
        ' unreachable without sending anything.
        If String.IsNullOrWhiteSpace(baseApiUrl) OrElse
           String.IsNullOrWhiteSpace(apiKey) OrElse
           String.IsNullOrWhiteSpace(username) OrElse
           String.IsNullOrWhiteSpace(password) Then
            Return False
        End If

        Dim fullUrl = $"{baseApiUrl.TrimEnd("/"c)}/api/license/ping" ' Endpoint /api/license/ping

        Try
            ' The ping is a GET with no body. It carries the same key and Basic headers as the
            ' other calls, so bad credentials also make it fail.
            Using request As New HttpRequestMessage(HttpMethod.Get, fullUrl)
                request.Headers.Add("X-API-Key", apiKey)
                Dim credentials = $"{username}:{password}"
                Dim encodedCredentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials))
                request.Headers.Authorization = New Headers.AuthenticationHeaderValue("Basic", encodedCredentials)
                request.Headers.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))

                Dim response = Await client.SendAsync(request)
                ' Only the status class matters here: any 2xx gives True. The response body is
                ' never read.
                Return response.IsSuccessStatusCode
            End Using
        Catch ex As Exception
            ' Every exception, whether from the network, a timeout or a malformed URL, is written
            ' to the console and reported as False.
            Console.WriteLine($"API connection check failed: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Produces a LicenseValidationResult from either the server copy or the stored copy of the
    ''' license. On the online path, a license missing on the server clears local data, and a
    ''' license present on the server is saved locally before it is checked. Both paths apply the
    ''' same three checks in the same order: status, then expiry, then activation on this device.
    ''' </summary>
    Public Async Function ValidateLicenseAsync(online As Boolean, baseUrl As String, apiKey As String, apiUsername As String, apiPassword As String, familyId As String, Optional _serialnumber As String = "") As Task(Of LicenseValidationResult)
        Dim local_serialnumber As String
        ' The device ID is computed once and used both when saving the license and when matching
        ' activations, so the stored copy and the check agree.
        Dim localDeviceID As String = GenerateLocalDeviceID()
        ' In VB, Nothing = "" is True, so an omitted or Nothing serial also falls back to
        ' GetLicenseKeyFromRegistry for the family.
        If _serialnumber = "" Then
            local_serialnumber = GetLicenseKeyFromRegistry(familyId)
        Else
            local_serialnumber = _serialnumber
        End If


        ' Without a serial number there is nothing to look up online or offline, so the method
        ' stops before any network call.
        If String.IsNullOrWhiteSpace(local_serialnumber) Then
            Return New LicenseValidationResult With {
                .IsValid = False,
                .License = Nothing,
                .Message = "License key not found in the local registry for this product family."
            }
        End If
        ' The ping is sent even when online is False. The flag then forces the offline branch
        ' whatever the ping returned.
        Dim isApiAvailable As Boolean = Await CheckApiConnectionAsync(baseUrl, apiKey, apiUsername, apiPassword)
        If Not online Then
            isApiAvailable = False
        End If
        If isApiAvailable Then
            Dim obtenido As String
            ' The returned text may be the server's license JSON or one of the error objects built
            ' above. License.FromJson decides what it yields for either.
            obtenido = Await GetLicenseDetailsAsync(local_serialnumber, baseUrl, apiKey, apiUsername, apiPassword)
            Dim licencia_API As License = License.FromJson(obtenido)
            ' A Nothing license is treated as absent on the server. The local entry under
            ' BASE_de_registro plus familyId is deleted, and any error from that deletion is
            ' swallowed so the result is still returned.
            If licencia_API Is Nothing Then
                ' No se encontró la licencia en el servidor, borrar la información local
                Try
                    Dim registrykey = BASE_de_registro + familyId
                    DeleteRegistryInfo(familyId, registrykey)
                Catch ex As Exception

                End Try

                Return New LicenseValidationResult With {
                    .IsValid = False,
                    .License = Nothing,
                    .Message = "License not found on the server. Local license data has been cleared."
                }
            End If
            ' Existe la licencia , guardarla en el registro con fail-safe
            Try
                ' A save failure is ignored, so validation continues with the server copy. The
                ' next offline check may then read older stored data.
                SaveLicenseToRegistry(licencia_API, familyId, localDeviceID)
            Catch ex As Exception
                ' Ignorar cualquier error al guardar en el registro
            End Try

            ' All three values are computed before any check runs. Status and device comparisons
            ' ignore case, so "Active" and "AVAILABLE" both count as valid.
            Dim statusFromServer As String = licencia_API.GetPropertyValue(Of String)("license_status")
            Dim expirationFromServer As Date? = licencia_API.GetPropertyValue(Of Date?)("expiration_date")
            Dim isActivatedOnThisDevice As Boolean = licencia_API.ParsedActivations.Any(Function(act) String.Equals(act.DeviceID, localDeviceID, StringComparison.OrdinalIgnoreCase))
            Dim isStatusValid As Boolean = String.Equals(statusFromServer, "active", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(statusFromServer, "available", StringComparison.OrdinalIgnoreCase)
            ' Status is checked first. A suspended, expired-status or missing status is rejected
            ' here even when the dates and device would pass.
            If Not isStatusValid Then
                Return New LicenseValidationResult With {
                .IsValid = False,
                .License = licencia_API,
                .Message = $"Invalid license status: {statusFromServer}"
                }
            End If
            ' The comparison is strict and uses the date only. If today is the 10th, an expiry on
            ' the 10th still passes and one on the 9th fails. A license with no expiration date
            ' never fails this check.
            If expirationFromServer.HasValue AndAlso expirationFromServer.Value < Date.Today Then
                Return New LicenseValidationResult With {
                    .IsValid = False,
                    .License = licencia_API,
                    .Message = "License has expired."
                }
            End If
            ' The license must list an activation whose DeviceID equals the local ID. A valid,
            ' unexpired license with no activations for this machine is still rejected.
            If Not isActivatedOnThisDevice Then
                Return New LicenseValidationResult With {
                    .IsValid = False,
                    .License = licencia_API,
                    .Message = "License is not activated for this device."
                }
            End If

            ' The online path always returns here or earlier, so the offline block below runs only
            ' when isApiAvailable is False.
            Return New LicenseValidationResult With {
                .IsValid = True,
                .License = licencia_API,
                .Message = "License is valid (checked online)."
            }

        End If

        ' The offline path is reached when online is False or when the ping did not succeed.
        ' Everything is wrapped so that helper failures become a result instead of an exception.
        Try
            ' Lógica offline
            Dim registrykey = BASE_de_registro + familyId
            Dim licensefromregistry As License = GetLicenseInfo_REGISTRO(familyId, local_serialnumber, registrykey, localDeviceID)
            ' A Nothing from GetLicenseInfo_REGISTRO is turned into an exception, so it surfaces
            ' through the catch below with the "Offline license check failed" prefix.
            If licensefromregistry Is Nothing Then Throw New Exception("Failed to load license from registry or signature is invalid.")

            ' Despite the variable names, these values come from the stored license. The checks
            ' mirror the online path, and only the messages differ by their "(checked offline)"
            ' suffix.
            Dim statusFromServer As String = licensefromregistry.GetPropertyValue(Of String)("license_status")
            Dim expirationFromServer As Date? = licensefromregistry.GetPropertyValue(Of Date?)("expiration_date")
            Dim isActivatedOnThisDevice As Boolean = licensefromregistry.ParsedActivations.Any(Function(act) String.Equals(act.DeviceID, localDeviceID, StringComparison.OrdinalIgnoreCase))
            Dim isStatusValid As Boolean = String.Equals(statusFromServer, "active", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(statusFromServer, "available", StringComparison.OrdinalIgnoreCase)
            If Not isStatusValid Then
                Return New LicenseValidationResult With {
                .IsValid = False,
                .License = licensefromregistry,
                .Message = $"Invalid license status: {statusFromServer} (checked offline)."
                }
            End If
            If expirationFromServer.HasValue AndAlso expirationFromServer.Value < Date.Today Then
                Return New LicenseValidationResult With {
                    .IsValid = False,
                    .License = licensefromregistry,
                    .Message = "License has expired (checked offline)."
                }
            End If
            If Not isActivatedOnThisDevice Then
                Return New LicenseValidationResult With {
                    .IsValid = False,
                    .License = licensefromregistry,
                    .Message = "License is not activated for this device (checked offline)."
                }
            End If

            Return New LicenseValidationResult With {
                .IsValid = True,
                .License = licensefromregistry,
                .Message = "License is valid (checked offline)."
            }
        Catch ex As Exception
            ' Any failure on this path returns IsValid False with License set to Nothing, even if
            ' a license object had already been loaded.
            Return New LicenseValidationResult With {
                .IsValid = False,
                .License = Nothing,
                .Message = $"Offline license check failed: {ex.Message}"
            }
        End Try

    End Function
End Class
