Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The local copy of the licence in the current user's registry (Mono's registry on Linux). Under
''' BASE_de_registro &amp; familyId, "license_info" holds the licence JSON as the server sent it,
''' with the server's "signature", and "device_id" the device it was saved on.
''' </summary>
Public Module Registro_licencia

    Public BASE_de_registro As String = "SOFTWARE\Norrevex\"

    ''' <summary>
    ''' The vendor's RSA public key (XML) that checks the server's signature on the registry copy.
    ''' It is the vendor's and is not part of this source: without it no copy verifies, and the
    ''' offline check refuses.
    ''' </summary>
    Private ReadOnly CLAVE_PUBLICA_SERVIDOR As String = ""

    Public Function GenerateLocalDeviceID() As String
        Return UniqueSerialGenerator.GenerateSerial().ToString()
    End Function

    ''' <summary>
    ''' The "license_key" of the saved licence, or "" when there is none.
    ''' </summary>
    Public Function GetLicenseKeyFromRegistry(familyId As String) As String
        Using clave As RegistryKey = Registry.CurrentUser.OpenSubKey(BASE_de_registro & familyId, False)
            If clave Is Nothing Then Return ""
            Dim licencia As License = License.FromJson(Convert.ToString(clave.GetValue("license_info")))
            If licencia Is Nothing Then Return ""
            Return licencia.GetPropertyValue(Of String)("license_key")
        End Using
    End Function

    Public Sub SaveLicenseToRegistry(license As License, familyId As String, deviceId As String)
        Using clave As RegistryKey = Registry.CurrentUser.CreateSubKey(BASE_de_registro & familyId)
            clave.SetValue("license_info", license.Json)
            clave.SetValue("device_id", deviceId)
        End Using
    End Sub

    ''' <summary>
    ''' Removes the licence values under the key; its subkeys (such as SETTINGS) stay.
    ''' </summary>
    Public Sub DeleteRegistryInfo(familyId As String, key As String)
        Using clave As RegistryKey = Registry.CurrentUser.OpenSubKey(key, True)
            If clave Is Nothing Then Return
            clave.DeleteValue("license_info", False)
            clave.DeleteValue("device_id", False)
        End Using
    End Sub

    ''' <summary>
    ''' The saved licence when it is this serial's, was saved on this device and carries a valid
    ''' server signature; otherwise Nothing.
    ''' </summary>
    Public Function GetLicenseInfo_REGISTRO(familyId As String, serial As String, key As String, deviceId As String) As License
        Using clave As RegistryKey = Registry.CurrentUser.OpenSubKey(key, False)
            If clave Is Nothing Then Return Nothing
            Dim licencia As License = License.FromJson(Convert.ToString(clave.GetValue("license_info")))
            If licencia Is Nothing Then Return Nothing
            If licencia.GetPropertyValue(Of String)("license_key") <> serial Then Return Nothing
            If Not String.Equals(Convert.ToString(clave.GetValue("device_id")), deviceId, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            If Not FirmaValida(licencia) Then Return Nothing
            Return licencia
        End Using
    End Function

    ''' <summary>
    ''' The server signs the licence object without its "signature" field, as compact JSON in
    ''' UTF-8, with RSA and SHA-256; "signature" is that signature in Base64.
    ''' </summary>
    Private Function FirmaValida(licencia As License) As Boolean
        Dim firma As String = licencia.GetPropertyValue(Of String)("signature")
        If String.IsNullOrWhiteSpace(firma) OrElse String.IsNullOrWhiteSpace(CLAVE_PUBLICA_SERVIDOR) Then Return False
        Dim firmado As JObject = JObject.Parse(licencia.Json)
        firmado.Remove("signature")
        Using rsa As New RSACryptoServiceProvider()
            rsa.FromXmlString(CLAVE_PUBLICA_SERVIDOR)
            Return rsa.VerifyData(Encoding.UTF8.GetBytes(firmado.ToString(Formatting.None)), CryptoConfig.MapNameToOID("SHA256"), Convert.FromBase64String(firma))
        End Using
    End Function

End Module
