Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ArTreeView
Imports Microsoft.Win32
Imports SolidWorks.Interop.sldworks
Imports Xunit

''' <summary>
''' Drives the add-in's forms and the account-token type through reflection, calling private
''' handlers and reading private controls by name, so each test reaches the same code paths a user's
''' clicks would.
''' </summary>
Public Class ArTreeViewTests

    ''' <summary>
    ''' Covers instance, shared, public and non-public members, so Llamar and Ctl can reach private
    ''' handlers and shared helpers alike.
    ''' </summary>
    Private Const Todos As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>
    ''' A GUID-named folder under the system temp path keeps model files and token data of separate
    ''' runs apart.
    ''' </summary>
    Private Shared ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "artreeview_tests_" & Guid.NewGuid().ToString("N"))

    Shared Sub New()
        ' The shared constructor runs once before the class's first test, so the folder exists
        ' before any Modelo call writes into it.
        Directory.CreateDirectory(Carpeta)
        ' The AR token lives in the user's local application data: keep the tests' own copy apart.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Carpeta, "datos"))
    End Sub

    ' Calls a member of the forms by name, as their own handlers do.
    Private Shared Function Llamar(objeto As Object, nombre As String, ParamArray args() As Object) As Object
        ' A Type argument means a shared member: the method is looked up on that type and invoked
        ' with no target, while any other object is both where the method is looked up and its
        ' target.
        Dim tipo = If(TypeOf objeto Is Type, DirectCast(objeto, Type), objeto.GetType())
        ' Invoke copies ByRef outputs back into args, so a caller that wants them must keep its
        ' own array, as A3 does for Guardar.
        Return tipo.GetMethod(nombre, Todos).Invoke(If(TypeOf objeto Is Type, Nothing, objeto), args)
    End Function

    Private Shared Function Ctl(Of T As Control)(formulario As Form, nombre As String) As T
        ' VB wraps each WithEvents control field in a property of the same name, which is why the
        ' control is found with GetProperty; the cast fails if the control has another type.
        Return DirectCast(formulario.GetType().GetProperty(nombre, Todos).GetValue(formulario), T)
    End Function

    ''' <summary>
    ''' Writes a model description under the shared folder and returns its full path for OpenDoc6;
    ''' the extension decides the document kind shown (.sldprt as Part, .sldasm as Assembly).
    ''' </summary>
    Private Shared Function Modelo(nombre As String, json As String) As String
        Dim ruta = Path.Combine(Carpeta, nombre)
        File.WriteAllText(ruta, json)
        Return ruta
    End Function

    ''' <summary>
    ''' Resolved by full name from the assembly of F_ExportAR; Llamar gets the Type itself so its
    ''' shared members are called without an instance.
    ''' </summary>
    Private Shared ReadOnly TokenCuenta As Type = GetType(F_ExportAR).Assembly.GetType("ArTreeView.TokenCuentaAR")

    <Fact>
    Public Sub A1_ExportAR_AbreSobreElModeloActivo_RecargaYConservaPreferencias()
        ' A fresh SldWorksClass has no active document, so the first form shows the no-model label
        ' and keeps export disabled.
        Dim sw As New SldWorksClass()
        Using sinModelo As New F_ExportAR(sw, "", "", "", "", "en")
            Llamar(sinModelo, "CargarModeloActivo", False)
            Assert.Equal("— No valid model —", Ctl(Of Label)(sinModelo, "lblModelo").Text)
            Assert.False(Ctl(Of Button)(sinModelo, "btnExportar").Enabled)
        End Using

        ' OpenDoc6 returns its error and warning codes through these ByRef variables; the tests do
        ' not check them.
        Dim e1, e2 As Integer
        ' Two configurations with the second one active: the label must show the active
        ' configuration, not the first in the list.
        sw.OpenDoc6(Modelo("brida.sldprt", "{""configurations"":[{""name"":""Default""},{""name"":""Largo""}],""activeConfiguration"":""Largo""}"), 0, 0, "", e1, e2)
        Using f As New F_ExportAR(sw, "", "", "", "", "en")
            ' The Shown handler, not the constructor, loads the active model; the label format is
            ' the file name, two spaces and the kind in parentheses.
            Llamar(f, "F_ExportAR_Shown", f, EventArgs.Empty)
            Assert.Equal("brida.sldprt  (Part)", Ctl(Of Label)(f, "lblModelo").Text)
            Assert.Equal("Largo", Ctl(Of Label)(f, "lblConfiguracion").Text)
            Assert.True(Ctl(Of Button)(f, "btnExportar").Enabled)
            ' The add-in's language is shown and locked.
            Assert.Equal("EN", Ctl(Of ComboBox)(f, "cmbIdioma").SelectedItem)
            Assert.False(Ctl(Of ComboBox)(f, "cmbIdioma").Enabled)
            Assert.Equal("Export to augmented reality", f.Text)

            ' Opening a second document makes it active, but the form only follows after the
            ' reload click.
            sw.OpenDoc6(Modelo("conjunto.sldasm", "{}"), 0, 0, "", e1, e2)
            Llamar(f, "btnRecargar_Click", f, EventArgs.Empty)
            Assert.Equal("conjunto.sldasm  (Assembly)", Ctl(Of Label)(f, "lblModelo").Text)

            Ctl(Of ComboBox)(f, "cboModoGlb").SelectedIndex = 2
            Ctl(Of CheckBox)(f, "chkSubensamblajes").Checked = False
            Ctl(Of NumericUpDown)(f, "nudQrTam").Value = 33
            ' The changed choices are saved explicitly, so the next form's reads do not depend on
            ' closing this one.
            Llamar(f, "GuardarPreferencias")
        End Using

        ' Without a language from the add-in the user's own choice is used and can be changed.
        Using g As New F_ExportAR(sw)
            ' The one-argument constructor reads back what was saved: glb mode index 2,
            ' subassemblies off, QR size 33.
            Assert.Equal(2, Ctl(Of ComboBox)(g, "cboModoGlb").SelectedIndex)
            Assert.False(Ctl(Of CheckBox)(g, "chkSubensamblajes").Checked)
            Assert.Equal(33D, Ctl(Of NumericUpDown)(g, "nudQrTam").Value)
            Assert.True(Ctl(Of ComboBox)(g, "cmbIdioma").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub A3_TokenDeCuentaAR_EstadosEnLaEtiquetaYVueltaALaLicencia()
        ' A GUID-named subkey under HKCU keeps this licence data from clashing with other runs; it
        ' is deleted at the end.
        Dim clave = "SOFTWARE\ArTreeViewTests\" & Guid.NewGuid().ToString("N")
        Using k = Registry.CurrentUser.CreateSubKey(clave)
            k.SetValue("license_info", "{""license_key"":""AB12-3456-XY"",""license_id"":""77F""}")
        End Using
        Dim detalle As String = ""
        Dim ruta = CStr(Llamar(TokenCuenta, "RutaArchivo"))
        Using f As New F_ExportAR(New SldWorksClass(), "", "", "", clave, "en")
            Dim etiqueta = Ctl(Of Label)(f, "lblCuentaAr")
            ' Token text is an account name, a bar and an ISO expiry instant; a far-future expiry
            ' makes it valid.
            Dim args As Object() = {"acme-01|2099-01-01T00:00:00Z", detalle}
            Assert.True(CBool(Llamar(TokenCuenta, "Guardar", args)))
            ' The update routine is called as an event handler with neither sender nor event
            ' arguments.
            Llamar(f, "ActualizarCuentaDestino", Nothing, Nothing)
            Assert.Equal("Account: ar-acme-01 (token)", etiqueta.Text)

            ' An expired or malformed token is refused when saved, and shown as such when found.
            Assert.False(CBool(Llamar(TokenCuenta, "Guardar", "acme-01|2001-01-01T00:00:00Z", detalle)))
            ' Writing the file directly skips Guardar's checks, so the form's own reading of a
            ' stale token is what gets tested.
            File.WriteAllText(ruta, "acme-01|2001-01-01T00:00:00Z")
            Llamar(f, "ActualizarCuentaDestino", Nothing, Nothing)
            Assert.Equal("AR token expired", etiqueta.Text)
            Assert.False(CBool(Llamar(TokenCuenta, "Guardar", "acme 01!", detalle)))
            File.WriteAllText(ruta, "acme-01|mañana")
            Llamar(f, "ActualizarCuentaDestino", Nothing, Nothing)
            Assert.Equal("Invalid AR token", etiqueta.Text)
            ' Raw bytes rather than text: both the label and the dialog report the file as invalid
            ' or unreadable instead of failing.
            File.WriteAllBytes(ruta, {&HC3, &H28, &HFF})
            Llamar(f, "ActualizarCuentaDestino", Nothing, Nothing)
            Assert.Equal("Invalid AR token", etiqueta.Text)
            Assert.Equal("Current token: unreadable", Llamar(f, "TextoEstadoTokenDialogo", New Object() {Llamar(TokenCuenta, "LeerGuardado")}))

            ' Deleting the token makes the label fall back to the account built from the registry
            ' licence, with its source marked as licence.
            Assert.True(CBool(Llamar(TokenCuenta, "Eliminar", detalle)))
            Assert.False(File.Exists(ruta))
            Llamar(f, "ActualizarCuentaDestino", Nothing, Nothing)
            Assert.Equal("Account: ar-ab12-77f (licence)", etiqueta.Text)
            Using k = Registry.CurrentUser.CreateSubKey(clave)
                ' The licence id now holds a space and a '!', and no account can be built from it.
                k.SetValue("license_info", "{""license_key"":""AB12"",""Company"":""Acme"",""license_id"":""77 F!""}")
            End Using
            Llamar(f, "ActualizarCuentaDestino", Nothing, Nothing)
            Assert.Equal("Account: unavailable", etiqueta.Text)
        End Using
        Registry.CurrentUser.DeleteSubKeyTree(clave)
    End Sub

    <Fact>
    Public Sub A4_RUTAS_AnadeQuitaYGuardaLasRutasExcluidas_EnElIdiomaInstalado()
        ' These globals are read by F_RUTAS, so they are set before it is built; "DE" selects the
        ' German captions checked below.
        tmpPath = Path.Combine(Carpeta, "rutas")
        Directory.CreateDirectory(tmpPath)
        IDIOMA_INSTALACION = "DE"
        Using f As New F_RUTAS()
            Llamar(f, "Form_RUTAS_Load", f, EventArgs.Empty)
            Assert.Equal("Auszuschließende Pfade", f.Text)
            Assert.Equal("Pfad:", Ctl(Of Label)(f, "L_ruta").Text)
            ' A path already listed (in any case) and an empty one are not added.
            For Each ruta In {"D:\planos", "C:\obsoletos", "d:\PLANOS", ""}
                Ctl(Of TextBox)(f, "t_ruta_excluir").Text = ruta
                Llamar(f, "B_añadir_list2_Click", f, EventArgs.Empty)
            Next
            ' The duplicate in another case and the empty text were both dropped, and the list is
            ' sorted even though D:\ was added first.
            Assert.Equal({"C:\obsoletos", "D:\planos"}, Ctl(Of ListBox)(f, "ListBox2").Items.Cast(Of String)())
            Ctl(Of ListBox)(f, "ListBox2").SelectedIndex = 0
            Llamar(f, "B_eliminar_list2_Click", f, EventArgs.Empty)
        End Using
        ' After C:\obsoletos is removed and the form disposed, the file holds only the remaining
        ' path.
        Assert.Equal({"D:\planos"}, File.ReadAllLines(rutas_excluidas))

        Using g As New F_RUTAS()
            ' A new form loads the saved file again.
            Llamar(g, "Form_RUTAS_Load", g, EventArgs.Empty)
            Assert.Equal({"D:\planos"}, Ctl(Of ListBox)(g, "ListBox2").Items.Cast(Of String)())
        End Using
    End Sub

    <Theory>
    <InlineData("AB12-3456", "Acme", " 77F ", "77f")>
    <InlineData("AB12-3456", "", "", "")>
    <InlineData("-3456", "", "77F", "")>
    <InlineData("", "", "77F", "")>
    Public Sub ConstruirIdClienteLicencia_Casos(numero As String, propietario As String, id As String, esperado As String)
        ' Shared helper: an owner together with a padded id gives the trimmed, lower-cased id; an
        ' empty id, an empty number, or a number with nothing before its hyphen gives "".
        Assert.Equal(esperado, Llamar(GetType(F_ExportAR), "ConstruirIdClienteLicencia", numero, propietario, id))
    End Sub

    <Fact>
    Public Sub PrimerValorNoVacio_Y_NormalizarIdioma()
        ' The string array is wrapped in an Object array so reflection passes it as one argument;
        ' the result is the first value that is not blank, trimmed.
        Assert.Equal("x", Llamar(GetType(F_ExportAR), "PrimerValorNoVacio", New Object() {New String() {Nothing, "  ", " x ", "y"}}))
        Assert.Equal("", Llamar(GetType(F_ExportAR), "PrimerValorNoVacio", New Object() {New String() {Nothing, " "}}))
        Assert.Equal("", Llamar(GetType(F_ExportAR), "PrimerValorNoVacio", New Object() {Nothing}))
        ' Region suffixes after '-' or '_' and surrounding spaces are dropped, the code is
        ' upper-cased, and unknown or missing codes fall back to "EN".
        For Each caso In {({"es-ES", "ES"}), ({"pt_BR", "PT"}), ({" fr ", "FR"}), ({"zh", "EN"}), ({Nothing, "EN"})}
            Assert.Equal(caso(1), Llamar(GetType(F_ExportAR), "NormalizarIdioma", caso(0)))
        Next
    End Sub

    <Theory>
    <InlineData("de", "ERROR: No se pudo generar el código QR.", "FEHLER: Der QR-Code konnte nicht erzeugt werden.")>
    <InlineData("fr", "AVISO: PRIVORIX: Subiendo el HTML...", "AVERTISSEMENT : PRIVORIX: Téléversement du HTML...")>
    <InlineData("en", "Exportando subensamblaje: sub-1", "Exporting subassembly: sub-1")>
    <InlineData("de", "No se pudo subir a.pdf; no se enlazará en tree.json.", "a.pdf konnte nicht hochgeladen werden und wird nicht in tree.json verknüpft.")>
    <InlineData("en", "Mensaje nuevo del motor", "Mensaje nuevo del motor")>
    <InlineData("es", "Subiendo el HTML...", "Subiendo el HTML...")>
    Public Sub TraducirMensajeMotor_Muestras(idioma As String, texto As String, esperado As String)
        Using f As New F_ExportAR(New SldWorksClass(), "", "", "", "", idioma)
            ' Spanish engine messages are translated into the form's language, including prefixes
            ' such as ERROR and AVISO and French spacing before the colon, while variable parts
            ' (sub-1, a.pdf) are kept; unknown messages and a Spanish target pass through
            ' unchanged.
            Assert.Equal(esperado, Llamar(f, "TraducirMensajeMotor", texto))
        End Using
    End Sub

End Class
