' Builds the export engine's options from the form's controls and from configuration, works out
' which AR account uploads go to, and shows the engine's progress and final result in the form.
' CrearOpciones gathers every setting; endpoints, keys and client IDs each come from the first
' non-blank source in a fixed order, with environment variables checked before app settings. The
' account label and the token dialog both read the stored AR token through TokenCuentaAR, and the
' token takes precedence over the local licence whenever the token is valid. Progress events are
' marshalled onto the UI thread. The completion event only stores the result in _resultadoEvento,
' and MostrarResultado later fills in the link, the QR image and the buttons. _exportando and
' _urlResultado are shared by EstablecerExportando, ActualizarBotonesResultado and the click
' handlers to decide which controls are enabled.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq

Partial Public Class F_ExportAR
    Inherits Form

#Region "Opciones y configuración del motor"

    ''' <summary>
    ''' Copies the current form choices into a new OpcionesExportAR and resolves the service
    ''' endpoints. The client ID and API key are supplied by the caller rather than read here, and
    ''' the token account ID may be Nothing.
    ''' </summary>
    Private Function CrearOpciones(idCliente As String, apiKey As String, idCuentaToken As String) As OpcionesExportAR
        ' The built-in defaults are assigned first, so that if reading My.Settings throws, the
        ' empty Catch leaves them in place. If only the second setting fails, the first one keeps
        ' the value it read.
        Dim apiBase As String = ApiBasePredeterminada
        Dim publicBase As String = PublicBasePredeterminada
        Try
            apiBase = My.Settings.ExportAR_ApiBase
            publicBase = My.Settings.ExportAR_PublicBase
        Catch
        End Try

        Dim opciones As New OpcionesExportAR()
        opciones.GenerarPdf = chkGenerarPdf.Checked
        ' The QR is placed on the drawing only when PDF generation is also checked, so unchecking
        ' the PDF forces it off whatever chkQrEnPlano says.
        opciones.QrEnPlano = chkGenerarPdf.Checked AndAlso chkQrEnPlano.Checked
        ' The QR position enum is numbered from 1 while the combo index is zero-based, so 1 is
        ' added before the value goes to Limitar with bounds 1 and 5. For example, index 2 gives
        ' position 3, and no selection (-1) reaches Limitar as 0.
        opciones.QrPosicion = CType(Limitar(cboQrPosicion.SelectedIndex + 1, 1, 5), PosicionQrExportAR)
        opciones.QrTamMm = nudQrTam.Value
        opciones.QrMargenMm = nudQrMargen.Value
        opciones.QrX = nudQrX.Value
        opciones.QrY = nudQrY.Value
        ' Orientation and GLB mode map the combo index directly to the enum, bounded to 0–1 and
        ' 0–2 respectively.
        opciones.Orientacion = CType(Limitar(cboOrientacion.SelectedIndex, 0, 1), OrientacionExportAR)
        opciones.ModoGlb = CType(Limitar(cboModoGlb.SelectedIndex, 0, 2), ModoGlbExportAR)
        opciones.ExportarSubensamblajes = chkSubensamblajes.Checked
        opciones.IdCliente = idCliente.Trim()
        ' A Nothing token account ID is stored as an empty string, so later code always gets a
        ' non-null, trimmed value.
        opciones.IdCuentaTokenAR = (If(idCuentaToken, String.Empty)).Trim()
        ' Precedence for each endpoint is: environment variable, then the ArApiBase app setting,
        ' then the user setting read above, and finally the built-in default.
        opciones.ApiBase = PrimerValorNoVacio(Environment.GetEnvironmentVariable("DALRELIO_AR_API_BASE"),
                                               LeerAppSetting("ArApiBase"),
                                               apiBase,
                                               ApiBasePredeterminada)
        opciones.ApiKey = apiKey
        opciones.PublicBase = PrimerValorNoVacio(Environment.GetEnvironmentVariable("DALRELIO_AR_PUBLIC_BASE"),
                                                  LeerAppSetting("ArPublicBase"),
                                                  publicBase,
                                                  PublicBasePredeterminada)
        ' The zone ID and purge token have no built-in default, so when every source is blank
        ' PrimerValorNoVacio leaves them as String.Empty. Two environment variable names are
        ' tried, the prefixed one first.
        opciones.CloudflareZoneId = PrimerValorNoVacio(Environment.GetEnvironmentVariable("DALRELIO_CF_ZONE_ID"),
                                                       Environment.GetEnvironmentVariable("CF_ZONE_ID"),
                                                       LeerAppSetting("CloudflareZoneId"))
        opciones.CloudflarePurgeToken = PrimerValorNoVacio(Environment.GetEnvironmentVariable("DALRELIO_CF_PURGE_TOKEN"),
                                                           Environment.GetEnvironmentVariable("CF_PURGE_TOKEN"),
                                                           LeerAppSetting("CloudflareApiToken"))
        Return opciones
    End Function

    ''' <summary>
    ''' A missing key or any configuration error ends in the Catch and gives String.Empty, so
    ''' callers never receive Nothing and can chain the result straight into PrimerValorNoVacio.
    ''' </summary>
    Private Shared Function LeerAppSetting(clave As String) As String
        Try
            Return Convert.ToString(System.Configuration.ConfigurationManager.AppSettings(clave)).Trim()
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The environment variable wins, then the ArApiKey app setting. ApiKeyCompatibilidad is used
    ''' only when both are blank.
    ''' </summary>
    Private Shared Function ResolverApiKey() As String
        Return PrimerValorNoVacio(Environment.GetEnvironmentVariable("DALRELIO_AR_API_KEY"),
                                  LeerAppSetting("ArApiKey"),
                                  ApiKeyCompatibilidad)
    End Function

    ''' <summary>
    ''' Returns the first argument that is not Nothing, empty or whitespace, trimmed. For example,
    ''' (Nothing, "  ", " x ") gives "x", and when no argument qualifies the result is String.Empty.
    ''' The Nothing check covers a caller that passes an explicit Nothing array instead of separate
    ''' values.
    ''' </summary>
    Private Shared Function PrimerValorNoVacio(ParamArray valores As String()) As String
        If valores Is Nothing Then
            Return String.Empty
        End If

        For Each valor As String In valores
            If Not String.IsNullOrWhiteSpace(valor) Then
                Return valor.Trim()
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' An explicitly configured client ID always wins. Otherwise the licence data cached in the
    ''' form's fields is overlaid with registry data, and the ID is then built from the combined
    ''' values.
    ''' </summary>
    Private Function ResolverIdClienteLicencia() As String
        Dim idClienteConfigurado As String = PrimerValorNoVacio(Environment.GetEnvironmentVariable("DALRELIO_AR_CLIENT_ID"),
                                                               LeerAppSetting("ArClientId"))
        If Not String.IsNullOrWhiteSpace(idClienteConfigurado) Then
            Return idClienteConfigurado
        End If

        ' The fields are copied into locals because CargarDatosLicenciaDesdeRegistro overwrites
        ' its ByRef arguments, and the form's own fields must stay as they are.
        Dim numeroLicencia As String = _numeroLicencia
        Dim propietarioLicencia As String = _propietarioLicencia
        Dim idLicencia As String = _idLicencia
        CargarDatosLicenciaDesdeRegistro(_claveRegistroLicencia, numeroLicencia, propietarioLicencia, idLicencia)
        ' The fixed fallback key is read only when the first key produced no licence ID. Any
        ' non-blank number or owner it holds then replaces the values read earlier.
        If String.IsNullOrWhiteSpace(idLicencia) Then
            CargarDatosLicenciaDesdeRegistro("SOFTWARE\Norrevex\2", numeroLicencia, propietarioLicencia, idLicencia)
        End If

        Return ConstruirIdClienteLicencia(numeroLicencia, propietarioLicencia, idLicencia)
    End Function

    ''' <summary>
    ''' Opens the current user's registry subkey read-only and parses its license_info value as a
    ''' JSON object. license_key, Company and license_id are copied into the ByRef arguments only
    ''' when present and non-blank. A blank path, a missing key or value, invalid JSON or any
    ''' registry error leaves the arguments unchanged.
    ''' </summary>
    Private Shared Sub CargarDatosLicenciaDesdeRegistro(ruta As String, ByRef numeroLicencia As String, ByRef propietarioLicencia As String, ByRef idLicencia As String)
        If String.IsNullOrWhiteSpace(ruta) Then
            Return
        End If

        Try
            Using clave As RegistryKey = Registry.CurrentUser.OpenSubKey(ruta, False)
                If clave Is Nothing Then
                    Return
                End If

                Dim response As String = Convert.ToString(clave.GetValue("license_info"))
                If String.IsNullOrWhiteSpace(response) Then
                    Return
                End If

                ' Parsing happens before any assignment, so malformed JSON changes none of the
                ' arguments; the resulting exception is swallowed below.
                Dim jsonLicencia As JObject = JObject.Parse(response)
                Dim jsonNumeroLicencia As JToken = jsonLicencia("license_key")
                Dim jsonPropietarioLicencia As JToken = jsonLicencia("Company")
                Dim jsonIdLicencia As JToken = jsonLicencia("license_id")
                ' Only non-blank values overwrite, so a licence object that lacks one field does
                ' not erase a value that came from the cached fields or from the other registry
                ' key.
                If jsonNumeroLicencia IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(jsonNumeroLicencia.ToString()) Then
                    numeroLicencia = jsonNumeroLicencia.ToString().Trim()
                End If
                If jsonPropietarioLicencia IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(jsonPropietarioLicencia.ToString()) Then
                    propietarioLicencia = jsonPropietarioLicencia.ToString().Trim()
                End If
                If jsonIdLicencia IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(jsonIdLicencia.ToString()) Then
                    idLicencia = jsonIdLicencia.ToString().Trim()
                End If
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Construye el identificador técnico del cliente AR a partir de la licencia.
    '''
    ''' Si la licencia tiene propietario se usa el ID de la licencia; si no,
    ''' "&lt;PREFIJO_NUMERO_LICENCIA&gt;-&lt;IDLICENCIA&gt;", siempre en minúsculas.
    ''' </summary>
    Private Shared Function ConstruirIdClienteLicencia(numeroLicencia As String, propietarioLicencia As String, idLicencia As String) As String
        Dim idLicenciaNormalizado As String = (If(idLicencia, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(idLicenciaNormalizado) Then
            Return String.Empty
        End If

        If Not String.IsNullOrWhiteSpace(propietarioLicencia) Then
            Return idLicenciaNormalizado.ToLowerInvariant()
        End If

        Dim numeroLicenciaNormalizado As String = (If(numeroLicencia, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(numeroLicenciaNormalizado) Then
            Return String.Empty
        End If
        ' Only the text before the first hyphen of the licence number is kept. For example, number
        ' "ABCD-1234-XY" with licence ID "L77" and no owner gives "abcd-l77". A number that starts
        ' with "-" has a blank first part and yields String.Empty.
        Dim partesNumeroLicencia As String() = numeroLicenciaNormalizado.Split("-"c)
        If partesNumeroLicencia.Length = 0 OrElse String.IsNullOrWhiteSpace(partesNumeroLicencia(0)) Then
            Return String.Empty
        End If

        Return (partesNumeroLicencia(0).Trim() & "-" & idLicenciaNormalizado).ToLowerInvariant()
    End Function

#End Region

#Region "Cuenta de token AR"

    ''' <summary>
    ''' Both helpers delegate to TokenCuentaAR. LicenciaDeTokenAR is used after a save to show which
    ''' account the stored token targets.
    ''' </summary>
    Private Function RutaTokenAR() As String
        Return TokenCuentaAR.RutaArchivo()
    End Function

    Private Function LicenciaDeTokenAR() As String
        Return TokenCuentaAR.LicenciaGuardada()
    End Function

    ''' <summary>
    ''' Accepts a trimmed value of 1 to 128 ASCII letters, digits, underscores or hyphens.
    ''' "abcd-l77" passes, while "a.b", a blank string or a 129-character string fail. It decides
    ''' whether a licence-derived ID is shown as the upload account.
    ''' </summary>
    Private Shared Function EsIdCuentaSeguro(valor As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(valor) AndAlso
               Regex.IsMatch(valor.Trim(),
                             "^[A-Za-z0-9_-]{1,128}$",
                             RegexOptions.CultureInvariant)
    End Function

    ''' <summary>
    ''' Expired and unreadable tokens each get a specific explanation. Every other state, including
    ''' Invalido, gets the generic "invalid token" text.
    ''' </summary>
    Private Function MensajeTokenNoUtilizable(estado As EstadoTokenCuentaAR) As String
        Select Case estado
            Case EstadoTokenCuentaAR.Caducado
                Return Localize("El token de cuenta AR ha caducado. Abra Token AR… para reemplazarlo o eliminarlo antes de exportar.",
                         "The AR account token has expired. Open AR token… to replace or remove it before exporting.",
                         "Der AR-Kontotoken ist abgelaufen. Öffnen Sie AR-Token…, um ihn vor dem Export zu ersetzen oder zu entfernen.",
                         "Le jeton de compte AR a expiré. Ouvrez Jeton AR… pour le remplacer ou le supprimer avant l’exportation.",
                         "Il token dell’account AR è scaduto. Aprire Token AR… per sostituirlo o rimuoverlo prima dell’esportazione.",
                         "O token da conta AR expirou. Abra Token AR… para o substituir ou remover antes de exportar.")
            Case EstadoTokenCuentaAR.ErrorLectura
                Return Localize("No se pudo leer el token de cuenta AR guardado. Revise el archivo o elimínelo desde Token AR….",
                         "The saved AR account token could not be read. Check the file or remove it from AR token….",
                         "Der gespeicherte AR-Kontotoken konnte nicht gelesen werden. Prüfen Sie die Datei oder entfernen Sie ihn über AR-Token….",
                         "Impossible de lire le jeton de compte AR enregistré. Vérifiez le fichier ou supprimez-le depuis Jeton AR….",
                         "Non è stato possibile leggere il token dell’account AR salvato. Controllare il file o rimuoverlo da Token AR….",
                         "Não foi possível ler o token guardado da conta AR. Verifique o ficheiro ou remova-o em Token AR….")
            Case Else
                Return Localize("El token de cuenta AR guardado no es válido. Reemplácelo o elimínelo desde Token AR… antes de exportar.",
                         "The saved AR account token is invalid. Replace or remove it from AR token… before exporting.",
                         "Der gespeicherte AR-Kontotoken ist ungültig. Ersetzen oder entfernen Sie ihn vor dem Export über AR-Token….",
                         "Le jeton de compte AR enregistré n’est pas valide. Remplacez-le ou supprimez-le depuis Jeton AR… avant l’exportation.",
                         "Il token dell’account AR salvato non è valido. Sostituirlo o rimuoverlo da Token AR… prima dell’esportazione.",
                         "O token guardado da conta AR não é válido. Substitua-o ou remova-o em Token AR… antes de exportar.")
        End Select
    End Function

    ''' <summary>
    ''' Refreshes the account label's text, colours and tooltip to show where uploads will go.
    ''' Callers can pass a token or licence ID they have already read to avoid reading it again. A
    ''' valid token is shown in amber, an expired, invalid or unreadable token in red, and any other
    ''' state falls back to the licence in blue, or red when no usable licence ID exists.
    ''' </summary>
    Private Sub ActualizarCuentaDestino(Optional tokenLeido As ResultadoTokenCuentaAR = Nothing,
                                        Optional idLicenciaLeido As String = Nothing)
        ' Returns silently while the label does not exist, so this method can be called at any
        ' point in the form's lifetime.
        If lblCuentaAr Is Nothing Then
            Return
        End If

        Dim token As ResultadoTokenCuentaAR = tokenLeido
        If token Is Nothing Then
            token = TokenCuentaAR.LeerGuardado()
        End If

        Dim texto As String
        Dim tooltip As String

        Select Case token.Estado
            Case EstadoTokenCuentaAR.Valido
                ' The token's client ID is lower-cased so it matches the lower-case form produced
                ' for licence IDs.
                Dim idToken As String = token.IdCliente.Trim().ToLowerInvariant()
                texto = Localize("Cuenta: ar-" & idToken & " (token)",
                          "Account: ar-" & idToken & " (token)",
                          "Konto: ar-" & idToken & " (Token)",
                          "Compte : ar-" & idToken & " (jeton)",
                          "Account: ar-" & idToken & " (token)",
                          "Conta: ar-" & idToken & " (token)")
                tooltip = texto
                ' The expiry, held in UTC, is shown in the tooltip as a local date without a time.
                If token.CaducaUtc.HasValue Then
                    tooltip &= Environment.NewLine &
                               Localize("Caduca: ", "Expires: ", "Läuft ab: ", "Expire le : ", "Scade: ", "Expira: ") &
                               token.CaducaUtc.Value.ToLocalTime().ToString("yyyy-MM-dd")
                End If
                lblCuentaAr.BackColor = Color.FromArgb(255, 244, 204)
                lblCuentaAr.ForeColor = Color.FromArgb(92, 66, 0)
            Case EstadoTokenCuentaAR.Caducado
                texto = Localize("Token AR caducado",
                          "AR token expired",
                          "AR-Token abgelaufen",
                          "Jeton AR expiré",
                          "Token AR scaduto",
                          "Token AR expirado")
                tooltip = MensajeTokenNoUtilizable(token.Estado)
                lblCuentaAr.BackColor = Color.FromArgb(255, 226, 226)
                lblCuentaAr.ForeColor = Color.FromArgb(139, 28, 28)
            Case EstadoTokenCuentaAR.Invalido, EstadoTokenCuentaAR.ErrorLectura
                texto = Localize("Token AR no válido",
                          "Invalid AR token",
                          "Ungültiger AR-Token",
                          "Jeton AR non valide",
                          "Token AR non valido",
                          "Token AR não válido")
                tooltip = MensajeTokenNoUtilizable(token.Estado)
                lblCuentaAr.BackColor = Color.FromArgb(255, 226, 226)
                lblCuentaAr.ForeColor = Color.FromArgb(139, 28, 28)
            Case Else
                ' The two-argument If calls ResolverIdClienteLicencia only when idLicenciaLeido is
                ' Nothing. An empty string passed in is used as is, fails EsIdCuentaSeguro and
                ' shows "unavailable".
                Dim idLicenciaDestino As String = If(idLicenciaLeido, ResolverIdClienteLicencia())
                If EsIdCuentaSeguro(idLicenciaDestino) Then
                    idLicenciaDestino = idLicenciaDestino.Trim().ToLowerInvariant()
                    texto = Localize("Cuenta: ar-" & idLicenciaDestino & " (licencia)",
                              "Account: ar-" & idLicenciaDestino & " (licence)",
                              "Konto: ar-" & idLicenciaDestino & " (Lizenz)",
                              "Compte : ar-" & idLicenciaDestino & " (licence)",
                              "Account: ar-" & idLicenciaDestino & " (licenza)",
                              "Conta: ar-" & idLicenciaDestino & " (licença)")
                    tooltip = texto
                    lblCuentaAr.BackColor = Color.FromArgb(232, 241, 250)
                    lblCuentaAr.ForeColor = Color.FromArgb(28, 75, 115)
                Else
                    texto = Localize("Cuenta: no disponible",
                              "Account: unavailable",
                              "Konto: nicht verfügbar",
                              "Compte : indisponible",
                              "Account: non disponibile",
                              "Conta: indisponível")
                    tooltip = texto
                    lblCuentaAr.BackColor = Color.FromArgb(255, 226, 226)
                    lblCuentaAr.ForeColor = Color.FromArgb(139, 28, 28)
                End If
        End Select

        lblCuentaAr.Text = texto
        ' Every tooltip ends with the click hint because clicking the label opens the token dialog
        ' through btnTokenAr_Click.
        tt.SetToolTip(lblCuentaAr, tooltip & Environment.NewLine &
                                   Localize("Haga clic para gestionar el token de cuenta AR.",
                                     "Click to manage the AR account token.",
                                     "Klicken Sie, um den AR-Kontotoken zu verwalten.",
                                     "Cliquez pour gérer le jeton de compte AR.",
                                     "Fare clic per gestire il token dell’account AR.",
                                     "Clique para gerir o token da conta AR."))
    End Sub

    ''' <summary>
    ''' Produces the bold status line of the token dialog. The four known states are handled
    ''' explicitly, and any other state reads as "no token".
    ''' </summary>
    Private Function TextoEstadoTokenDialogo(token As ResultadoTokenCuentaAR) As String
        Select Case token.Estado
            Case EstadoTokenCuentaAR.Valido
                Dim idToken As String = token.IdCliente.Trim().ToLowerInvariant()
                Return Localize("Cuenta actual del token: ar-" & idToken,
                         "Current token account: ar-" & idToken,
                         "Aktuelles Token-Konto: ar-" & idToken,
                         "Compte actuel du jeton : ar-" & idToken,
                         "Account corrente del token: ar-" & idToken,
                         "Conta atual do token: ar-" & idToken)
            Case EstadoTokenCuentaAR.Caducado
                Return Localize("Token actual: caducado",
                         "Current token: expired",
                         "Aktueller Token: abgelaufen",
                         "Jeton actuel : expiré",
                         "Token corrente: scaduto",
                         "Token atual: expirado")
            Case EstadoTokenCuentaAR.Invalido
                Return Localize("Token actual: no válido",
                         "Current token: invalid",
                         "Aktueller Token: ungültig",
                         "Jeton actuel : non valide",
                         "Token corrente: non valido",
                         "Token atual: não válido")
            Case EstadoTokenCuentaAR.ErrorLectura
                Return Localize("Token actual: no se puede leer",
                         "Current token: unreadable",
                         "Aktueller Token: nicht lesbar",
                         "Jeton actuel : illisible",
                         "Token corrente: illeggibile",
                         "Token atual: ilegível")
            Case Else
                Return Localize("Cuenta actual del token: ninguna",
                         "Current token account: none",
                         "Aktuelles Token-Konto: keines",
                         "Compte actuel du jeton : aucun",
                         "Account corrente del token: nessuno",
                         "Conta atual do token: nenhuma")
        End Select
    End Function

    ''' <summary>
    ''' The button and the account label share this handler. A click during an export is ignored, in
    ''' addition to EstablecerExportando disabling both controls.
    ''' </summary>
    Private Sub btnTokenAr_Click(sender As Object, e As EventArgs) Handles btnTokenAr.Click, lblCuentaAr.Click
        If _exportando Then
            Return
        End If

        MostrarDialogoTokenAR()
    End Sub

    ''' <summary>
    ''' Builds a modal dialog in code and shows the current token state. Save with text calls
    ''' TokenCuentaAR.Guardar, Save with a blank field calls TokenCuentaAR.Eliminar, and Cancel or
    ''' closing the window changes nothing. Each outcome is reported in a message box and the
    ''' account label is refreshed.
    ''' </summary>
    Private Sub MostrarDialogoTokenAR()
        Dim tokenActual As ResultadoTokenCuentaAR = TokenCuentaAR.LeerGuardado()
        Dim tokenNuevo As String = Nothing

        Using dialogo As New Form()
            dialogo.Text = Localize("Token de cuenta AR", "AR account token", "AR-Kontotoken", "Jeton de compte AR", "Token dell'account AR", "Token da conta AR")
            dialogo.FormBorderStyle = FormBorderStyle.FixedDialog
            dialogo.StartPosition = FormStartPosition.CenterParent
            dialogo.MinimizeBox = False
            dialogo.MaximizeBox = False
            dialogo.ShowInTaskbar = False
            dialogo.ClientSize = New Size(560, 232)
            dialogo.Font = Me.Font

            Dim lblIntro As New Label With {
                .Location = New Point(14, 12),
                .Size = New Size(532, 42),
                .Text = Localize("Pegue el token obtenido en el panel web, página Usuarios, para subir a la cuenta AR de su empresa.",
                          "Paste the token obtained from the web panel, Users page, to upload to your company's AR account.",
                          "Fügen Sie den Token aus dem Webpanel, Seite Benutzer, ein, um in das AR-Konto Ihres Unternehmens hochzuladen.",
                          "Collez le jeton obtenu dans le panneau Web, page Utilisateurs, pour téléverser vers le compte AR de votre entreprise.",
                          "Incollare il token ottenuto dal pannello Web, pagina Utenti, per caricare nell’account AR dell’azienda.",
                          "Cole o token obtido no painel Web, página Utilizadores, para carregar para a conta AR da sua empresa.")
            }

            Dim lblEstadoToken As New Label With {
                .Location = New Point(14, 57),
                .Size = New Size(532, 20),
                .Font = New Font(Me.Font, FontStyle.Bold),
                .Text = TextoEstadoTokenDialogo(tokenActual)
            }

            Dim txtToken As New TextBox With {
                .Location = New Point(14, 82),
                .Size = New Size(532, 23),
                .MaxLength = 8192,
                .UseSystemPasswordChar = True
            }

            Dim chkMostrar As New CheckBox With {
                .AutoSize = True,
                .Location = New Point(14, 112),
                .Text = Localize("Mostrar token", "Show token", "Token anzeigen", "Afficher le jeton", "Mostra token", "Mostrar token")
            }

            Dim lblAyuda As New Label With {
                .Location = New Point(14, 140),
                .Size = New Size(532, 38),
                .Text = Localize("Pegue un token nuevo. Deje el campo vacío para eliminar el token y volver a usar la licencia local.",
                          "Paste a new token. Leave the field empty to remove the token and use the local licence again.",
                          "Fügen Sie einen neuen Token ein. Lassen Sie das Feld leer, um den Token zu entfernen und wieder die lokale Lizenz zu verwenden.",
                          "Collez un nouveau jeton. Laissez le champ vide pour supprimer le jeton et réutiliser la licence locale.",
                          "Incollare un nuovo token. Lasciare il campo vuoto per rimuovere il token e usare nuovamente la licenza locale.",
                          "Cole um novo token. Deixe o campo vazio para remover o token e voltar a usar a licença local.")
            }

            Dim btnGuardar As New Button With {
                .Location = New Point(350, 190),
                .Size = New Size(94, 30),
                .Text = Localize("Guardar", "Save", "Speichern", "Enregistrer", "Salva", "Guardar")
            }

            Dim btnCancelar As New Button With {
                .Location = New Point(452, 190),
                .Size = New Size(94, 30),
                .Text = Localize("Cancelar", "Cancel", "Abbrechen", "Annuler", "Annulla", "Cancelar"),
                .DialogResult = DialogResult.Cancel
            }

            AddHandler chkMostrar.CheckedChanged, Sub()
                                                       txtToken.UseSystemPasswordChar = Not chkMostrar.Checked
                                                   End Sub
            ' The text is copied into tokenNuevo before the dialog closes, because the TextBox is
            ' disposed with the dialog at End Using and the value is used after that.
            AddHandler btnGuardar.Click, Sub()
                                             tokenNuevo = txtToken.Text
                                             dialogo.DialogResult = DialogResult.OK
                                             dialogo.Close()
                                         End Sub

            dialogo.Controls.AddRange(New Control() {lblIntro, lblEstadoToken, txtToken, chkMostrar, lblAyuda, btnGuardar, btnCancelar})
            ' Enter triggers Save and Escape triggers Cancel, and the cursor starts in the token
            ' field so a pasted token can be saved immediately.
            dialogo.AcceptButton = btnGuardar
            dialogo.CancelButton = btnCancelar
            dialogo.ActiveControl = txtToken

            ' Any result other than OK, such as Cancel or the title bar close button, leaves the
            ' stored token untouched. Returning inside the Using block still disposes the dialog.
            If dialogo.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
        End Using

        Dim detalle As String = String.Empty

        ' A whitespace-only entry counts as empty and removes the token, as the dialog's help text
        ' says.
        If String.IsNullOrWhiteSpace(tokenNuevo) Then
            ' detalle is passed to TokenCuentaAR, and its text, after OcultarFormatoInterno, is
            ' appended to the error message when the operation fails.
            If TokenCuentaAR.Eliminar(detalle) Then
                ActualizarCuentaDestino()
                MessageBox.Show(Me,
                                Localize("Token eliminado. Las próximas exportaciones usarán la licencia local.",
                                  "Token removed. Future exports will use the local licence.",
                                  "Token entfernt. Zukünftige Exporte verwenden die lokale Lizenz.",
                                  "Jeton supprimé. Les prochaines exportations utiliseront la licence locale.",
                                  "Token rimosso. Le prossime esportazioni useranno la licenza locale.",
                                  "Token removido. As próximas exportações usarão a licença local."),
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(Me,
                                Localize("No se pudo eliminar el token: ",
                                  "The token could not be removed: ",
                                  "Der Token konnte nicht entfernt werden: ",
                                  "Impossible de supprimer le jeton : ",
                                  "Non è stato possibile rimuovere il token: ",
                                  "Não foi possível remover o token: ") & OcultarFormatoInterno(detalle),
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Else
            If TokenCuentaAR.Guardar(tokenNuevo, detalle) Then
                ' The account ID in the confirmation is read back from the stored token rather
                ' than parsed from the pasted text, so the message shows what TokenCuentaAR
                ' actually saved.
                Dim idTokenGuardado As String = LicenciaDeTokenAR().Trim().ToLowerInvariant()
                ActualizarCuentaDestino()
                MessageBox.Show(Me,
                                Localize("Token guardado. Se subirá a ar-" & idTokenGuardado,
                                  "Token saved. Uploads will go to ar-" & idTokenGuardado,
                                  "Token gespeichert. Uploads erfolgen in ar-" & idTokenGuardado,
                                  "Jeton enregistré. Les téléversements iront vers ar-" & idTokenGuardado,
                                  "Token salvato. I caricamenti verranno inviati a ar-" & idTokenGuardado,
                                  "Token guardado. Os carregamentos serão enviados para ar-" & idTokenGuardado),
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(Me,
                                Localize("No se pudo guardar el token: ",
                                  "The token could not be saved: ",
                                  "Der Token konnte nicht gespeichert werden: ",
                                  "Impossible d’enregistrer le jeton : ",
                                  "Non è stato possibile salvare il token: ",
                                  "Não foi possível guardar o token: ") & OcultarFormatoInterno(detalle),
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
        ' This final refresh runs on every path that gets past the dialog, failures included, so
        ' the label always matches the stored token state.
        ActualizarCuentaDestino()
    End Sub

#End Region

#Region "Gestión de eventos del exportador"

    ''' <summary>
    ''' Can be raised off the UI thread. In that case it re-posts itself with BeginInvoke, which
    ''' does not block the exporter, and returns. A failed BeginInvoke is swallowed, and calls after
    ''' the form is disposed are ignored.
    ''' </summary>
    Private Sub Exportador_Progreso(porcentaje As Integer, texto As String)
        If IsDisposed OrElse Disposing Then
            Return
        End If

        If InvokeRequired Then
            Try
                BeginInvoke(New Action(Of Integer, String)(AddressOf Exportador_Progreso), porcentaje, texto)
            Catch
            End Try
            Return
        End If

        Dim descripcion As String = OcultarFormatoInterno(TraducirMensajeMotor(texto))
        ' The percentage goes through Limitar with the bar's Minimum and Maximum before
        ' assignment, because setting ProgressBar.Value outside that range throws
        ' ArgumentOutOfRangeException.
        porcentaje = Limitar(porcentaje, barraProgreso.Minimum, barraProgreso.Maximum)
        barraProgreso.Value = porcentaje
        ' With no description the status shows just the number, for example "45%". Only non-empty
        ' descriptions are written to the console, so percentage-only updates do not fill the log.
        lblEstado.Text = If(String.IsNullOrWhiteSpace(descripcion), porcentaje.ToString() & "%", descripcion)
        If Not String.IsNullOrWhiteSpace(descripcion) Then
            AgregarConsola(descripcion)
        End If
    End Sub

    ''' <summary>
    ''' Touches no controls, so unlike Exportador_Progreso it does not need to marshal to the UI
    ''' thread.
    ''' </summary>
    Private Sub Exportador_Terminado(resultado As ResultadoExportAR)
        _resultadoEvento = resultado
    End Sub

#End Region

#Region "Resultado e interfaz visual"

    ''' <summary>
    ''' A Nothing result only updates the status and the log. Every non-blank engine error is logged
    ''' whether or not the export succeeded. On failure an error box is shown and the method returns
    ''' before the link and QR are touched. On success the bar is filled and the link, QR and
    ''' buttons are set.
    ''' </summary>
    Private Sub MostrarResultado(resultado As ResultadoExportAR)
        If resultado Is Nothing Then
            lblEstado.Text = Localize("Sin resultado", "No result", "Kein Ergebnis", "Aucun résultat", "Nessun risultato", "Sem resultado")
            AgregarConsola(Localize("El motor no devolvió ningún resultado.",
                             "The engine returned no result.",
                             "Die Engine hat kein Ergebnis zurückgegeben.",
                             "Le moteur n’a renvoyé aucun résultat.",
                             "Il motore non ha restituito alcun risultato.",
                             "O motor não devolveu nenhum resultado."))
            Return
        End If

        If resultado.Errores IsNot Nothing Then
            For Each errorMotor As String In resultado.Errores
                If Not String.IsNullOrWhiteSpace(errorMotor) Then
                    AgregarConsola(Localize("Error: ",
                                     "Error: ",
                                     "Fehler: ",
                                     "Erreur : ",
                                     "Errore: ",
                                     "Erro: ") & TraducirMensajeMotor(errorMotor))
                End If
            Next
        End If

        If Not resultado.Ok Then
            lblEstado.Text = Localize("Exportación no completada",
                               "Export not completed",
                               "Export nicht abgeschlossen",
                               "Exportation non terminée",
                               "Esportazione non completata",
                               "Exportação não concluída")
            ' When the engine gives no message, the box points the user to the log instead.
            Dim mensajeError As String = If(String.IsNullOrWhiteSpace(resultado.Mensaje),
                                            Localize("Revise la consola para ver los detalles.",
                                              "Check the log for details.",
                                              "Details finden Sie im Protokoll.",
                                              "Consultez le journal pour plus de détails.",
                                              "Consultare il registro per i dettagli.",
                                              "Consulte o registo para ver os detalhes."),
                                            OcultarFormatoInterno(TraducirMensajeMotor(resultado.Mensaje)))
            MessageBox.Show(Me, mensajeError, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        barraProgreso.Value = barraProgreso.Maximum
        lblEstado.Text = Localize("Completado", "Completed", "Abgeschlossen", "Terminé", "Completato", "Concluído")
        AgregarConsola(Localize("Exportación completada correctamente.",
                         "Export completed successfully.",
                         "Export erfolgreich abgeschlossen.",
                         "Exportation terminée avec succès.",
                         "Esportazione completata correttamente.",
                         "Exportação concluída com êxito."))

        ' _urlResultado keeps the raw URL while the label shows the filtered text. The single link
        ' covers the whole visible text but carries the raw URL as its data, so opening and
        ' copying use the original address.
        _urlResultado = (If(resultado.UrlModelo, String.Empty)).Trim()
        Dim urlVisible As String = OcultarFormatoInterno(_urlResultado)
        lblUrl.Text = urlVisible
        lblUrl.Links.Clear()
        If Not String.IsNullOrWhiteSpace(_urlResultado) AndAlso urlVisible.Length > 0 Then
            lblUrl.Links.Add(0, urlVisible.Length, _urlResultado)
        End If

        ' Called even when the result has no QR path, which clears any image left over from a
        ' previous export.
        CargarImagenQr(resultado.RutaQrPng)
        ActualizarBotonesResultado()
    End Sub

    ''' <summary>
    ''' Disposes the previous image, then loads the new one if the file exists. The file is opened
    ''' with FileShare.ReadWrite so it can be read while another process holds it open. The image is
    ''' copied into a new Bitmap because an image from Image.FromStream needs its stream to stay
    ''' open; the copy lets both Using blocks close the file at once. Load failures are logged to
    ''' the console instead of being thrown.
    ''' </summary>
    Private Sub CargarImagenQr(ruta As String)
        If picQr.Image IsNot Nothing Then
            Dim antigua As Image = picQr.Image
            ' The image is detached from the PictureBox before it is disposed, so the control
            ' never paints a disposed image.
            picQr.Image = Nothing
            antigua.Dispose()
        End If

        If String.IsNullOrWhiteSpace(ruta) OrElse Not File.Exists(ruta) Then
            Return
        End If

        Try
            Using stream As New FileStream(ruta, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using original As Image = Image.FromStream(stream)
                    picQr.Image = New Bitmap(original)
                End Using
            End Using
        Catch ex As Exception
            AgregarConsola(Localize("No se pudo mostrar el QR: ",
                             "The QR could not be displayed: ",
                             "Der QR-Code konnte nicht angezeigt werden: ",
                             "Impossible d’afficher le QR : ",
                             "Impossibile visualizzare il QR: ",
                             "Não foi possível mostrar o QR: ") & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the result area to its empty state, which disables the copy, open, link and QR
    ''' controls through ActualizarBotonesResultado.
    ''' </summary>
    Private Sub LimpiarResultado()
        _urlResultado = String.Empty
        lblUrl.Text = String.Empty
        lblUrl.Links.Clear()
        If picQr.Image IsNot Nothing Then
            Dim antigua As Image = picQr.Image
            picQr.Image = Nothing
            antigua.Dispose()
        End If
        ActualizarBotonesResultado()
    End Sub

    Private Sub ActualizarBotonesResultado()
        ' The result controls are enabled only when a URL exists and no export is running.
        Dim activo As Boolean = Not String.IsNullOrWhiteSpace(_urlResultado) AndAlso Not _exportando
        btnCopiar.Enabled = activo
        btnAbrir.Enabled = activo
        lblUrl.Enabled = activo
        picQr.Enabled = activo
    End Sub

    ''' <summary>
    ''' First removes a ".glb" extension that ends at a word boundary, then replaces any remaining
    ''' "glb", in any case, with "3D". For example, "modelo.glb listo" becomes "modelo listo", and
    ''' "Generando GLB" becomes "Generando 3D".
    ''' </summary>
    Private Shared Function OcultarFormatoInterno(texto As String) As String
        Dim visible As String = If(texto, String.Empty)
        visible = Regex.Replace(
            visible,
            "\.glb\b",
            String.Empty,
            RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        Return Regex.Replace(
            visible,
            "glb",
            "3D",
            RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    End Function

    ''' <summary>
    ''' Every entry is filtered through OcultarFormatoInterno, and blank entries are skipped. A
    ''' newline is added only between entries, so the log never starts with an empty line. Each line
    ''' is stamped with the local time and the view scrolls to the end.
    ''' </summary>
    Private Sub AgregarConsola(texto As String)
        texto = OcultarFormatoInterno(texto)
        If String.IsNullOrWhiteSpace(texto) Then
            Return
        End If
        If txtConsola.TextLength > 0 Then
            txtConsola.AppendText(Environment.NewLine)
        End If
        txtConsola.AppendText(String.Format("[{0:HH:mm:ss}] {1}", DateTime.Now, texto.Trim()))
        txtConsola.SelectionStart = txtConsola.TextLength
        txtConsola.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' _exportando is set first because ActualizarBotonesResultado, called at the end, reads it.
    ''' The language combo stays disabled whenever _idiomaDesdeAddin is set, and Export is enabled
    ''' only when a model is loaded.
    ''' </summary>
    Private Sub EstablecerExportando(valor As Boolean)
        _exportando = valor
        grpModelo.Enabled = Not valor
        grpOpciones.Enabled = Not valor
        cmbIdioma.Enabled = Not valor AndAlso Not _idiomaDesdeAddin
        btnTokenAr.Enabled = Not valor
        lblCuentaAr.Enabled = Not valor
        btnExportar.Enabled = Not valor AndAlso _modeloActivo IsNot Nothing
        btnCerrar.Enabled = Not valor
        ActualizarEstadoOpcionesQr()
        ActualizarBotonesResultado()
    End Sub

    ''' <summary>
    ''' Does nothing when there is no URL. Clipboard.SetText can throw, for example when another
    ''' process holds the clipboard, and that case is reported in a warning box instead of escaping
    ''' the handler.
    ''' </summary>
    Private Sub btnCopiar_Click(sender As Object, e As EventArgs) Handles btnCopiar.Click
        If String.IsNullOrWhiteSpace(_urlResultado) Then
            Return
        End If
        Try
            Clipboard.SetText(_urlResultado)
            AgregarConsola(Localize("Enlace copiado al portapapeles.",
                             "Link copied to the clipboard.",
                             "Link in die Zwischenablage kopiert.",
                             "Lien copié dans le presse-papiers.",
                             "Collegamento copiato negli appunti.",
                             "Link copiado para a área de transferência."))
        Catch ex As Exception
            MessageBox.Show(Me, Localize("No se pudo copiar el enlace al portapapeles.",
                                  "The link could not be copied to the clipboard.",
                                  "Der Link konnte nicht in die Zwischenablage kopiert werden.",
                                  "Impossible de copier le lien dans le presse-papiers.",
                                  "Impossibile copiare il collegamento negli appunti.",
                                  "Não foi possível copiar o link para a área de transferência.") &
                                Environment.NewLine & OcultarFormatoInterno(ex.Message),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' The open button, the link label and the QR picture all open the result through
    ''' AbrirUrlResultado.
    ''' </summary>
    Private Sub btnAbrir_Click(sender As Object, e As EventArgs) Handles btnAbrir.Click
        AbrirUrlResultado()
    End Sub

    Private Sub lblUrl_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblUrl.LinkClicked
        AbrirUrlResultado()
    End Sub

    Private Sub picQr_Click(sender As Object, e As EventArgs) Handles picQr.Click
        AbrirUrlResultado()
    End Sub

#End Region

End Class
