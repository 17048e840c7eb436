Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' A licence as the licence server sends it: one JSON object read by field name
''' ("license_key", "license_status", "expiration_date", "activations" with each "device_id",
''' "signature"). The server's text is kept as it came, so the registry copy is the server's own.
''' </summary>
Public Class License

    Public Property Json As String
    Private datos As JObject

    ''' <summary>
    ''' Nothing for any body that is not a licence: text that is not a JSON object, and objects
    ''' without "license_key", such as the { "Error": ... } objects of LicenseApiClient.
    ''' </summary>
    Public Shared Function FromJson(json As String) As License
        If String.IsNullOrWhiteSpace(json) Then Return Nothing
        Dim obj As JObject
        Try
            obj = JObject.Parse(json)
        Catch ex As JsonException
            Return Nothing
        End Try
        If obj("license_key") Is Nothing Then Return Nothing
        Return New License With {.Json = json, .datos = obj}
    End Function

    ''' <summary>
    ''' The field converted to T; Nothing when the field is missing or null.
    ''' </summary>
    Public Function GetPropertyValue(Of T)(name As String) As T
        Dim token As JToken = datos(name)
        If token Is Nothing OrElse token.Type = JTokenType.Null Then Return Nothing
        Return token.ToObject(Of T)()
    End Function

    ''' <summary>
    ''' The "activations" field, sent as an array or as the array's JSON text.
    ''' </summary>
    Public ReadOnly Property ParsedActivations As List(Of LicenseActivation)
        Get
            Dim token As JToken = datos("activations")
            If token Is Nothing OrElse token.Type = JTokenType.Null Then Return New List(Of LicenseActivation)
            If token.Type = JTokenType.String Then token = JArray.Parse(token.ToString())
            Return token.ToObject(Of List(Of LicenseActivation))()
        End Get
    End Property

End Class

''' <summary>
''' One activation of a licence: the device it was activated on.
''' </summary>
Public Class LicenseActivation
    <JsonProperty("device_id")>
    Public Property DeviceID As String
End Class
