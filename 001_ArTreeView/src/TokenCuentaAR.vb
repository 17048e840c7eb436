Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Token de cuenta AR pegado desde el panel web (página Usuarios). Formato en texto plano:
''' "&lt;id de cuenta&gt;" o "&lt;id de cuenta&gt;|&lt;caducidad UTC ISO 8601&gt;", por ejemplo
''' "acme-01|2027-12-31T00:00:00Z". Se guarda en los datos locales de aplicación del usuario.
''' </summary>
Friend Module TokenCuentaAR

    Public Function RutaArchivo() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                            "Dalrelio", "ExportAR", "token_cuenta_ar.txt")
    End Function

    ''' <summary>
    ''' Cuenta del token guardado, o cadena vacía si no hay un token válido.
    ''' </summary>
    Public Function LicenciaGuardada() As String
        Dim token = LeerGuardado()
        Return If(token.Estado = EstadoTokenCuentaAR.Valido, token.IdCliente, String.Empty)
    End Function

    Public Function LeerGuardado() As ResultadoTokenCuentaAR
        Dim ruta = RutaArchivo()
        If Not File.Exists(ruta) Then Return New ResultadoTokenCuentaAR(EstadoTokenCuentaAR.Ausente)

        Dim texto As String
        Try
            ' UTF-8 estricto: un archivo que no se puede decodificar cuenta como ilegible.
            texto = New UTF8Encoding(False, True).GetString(File.ReadAllBytes(ruta))
        Catch
            Return New ResultadoTokenCuentaAR(EstadoTokenCuentaAR.ErrorLectura)
        End Try
        Return Interpretar(texto)
    End Function

    Public Function Guardar(token As String, ByRef detalle As String) As Boolean
        Dim leido = Interpretar(token)
        If leido.Estado = EstadoTokenCuentaAR.Caducado Then
            detalle = "el token ha caducado."
            Return False
        End If
        If leido.Estado <> EstadoTokenCuentaAR.Valido Then
            detalle = "el token no tiene un formato válido."
            Return False
        End If

        Try
            Directory.CreateDirectory(Path.GetDirectoryName(RutaArchivo()))
            File.WriteAllText(RutaArchivo(), token.Trim(), New UTF8Encoding(False))
            Return True
        Catch ex As Exception
            detalle = ex.Message
            Return False
        End Try
    End Function

    Public Function Eliminar(ByRef detalle As String) As Boolean
        Try
            If File.Exists(RutaArchivo()) Then File.Delete(RutaArchivo())
            Return True
        Catch ex As Exception
            detalle = ex.Message
            Return False
        End Try
    End Function

    Private Function Interpretar(token As String) As ResultadoTokenCuentaAR
        Dim partes = (If(token, String.Empty)).Trim().Split("|"c)
        Dim idCuenta = partes(0).Trim()
        If partes.Length > 2 OrElse
           Not Regex.IsMatch(idCuenta, "^[A-Za-z0-9_-]{1,128}$", RegexOptions.CultureInvariant) Then
            Return New ResultadoTokenCuentaAR(EstadoTokenCuentaAR.Invalido)
        End If
        If partes.Length = 1 Then Return New ResultadoTokenCuentaAR(EstadoTokenCuentaAR.Valido, idCuenta)

        Dim caduca As Date
        If Not Date.TryParse(partes(1).Trim(), Globalization.CultureInfo.InvariantCulture,
                             Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal,
                             caduca) Then
            Return New ResultadoTokenCuentaAR(EstadoTokenCuentaAR.Invalido)
        End If
        Return New ResultadoTokenCuentaAR(If(caduca <= Date.UtcNow, EstadoTokenCuentaAR.Caducado, EstadoTokenCuentaAR.Valido),
                                          idCuenta, caduca)
    End Function

End Module
