' Handles closing the export form and running the AR export of the active model, and opens the
' result link afterwards. The export click checks its inputs in order: the active model, then the
' stored account token, then the client identifier, then the API key. It then resets the output,
' builds the options and runs ExportadorAR.Exportar on a pool thread, with progress and finish
' handlers attached. The _exportando flag is shared state: while it is set, further export clicks
' are ignored and closing is refused. AbrirUrlResultado opens the stored result URL only if it is
' an absolute http or https address.
Partial Public Class F_ExportAR
    Inherits Form

    ' Ultima URL persistente devuelta por AR.

    Private Sub AbrirUrlResultado()

        ' When no URL is stored it returns silently without showing any message.
        If String.IsNullOrWhiteSpace(_urlResultado) Then
            Exit Sub
        End If

        Dim enlace As Uri = Nothing

        If Not Uri.TryCreate(_urlResultado, UriKind.Absolute, enlace) OrElse
           Not (enlace.Scheme = Uri.UriSchemeHttp OrElse enlace.Scheme = Uri.UriSchemeHttps) Then
            MessageBox.Show(Me,
                            Localize("El enlace generado no es válido.",
                              "The generated link is not valid.",
                              "Der erzeugte Link ist ungültig.",
                              "Le lien généré n’est pas valide.",
                              "Il collegamento generato non è valido.",
                              "O link gerado não é válido."),
                            Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            ' UseShellExecute must be True so the URL goes to the default browser; on .NET Core
            ' and later it defaults to False, and starting a bare URL would then fail.
            Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(enlace.AbsoluteUri) With {.UseShellExecute = True})
        Catch ex As Exception
            ' A launch failure is reported, not rethrown; the exception text passes through
            ' OcultarFormatoInterno before it is shown.
            MessageBox.Show(Me,
                            Localize("No se pudo abrir el navegador.",
                              "The browser could not be opened.",
                              "Der Browser konnte nicht geöffnet werden.",
                              "Impossible d’ouvrir le navigateur.",
                              "Impossibile aprire il browser.",
                              "Não foi possível abrir o navegador.") & Environment.NewLine & OcultarFormatoInterno(ex.Message),
                            Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub



    Private Sub btnCerrar_Click(sender As Object, e As EventArgs) Handles btnCerrar.Click
        ' Close raises FormClosing below, so this button cannot close the form while an export is
        ' running.
        Me.Close()
    End Sub

    Private Sub F_ExportAR_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The flag is set by EstablecerExportando around the export, so the form stays open while
        ' the exporter it was handed is still working.
        If _exportando Then
            e.Cancel = True
            MessageBox.Show(Me,
                            Localize("Espere a que termine la exportación antes de cerrar.",
                              "Wait for the export to finish before closing.",
                              "Warten Sie vor dem Schließen, bis der Export abgeschlossen ist.",
                              "Attendez la fin de l’exportation avant de fermer.",
                              "Attendere il completamento dell’esportazione prima di chiudere.",
                              "Aguarde que a exportação termine antes de fechar."),
                            Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' Preferences are saved only when the close actually goes ahead.
            GuardarPreferencias()
        End If
    End Sub

    ''' <summary>
    ''' As an Async Sub event handler, its code after the Await resumes on the UI thread, so the
    ''' result and error handling below can touch the controls.
    ''' </summary>
    Private Async Sub btnExportar_Click(sender As Object, e As EventArgs) Handles btnExportar.Click

        ' A click that arrives while an export is running returns at once.
        If _exportando Then
            Exit Sub
        End If

        ' If the first call returns False, it is called again with True and the export stops
        ' regardless of that outcome; the user must click again.
        If Not CargarModeloActivo(False) Then
            CargarModeloActivo(True)
            Exit Sub
        End If

        Dim tokenCuenta As ResultadoTokenCuentaAR = TokenCuentaAR.LeerGuardado()
        ' Only the Ausente and Valido token states allow export; any other state refreshes the
        ' account display and shows the reason.
        If tokenCuenta.Estado <> EstadoTokenCuentaAR.Ausente AndAlso tokenCuenta.Estado <> EstadoTokenCuentaAR.Valido Then
            ActualizarCuentaDestino(tokenCuenta, Nothing)
            MessageBox.Show(Me,
                            MensajeTokenNoUtilizable(tokenCuenta.Estado),
                            Localize("Token de cuenta AR", "AR account token", "AR-Kontotoken", "Jeton de compte AR", "Token dell'account AR", "Token da conta AR"),
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The token's client ID is used only when the token is Valido and the ID is not blank. For
        ' example, an Ausente token gives an empty idClienteToken, so the ID comes from
        ' ResolverIdClienteLicencia; the token ID is also passed separately to CrearOpciones.
        Dim idClienteToken As String = If(tokenCuenta.Estado = EstadoTokenCuentaAR.Valido, tokenCuenta.IdCliente, String.Empty)
        Dim idCliente As String = If(Not String.IsNullOrWhiteSpace(idClienteToken), idClienteToken, ResolverIdClienteLicencia())
        ' The account display is updated before the blank check, so it also reflects a missing ID.
        ActualizarCuentaDestino(tokenCuenta, idCliente)

        If String.IsNullOrWhiteSpace(idCliente) Then
            MessageBox.Show(Me,
                            Localize("No se encontró el identificador de cliente. Revise la licencia o configure DALRELIO_AR_CLIENT_ID / ArClientId.",
                              "The client identifier was not found. Check the licence or configure DALRELIO_AR_CLIENT_ID / ArClientId.",
                              "Die Kundenkennung wurde nicht gefunden. Prüfen Sie die Lizenz oder konfigurieren Sie DALRELIO_AR_CLIENT_ID / ArClientId.",
                              "L’identifiant client est introuvable. Vérifiez la licence ou configurez DALRELIO_AR_CLIENT_ID / ArClientId.",
                              "L’identificatore cliente non è stato trovato. Verificare la licenza o configurare DALRELIO_AR_CLIENT_ID / ArClientId.",
                              "O identificador do cliente não foi encontrado. Verifique a licença ou configure DALRELIO_AR_CLIENT_ID / ArClientId."),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Dim apiKey As String = ResolverApiKey()
        If String.IsNullOrWhiteSpace(apiKey) Then
            MessageBox.Show(Me,
                            Localize("No se encontró la clave de la API AR. Configure DALRELIO_AR_API_KEY o ArApiKey.",
                              "The AR API key was not found. Configure DALRELIO_AR_API_KEY or ArApiKey.",
                              "Der AR-API-Schlüssel wurde nicht gefunden. Konfigurieren Sie DALRELIO_AR_API_KEY oder ArApiKey.",
                              "La clé de l’API AR est introuvable. Configurez DALRELIO_AR_API_KEY ou ArApiKey.",
                              "La chiave API AR non è stata trovata. Configurare DALRELIO_AR_API_KEY o ArApiKey.",
                              "A chave da API AR não foi encontrada. Configure DALRELIO_AR_API_KEY ou ArApiKey."),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Preferences are saved before the export starts, so the chosen settings persist even if
        ' it fails.
        GuardarPreferencias()
        LimpiarResultado()
        txtConsola.Clear()
        barraProgreso.Value = 0
        lblEstado.Text = Localize("Iniciando…", "Starting…", "Wird gestartet…", "Démarrage…", "Avvio…", "A iniciar…")
        AgregarConsola(Localize("Preparando la exportación del modelo activo.",
                         "Preparing the active model export.",
                         "Export des aktiven Modells wird vorbereitet.",
                         "Préparation de l’exportation du modèle actif.",
                         "Preparazione dell’esportazione del modello attivo.",
                         "A preparar a exportação do modelo ativo."))
        Dim opciones As OpcionesExportAR = CrearOpciones(idCliente, apiKey, idClienteToken)

        Dim exportador As ExportadorAR = Nothing
        Dim resultado As ResultadoExportAR = Nothing
        ' Cleared so a value left by an earlier run cannot be picked up by the fallback below.
        _resultadoEvento = Nothing

        ' Set before the Try so the Finally always clears it, even when the constructor throws.
        EstablecerExportando(True)

        Try
            ' Toda la exportación pesada se ejecuta fuera del hilo de SolidWorks.
            exportador = New ExportadorAR(_swApp, _modeloActivo, opciones, Me)

            ' Handlers are attached before Exportar starts, so no event it raises is missed.
            AddHandler exportador.Progreso, AddressOf Exportador_Progreso
            AddHandler exportador.Terminado, AddressOf Exportador_Terminado

            ' Task.Run moves Exportar off the UI thread; any exception it throws surfaces at this
            ' Await and lands in the Catch.
            resultado = Await Task.Run(Function() exportador.Exportar())

            ' A Nothing return falls back to _resultadoEvento, which may itself still be Nothing
            ' when it reaches MostrarResultado.
            If resultado Is Nothing Then
                resultado = _resultadoEvento
            End If

            MostrarResultado(resultado)
        Catch ex As Exception
            Dim detalle As String = OcultarFormatoInterno(ex.Message)
            AgregarConsola(Localize("Error: ", "Error: ", "Fehler: ", "Erreur : ", "Errore: ", "Erro: ") & detalle)
            lblEstado.Text = Localize("Error", "Error", "Fehler", "Erreur", "Errore", "Erro")
            MessageBox.Show(Me,
                            Localize("No se pudo completar la exportación.",
                              "The export could not be completed.",
                              "Der Export konnte nicht abgeschlossen werden.",
                              "L’exportation n’a pas pu être terminée.",
                              "Impossibile completare l’esportazione.",
                              "Não foi possível concluir a exportação.") & Environment.NewLine & detalle,
                            Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' exportador is still Nothing if its constructor threw. Detaching the handlers stops
            ' the exporter from keeping references to this form.
            If exportador IsNot Nothing Then
                RemoveHandler exportador.Progreso, AddressOf Exportador_Progreso
                RemoveHandler exportador.Terminado, AddressOf Exportador_Terminado
            End If
            ' Clearing the flag lets the form close and lets a new export start.
            EstablecerExportando(False)
        End Try
    End Sub

End Class
