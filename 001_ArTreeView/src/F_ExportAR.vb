' A SolidWorks export form that holds license values, the state of the active model and a UI
' language, and picks its texts by that language. Every constructor chains into the six-argument
' one. That constructor stores the trimmed license values, decides whether the caller fixed the
' language, then runs the form setup. Setup fills the language list, applies the language, runs
' further setup steps and leaves export disabled.
Imports SolidWorks.Interop.sldworks

Partial Public Class F_ExportAR
    Inherits System.Windows.Forms.Form

    ' ── Estado interno ────────────────────────────────────────────────────────
    ''' <summary>
    ''' -1 means no active model has been read yet.
    ''' </summary>
    Private _tipoModeloActivo As Integer = -1
    Private _nombreModeloActivo As String = String.Empty
    Private _configuracionActiva As String = String.Empty
    Private _idioma As String = "ES"
    Private _urlResultado As String = String.Empty
    Private _numeroLicencia As String = String.Empty
    Private _propietarioLicencia As String = String.Empty
    Private _idLicencia As String = String.Empty
    Private _claveRegistroLicencia As String = String.Empty

    ' ── Constructor ───────────────────────────────────────────────────────────
    Public Sub New()
        ' The parameterless constructor tries to attach to a running SolidWorks instance. If none
        ' is found, the helper returns Nothing and the form is still built.
        Me.New(ObtenerSolidWorksActivo(), String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
    End Sub

    Public Sub New(swApp As SldWorks)
        Me.New(swApp, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
    End Sub

    Public Sub New(swApp As SldWorks, numeroLicencia As String, propietarioLicencia As String, idLicencia As String, claveRegistroLicencia As String)
        Me.New(swApp, numeroLicencia, propietarioLicencia, idLicencia, claveRegistroLicencia, String.Empty)
    End Sub

    Public Sub New(swApp As SldWorks, numeroLicencia As String, propietarioLicencia As String, idLicencia As String, claveRegistroLicencia As String, idiomaInstalacion As String)
        InitializeComponent()
        _swApp = swApp
        ' If(x, String.Empty) turns a Nothing argument into an empty string so Trim is never
        ' called on Nothing. For example, " 123 " is stored as "123".
        _numeroLicencia = (If(numeroLicencia, String.Empty)).Trim()
        _propietarioLicencia = (If(propietarioLicencia, String.Empty)).Trim()
        _idLicencia = (If(idLicencia, String.Empty)).Trim()
        _claveRegistroLicencia = (If(claveRegistroLicencia, String.Empty)).Trim()
        ' A non-blank language from the caller takes precedence and locks the combo. A blank or
        ' whitespace value leaves the language to be read from saved settings during setup.
        _idiomaDesdeAddin = Not String.IsNullOrWhiteSpace(idiomaInstalacion)
        If _idiomaDesdeAddin Then _idioma = NormalizarIdioma(idiomaInstalacion)
        InicializarFormulario()
    End Sub

    ' ── Inicialización ────────────────────────────────────────────────────────
    Private Sub InicializarFormulario()
        ' Raised before the combo is filled and lowered only after every setup step has run.
        _inicializando = True

        cmbIdioma.Items.Clear()
        cmbIdioma.Items.AddRange(New Object() {"ES", "EN", "DE", "FR", "IT", "PT"})
        If Not _idiomaDesdeAddin Then
            Try
                _idioma = NormalizarIdioma(My.Settings.ExportAR_Idioma)
            Catch
                ' If reading the saved setting throws, English is used rather than the field's
                ' initial "ES".
                _idioma = "EN"
            End Try
        End If
        ' The selection is set only after the items exist, and the combo is disabled when the
        ' caller supplied the language.
        cmbIdioma.SelectedItem = _idioma
        cmbIdioma.Enabled = Not _idiomaDesdeAddin
        AplicarIdioma()

        CargarPreferencias()
        LimpiarResultado()
        ActualizarEstadoOpcionesQr()
        btnExportar.Enabled = False
        _inicializando = False
    End Sub

    Private Shared Function ObtenerSolidWorksActivo() As SldWorks
        Try
            Return CType(GetObject(Nothing, "SldWorks.Application"), SldWorks)
        Catch
            Return Nothing
        End Try
    End Function

    ' ── Helper: selección explícita EN/ES + DE/FR/IT/PT propios ──────────────
    Private Function Localize(ByVal es As String, ByVal en As String,
                       Optional ByVal de As String = Nothing,
                       Optional ByVal fr As String = Nothing,
                       Optional ByVal it As String = Nothing,
                       Optional ByVal pt As String = Nothing) As String
        ' "ES" returns es even when it is empty. DE, FR, IT and PT fall back to en when their text
        ' is Nothing or empty, so "DE" with de omitted returns en. Any other code, including "EN",
        ' returns en.
        Select Case _idioma
            Case "ES" : Return es
            Case "DE" : Return If(String.IsNullOrEmpty(de), en, de)
            Case "FR" : Return If(String.IsNullOrEmpty(fr), en, fr)
            Case "IT" : Return If(String.IsNullOrEmpty(it), en, it)
            Case "PT" : Return If(String.IsNullOrEmpty(pt), en, pt)
            Case Else : Return en
        End Select
    End Function

End Class
