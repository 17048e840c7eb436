Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Variables globales del complemento que usa F_RUTAS. El complemento puede fijarlas antes de
''' abrir el formulario; si no, toman el idioma instalado y la carpeta temporal del usuario.
''' </summary>
Public Module Globales

    Public IDIOMA_INSTALACION As String = LeerIdiomaInstalacion()
    Public tmpPath As String = Path.GetTempPath().TrimEnd("\"c, "/"c)
    Public rutas_excluidas As String
    Public datos_RUTAS() As String
    Public datos_RUTAS_excluidas() As String

    ''' <summary>
    ''' Archivo .resx con los textos de F_RUTAS por idioma, instalado junto a ArTreeView.dll.
    ''' </summary>
    Public global_archivo_resources_idioma_AR_F_RUTAS As String =
        Path.Combine(Path.GetDirectoryName(GetType(Globales).Assembly.Location), "idioma_AR_F_RUTAS.resx")

    ''' <summary>
    ''' Deja en datos_RUTAS las líneas no vacías del archivo, o Nothing si no existe.
    ''' </summary>
    Public Sub leer_rutas(ruta As String)
        datos_RUTAS = Nothing
        If Not File.Exists(ruta) Then Return
        Dim lineas = File.ReadAllLines(ruta).Where(Function(l) l.Trim() <> "").ToArray()
        If lineas.Length > 0 Then datos_RUTAS = lineas
    End Sub

    ''' <summary>
    ''' Idioma instalado: valor "language" de HKCU\SOFTWARE\Norrevex\2\SETTINGS, o "EN".
    ''' </summary>
    Private Function LeerIdiomaInstalacion() As String
        Try
            Using clave = Registry.CurrentUser.OpenSubKey("SOFTWARE\Norrevex\2\SETTINGS")
                If clave IsNot Nothing Then Return Convert.ToString(clave.GetValue("language", "EN"))
            End Using
        Catch
        End Try
        Return "EN"
    End Function

End Module
