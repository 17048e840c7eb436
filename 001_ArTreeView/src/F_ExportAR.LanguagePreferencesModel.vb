' Manages the export form's language, its saved preferences, its window fit and its link to the
' active SOLIDWORKS model. On load the window is clamped to the monitor's working area, and once
' shown the active document is read and checked before export is allowed. AplicarIdioma rebuilds
' every caption, combo list and tooltip through Localize while keeping the current combo
' selections, or reading them from My.Settings when none exist. CargarPreferencias and
' GuardarPreferencias move the option controls to and from My.Settings, clamping every value into
' range. ActualizarEstadoOpcionesQr keeps the QR controls enabled only when the PDF and QR options
' that they depend on are both active.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Partial Public Class F_ExportAR
    Inherits Form

    ''' <summary>
    ''' Swaps a leading Spanish prefix for its translation and keeps the rest of the text as it is.
    ''' For example, a texto of prefijoEs followed by " 3/5" becomes the localized prefix followed
    ''' by " 3/5". The comparison is ordinal and case-sensitive. Text that does not start with
    ''' prefijoEs returns Nothing rather than the original text, so callers must test for Nothing.
    ''' </summary>
    Private Function TraducirPrefijoMotor(texto As String,
                                      prefijoEs As String,
                                      prefijoEn As String,
                                      prefijoDe As String,
                                      prefijoFr As String,
                                      prefijoIt As String,
                                      prefijoPt As String) As String
        ' Only the Spanish prefix is checked, so text that is already in another language is never
        ' matched.
        If texto.StartsWith(prefijoEs, StringComparison.Ordinal) Then
            Return Localize(prefijoEs, prefijoEn, prefijoDe, prefijoFr, prefijoIt, prefijoPt) &
                   texto.Substring(prefijoEs.Length)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Reduces any language value to one of ES, EN, DE, FR, IT or PT, and falls back to EN for
    ''' null, empty or unknown input. For example, " es-ES " becomes "ES-ES" and then "ES", "pt_BR"
    ''' becomes "PT", and "ru" becomes "EN".
    ''' </summary>
    Private Shared Function NormalizarIdioma(valor As String) As String
        Dim idioma = (If(valor, String.Empty)).Trim().ToUpperInvariant()
        ' Acepta códigos con región (es-ES, es_ES) y conserva solo el idioma.
        If idioma.Contains("-") Then idioma = idioma.Split("-"c)(0)
        ' The hyphen split runs first, so a mixed value such as "fr-CA_x" still reduces to "FR".
        If idioma.Contains("_") Then idioma = idioma.Split("_"c)(0)
        Return If(idioma = "ES" OrElse idioma = "EN" OrElse idioma = "DE" OrElse
                  idioma = "FR" OrElse idioma = "IT" OrElse idioma = "PT",
                  idioma, "EN")
    End Function

    ''' <summary>
    ''' Rebuilds all user-visible text in the current language. It can run while an export is in
    ''' progress, and it leaves the status text alone during that time. Clearing a combo's Items
    ''' resets its SelectedIndex to -1, which is why the indexes are captured before the lists are
    ''' rebuilt.
    ''' </summary>
    Private Sub AplicarIdioma()
        ' Conservar las selecciones antes de recomponer los combos.
        Dim modoGlb = cboModoGlb.SelectedIndex
        Dim orientacion = cboOrientacion.SelectedIndex
        Dim qrPosicion = cboQrPosicion.SelectedIndex

        ' A negative index means the combo has no items yet, as on the first call. The saved
        ' setting is used in that case, clamped to 0–2, or 0 if reading the setting throws.
        If modoGlb < 0 Then
            modoGlb = LeerEnteroSetting(Function() My.Settings.ExportAR_ModoGlb, 0, 0, 2)
        End If
        If orientacion < 0 Then
            orientacion = LeerEnteroSetting(Function() My.Settings.ExportAR_Orientacion, 0, 0, 1)
        End If
        If qrPosicion < 0 Then
            ' The QR position setting is stored 1-based (1–5) but the combo is 0-based. A readable
            ' value of 5 gives index 4, and a failed read uses the default 4, which gives index 3,
            ' the bottom-right entry.
            qrPosicion = LeerEnteroSetting(Function() My.Settings.ExportAR_QrPosicion, 4, 1, 5) - 1
        End If

        Text = Localize("Exportar a realidad aumentada", "Export to augmented reality", "In Augmented Reality exportieren", "Exporter en réalité augmentée", "Esporta in realtà aumentata", "Exportar para realidade aumentada")
        lblMarca.Text = "AR"
        lblTitulo.Text = Localize("EXPORTAR A REALIDAD AUMENTADA", "EXPORT TO AUGMENTED REALITY", "IN AUGMENTED REALITY EXPORTIEREN", "EXPORTER EN RÉALITÉ AUGMENTÉE", "ESPORTA IN REALTÀ AUMENTATA", "EXPORTAR PARA REALIDADE AUMENTADA")

        grpModelo.Text = Localize("Modelo activo", "Active model", "Aktives Modell", "Modèle actif", "Modello attivo", "Modelo ativo")
        lblModeloEtiqueta.Text = Localize("Modelo:", "Model:", "Modell:", "Modèle :", "Modello:", "Modelo:")
        lblConfiguracionEtiqueta.Text = Localize("Configuración:", "Configuration:", "Konfiguration:", "Configuration :", "Configurazione:", "Configuração:")
        btnRecargar.Text = "↻"
        btnTokenAr.Text = Localize("Token AR…", "AR token…", "AR-Token…", "Jeton AR…", "Token AR…", "Token AR…")

        grpOpciones.Text = Localize("Opciones", "Options", "Optionen", "Options", "Opzioni", "Opções")
        lblModoGlb.Text = Localize("Modo de exportación:", "Export mode:", "Exportmodus:", "Mode d’exportation :", "Modalità di esportazione:", "Modo de exportação:")
        lblOrientacion.Text = Localize("Orientación:", "Orientation:", "Ausrichtung:", "Orientation :", "Orientamento:", "Orientação:")
        chkSubensamblajes.Text = Localize("Exportar subensamblajes individualmente", "Export subassemblies individually", "Unterbaugruppen einzeln exportieren", "Exporter les sous-assemblages individuellement", "Esporta i sottoassiemi singolarmente", "Exportar submontagens individualmente")
        chkGenerarPdf.Text = Localize("PDF del plano y planos por componente", "Drawing PDF and component drawings", "Zeichnungs-PDF und PDFs pro Komponente", "PDF du plan et plans par composant", "PDF della tavola e PDF per componente", "PDF do desenho e PDFs por componente")
        chkQrEnPlano.Text = Localize("Insertar QR en el PDF", "Insert QR into the PDF", "QR-Code ins PDF einfügen", "Insérer le QR dans le PDF", "Inserisci il QR nel PDF", "Inserir QR no PDF")
        lblQrPosicion.Text = Localize("Posición:", "Position:", "Position:", "Position :", "Posizione:", "Posição:")
        lblQrTam.Text = Localize("Tamaño:", "Size:", "Größe:", "Taille :", "Dimensione:", "Tamanho:")
        lblQrMargen.Text = Localize("Margen:", "Margin:", "Rand:", "Marge :", "Margine:", "Margem:")
        lblQrX.Text = "X:"
        lblQrY.Text = "Y:"
        lblQrTamUnidad.Text = "mm"
        lblQrMargenUnidad.Text = "mm"
        lblQrCoordenadasUnidad.Text = "mm"

        ' BeginUpdate and EndUpdate stop the list from repainting while its items are cleared and
        ' refilled.
        cboModoGlb.BeginUpdate()
        cboModoGlb.Items.Clear()
        ' The item order matches the saved ModoGlb value: 0 is assembled, 1 is static exploded, 2
        ' is exploded animation.
        cboModoGlb.Items.AddRange({
            Localize("Montado", "Assembled", "Montiert", "Assemblé", "Assemblato", "Montado"),
            Localize("Explosionado estático", "Static exploded", "Statisch explodiert", "Éclaté statique", "Esploso statico", "Explodido estático"),
            Localize("Animación explosionada", "Exploded animation", "Explosionsanimation", "Animation éclatée", "Animazione esplosa", "Animação explodida")})
        ' The index is clamped again because a value kept from an earlier list could fall outside
        ' the new list's range.
        cboModoGlb.SelectedIndex = Limitar(modoGlb, 0, 2)
        cboModoGlb.EndUpdate()

        cboOrientacion.BeginUpdate()
        cboOrientacion.Items.Clear()
        ' Index 0 is floor and index 1 is wall, which matches the 0–1 range used when the
        ' orientation setting is read and saved.
        cboOrientacion.Items.AddRange({
            Localize("Suelo", "Floor", "Boden", "Sol", "Pavimento", "Piso"),
            Localize("Pared", "Wall", "Wand", "Mur", "Parete", "Parede")})
        cboOrientacion.SelectedIndex = Limitar(orientacion, 0, 1)
        cboOrientacion.EndUpdate()

        cboQrPosicion.BeginUpdate()
        cboQrPosicion.Items.Clear()
        ' The fifth entry, index 4, is the custom position. ActualizarEstadoOpcionesQr tests for
        ' that index to enable the X and Y fields, so the order of these entries must not change.
        cboQrPosicion.Items.AddRange({
            Localize("Superior izquierda", "Top left", "Oben links", "En haut à gauche", "In alto a sinistra", "Superior esquerda"),
            Localize("Superior derecha", "Top right", "Oben rechts", "En haut à droite", "In alto a destra", "Superior direita"),
            Localize("Inferior izquierda", "Bottom left", "Unten links", "En bas à gauche", "In basso a sinistra", "Inferior esquerda"),
            Localize("Inferior derecha", "Bottom right", "Unten rechts", "En bas à droite", "In basso a destra", "Inferior direita"),
            Localize("Personalizada (X, Y)", "Custom (X, Y)", "Benutzerdefiniert (X, Y)", "Personnalisée (X, Y)", "Personalizzata (X, Y)", "Personalizada (X, Y)")})
        ' Setting the index raises cboQrPosicion's SelectedIndexChanged, which runs
        ' ActualizarEstadoOpcionesQr again.
        cboQrPosicion.SelectedIndex = Limitar(qrPosicion, 0, 4)
        cboQrPosicion.EndUpdate()

        grpProgreso.Text = Localize("Progreso", "Progress", "Fortschritt", "Progression", "Avanzamento", "Progresso")
        ' During an export the status label shows progress, so it is only reset to the ready text
        ' when no export is running.
        If Not _exportando Then lblEstado.Text = Localize("Preparado", "Ready", "Bereit", "Prêt", "Pronto", "Pronto")

        grpResultado.Text = Localize("Resultado", "Result", "Ergebnis", "Résultat", "Risultato", "Resultado")
        btnCopiar.Text = Localize("Copiar", "Copy", "Kopieren", "Copier", "Copia", "Copiar")
        btnAbrir.Text = Localize("Abrir", "Open", "Öffnen", "Ouvrir", "Apri", "Abrir")

        btnExportar.Text = Localize("EXPORTAR", "EXPORT", "EXPORTIEREN", "EXPORTER", "ESPORTA", "EXPORTAR")
        btnCerrar.Text = Localize("Cerrar", "Close", "Schließen", "Fermer", "Chiudi", "Fechar")

        ' When the language comes from the add-in, the language selector cannot be changed from
        ' this form, and this text explains that to the user.
        If _idiomaDesdeAddin Then
            tt.SetToolTip(cmbIdioma, Localize("Idioma definido por la configuración de DALRELIO", "Language set by DALRELIO settings", "Sprache durch die DALRELIO-Einstellungen festgelegt", "Langue définie par les paramètres DALRELIO", "Lingua definita dalle impostazioni di DALRELIO", "Idioma definido pelas configurações do DALRELIO"))
        Else
            tt.SetToolTip(cmbIdioma, Localize("Cambiar el idioma del formulario", "Change the form language", "Formularsprache ändern", "Changer la langue du formulaire", "Cambia la lingua del modulo", "Alterar o idioma do formulário"))
        End If
        tt.SetToolTip(btnRecargar, Localize("Volver a leer el documento activo de SOLIDWORKS", "Reload the active SOLIDWORKS document", "Aktives SOLIDWORKS-Dokument neu einlesen", "Relire le document SOLIDWORKS actif", "Rileggi il documento SOLIDWORKS attivo", "Recarregar o documento SOLIDWORKS ativo"))
        tt.SetToolTip(btnTokenAr, Localize("Sube los modelos a la cuenta AR de tu empresa (token del panel web, página Usuarios)", "Uploads models to your company's AR account (token from the web panel, Users page)", "Lädt Modelle in das AR-Konto Ihres Unternehmens hoch (Token aus dem Webpanel, Seite Benutzer)", "Téléverse les modèles vers le compte AR de votre entreprise (jeton du panneau Web, page Utilisateurs)", "Carica i modelli nell’account AR della tua azienda (token dal pannello Web, pagina Utenti)", "Carrega os modelos para a conta AR da sua empresa (token do painel Web, página Utilizadores)"))
        tt.SetToolTip(cboModoGlb, Localize("Elige si el modelo principal se exporta montado, explosionado o con animación", "Choose whether the main model is assembled, exploded or animated", "Legt fest, ob das Hauptmodell montiert, explodiert oder animiert exportiert wird", "Choisissez si le modèle principal est exporté assemblé, éclaté ou animé", "Scegli se esportare il modello principale assemblato, esploso o animato", "Escolha se o modelo principal será exportado montado, explodido ou animado"))
        tt.SetToolTip(cboOrientacion, Localize("Define si el modelo AR se coloca inicialmente sobre el suelo o una pared", "Sets whether the AR model is initially placed on a floor or a wall", "Legt fest, ob das AR-Modell zunächst auf dem Boden oder an einer Wand platziert wird", "Définit si le modèle AR est placé initialement sur le sol ou sur un mur", "Definisce se il modello AR viene posizionato inizialmente sul pavimento o su una parete", "Define se o modelo AR será colocado inicialmente no piso ou numa parede"))
        tt.SetToolTip(chkSubensamblajes, Localize("Un modelo 3D por subensamblaje con su vista explosionada (ayuda al montaje)", "One 3D model per subassembly with its exploded view (helps assembly)", "Ein 3D-Modell pro Unterbaugruppe mit Explosionsansicht (hilft bei der Montage)", "Un modèle 3D par sous-assemblage avec sa vue éclatée (aide au montage)", "Un modello 3D per sottoassieme con la relativa vista esplosa (aiuta il montaggio)", "Um modelo 3D por submontagem com a respetiva vista explodida (ajuda na montagem)"))
        tt.SetToolTip(chkGenerarPdf, Localize("Genera el PDF principal y los PDF disponibles de los componentes", "Generates the main PDF and available component PDFs", "Erzeugt das Haupt-PDF und die verfügbaren Komponenten-PDFs", "Génère le PDF principal et les PDF disponibles des composants", "Genera il PDF principale e i PDF disponibili dei componenti", "Gera o PDF principal e os PDFs disponíveis dos componentes"))
        tt.SetToolTip(chkQrEnPlano, Localize("Inserta el QR directamente en el PDF, sin modificar el plano de SOLIDWORKS", "Inserts the QR directly into the PDF without modifying the SOLIDWORKS drawing", "Fügt den QR-Code direkt in das PDF ein, ohne die SOLIDWORKS-Zeichnung zu ändern", "Insère le QR directement dans le PDF sans modifier le plan SOLIDWORKS", "Inserisce il QR direttamente nel PDF senza modificare la tavola SOLIDWORKS", "Insere o QR diretamente no PDF sem modificar o desenho do SOLIDWORKS"))
        tt.SetToolTip(cboQrPosicion, Localize("Esquina del PDF donde se inserta el QR", "PDF corner where the QR is inserted", "PDF-Ecke, in die der QR-Code eingefügt wird", "Coin du PDF où le QR est inséré", "Angolo del PDF in cui viene inserito il QR", "Canto do PDF onde o QR é inserido"))
        tt.SetToolTip(nudQrTam, Localize("Tamaño físico del QR en milímetros", "Physical QR size in millimetres", "Physische QR-Code-Größe in Millimetern", "Taille physique du QR en millimètres", "Dimensione fisica del QR in millimetri", "Tamanho físico do QR em milímetros"))
        tt.SetToolTip(nudQrMargen, Localize("Separación del QR respecto al borde del PDF", "Distance between the QR and the PDF edge", "Abstand des QR-Codes zum PDF-Rand", "Distance entre le QR et le bord du PDF", "Distanza del QR dal bordo del PDF", "Distância entre o QR e a borda do PDF"))
        tt.SetToolTip(nudQrX, Localize("Coordenada X para la posición personalizada", "X coordinate for the custom position", "X-Koordinate für die benutzerdefinierte Position", "Coordonnée X de la position personnalisée", "Coordinata X per la posizione personalizzata", "Coordenada X da posição personalizada"))
        tt.SetToolTip(nudQrY, Localize("Coordenada Y para la posición personalizada", "Y coordinate for the custom position", "Y-Koordinate für die benutzerdefinierte Position", "Coordonnée Y de la position personnalisée", "Coordinata Y per la posizione personalizzata", "Coordenada Y da posição personalizada"))
        tt.SetToolTip(txtConsola, Localize("Detalle de las fases completadas por el exportador", "Details of the stages completed by the exporter", "Details zu den vom Exporter abgeschlossenen Phasen", "Détail des étapes terminées par l’exportateur", "Dettaglio delle fasi completate dall’esportatore", "Detalhes das fases concluídas pelo exportador"))
        tt.SetToolTip(picQr, Localize("Haz clic para abrir el modelo AR", "Click to open the AR model", "Klicken, um das AR-Modell zu öffnen", "Cliquez pour ouvrir le modèle AR", "Fai clic per aprire il modello AR", "Clique para abrir o modelo AR"))
        tt.SetToolTip(lblUrl, Localize("Haz clic para abrir el modelo AR", "Click to open the AR model", "Klicken, um das AR-Modell zu öffnen", "Cliquez pour ouvrir le modèle AR", "Fai clic per aprire il modello AR", "Clique para abrir o modelo AR"))
        tt.SetToolTip(btnCopiar, Localize("Copia el enlace AR al portapapeles", "Copies the AR link to the clipboard", "Kopiert den AR-Link in die Zwischenablage", "Copie le lien AR dans le presse-papiers", "Copia il collegamento AR negli appunti", "Copia o link AR para a área de transferência"))
        tt.SetToolTip(btnAbrir, Localize("Abre el enlace AR en el navegador predeterminado", "Opens the AR link in the default browser", "Öffnet den AR-Link im Standardbrowser", "Ouvre le lien AR dans le navigateur par défaut", "Apre il collegamento AR nel browser predefinito", "Abre o link AR no navegador predefinido"))
        tt.SetToolTip(btnExportar, Localize("Exporta el modelo activo con estas opciones", "Exports the active model with these options", "Exportiert das aktive Modell mit diesen Optionen", "Exporte le modèle actif avec ces options", "Esporta il modello attivo con queste opzioni", "Exporta o modelo ativo com estas opções"))

        ' These labels are filled from runtime state rather than fixed text, so they are refreshed
        ' in the new language after the static captions are set.
        ActualizarTextoModelo()
        ActualizarCuentaDestino(Nothing, Nothing)
        ActualizarEstadoOpcionesQr()
    End Sub

    ''' <summary>
    ''' Loads the saved options into the controls. A settings value that cannot be read leaves the
    ''' remaining controls at their designer defaults, and the form still opens.
    ''' </summary>
    Private Sub CargarPreferencias()
        Try
            chkGenerarPdf.Checked = My.Settings.ExportAR_GenerarPdf
            chkQrEnPlano.Checked = My.Settings.ExportAR_QrEnPlano
            chkSubensamblajes.Checked = My.Settings.ExportAR_ExportarSubensamblajes

            cboModoGlb.SelectedIndex = Limitar(My.Settings.ExportAR_ModoGlb, 0, 2)
            cboOrientacion.SelectedIndex = Limitar(My.Settings.ExportAR_Orientacion, 0, 1)
            ' The stored value is clamped to 1–5 before the shift, so the result is always a valid
            ' index from 0 to 4.
            cboQrPosicion.SelectedIndex = Limitar(My.Settings.ExportAR_QrPosicion, 1, 5) - 1

            ' The numeric fields are clamped to each control's own Minimum and Maximum, because
            ' assigning an out-of-range Value to a NumericUpDown throws.
            AsignarDecimalSeguro(nudQrTam, My.Settings.ExportAR_QrTamMm)
            AsignarDecimalSeguro(nudQrMargen, My.Settings.ExportAR_QrMargenMm)
            AsignarDecimalSeguro(nudQrX, My.Settings.ExportAR_QrX)
            AsignarDecimalSeguro(nudQrY, My.Settings.ExportAR_QrY)
        Catch ex As Exception
            ' Las preferencias corruptas no deben impedir abrir el formulario.
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current control values to My.Settings and saves them. Each index is clamped the
    ''' same way CargarPreferencias reads it, so saving and loading match. If saving fails, the
    ''' error goes to the console and no exception is raised.
    ''' </summary>
    Private Sub GuardarPreferencias()
        Try
            ' A language set by the add-in is not stored here, so the form's own saved choice
            ' stays unchanged.
            If Not _idiomaDesdeAddin Then My.Settings.ExportAR_Idioma = _idioma
            My.Settings.ExportAR_GenerarPdf = chkGenerarPdf.Checked
            My.Settings.ExportAR_QrEnPlano = chkQrEnPlano.Checked
            ' The 0-based combo index is stored 1-based. For example, index 4 (custom) is saved as
            ' 5, and an empty selection of -1 becomes 0 and is then clamped up to 1.
            My.Settings.ExportAR_QrPosicion = Limitar(cboQrPosicion.SelectedIndex + 1, 1, 5)
            My.Settings.ExportAR_QrTamMm = nudQrTam.Value
            My.Settings.ExportAR_QrMargenMm = nudQrMargen.Value
            My.Settings.ExportAR_QrX = nudQrX.Value
            My.Settings.ExportAR_QrY = nudQrY.Value
            My.Settings.ExportAR_Orientacion = Limitar(cboOrientacion.SelectedIndex, 0, 1)
            My.Settings.ExportAR_ModoGlb = Limitar(cboModoGlb.SelectedIndex, 0, 2)
            My.Settings.ExportAR_ExportarSubensamblajes = chkSubensamblajes.Checked
            My.Settings.Save()
        Catch ex As Exception
            AgregarConsola(Localize("No se pudieron guardar las preferencias: ", "Preferences could not be saved: ", "Einstellungen konnten nicht gespeichert werden: ", "Impossible d’enregistrer les préférences : ", "Impossibile salvare le preferenze: ", "Não foi possível guardar as preferências: ") & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Calls lector to read a setting and clamps the result into minimo–maximo. Any exception
    ''' raised while reading returns valorPredeterminado unchanged, without clamping it.
    ''' </summary>
    Private Shared Function LeerEnteroSetting(lector As Func(Of Integer),
                                              valorPredeterminado As Integer,
                                              minimo As Integer,
                                              maximo As Integer) As Integer
        Try
            Return Limitar(lector(), minimo, maximo)
        Catch
            Return valorPredeterminado
        End Try
    End Function

    ''' <summary>
    ''' Clamps valor into the range minimo–maximo, checking minimo first. For example, Limitar(7, 0,
    ''' 2) gives 2 and Limitar(-1, 0, 2) gives 0.
    ''' </summary>
    Private Shared Function Limitar(valor As Integer,
                                    minimo As Integer,
                                    maximo As Integer) As Integer
        If valor < minimo Then Return minimo
        If valor > maximo Then Return maximo
        Return valor
    End Function

    ''' <summary>
    ''' Clamps valor into the control's range before assigning it, so a setting saved under older
    ''' bounds cannot throw when it is loaded.
    ''' </summary>
    Private Shared Sub AsignarDecimalSeguro(control As NumericUpDown, valor As Decimal)
        If valor < control.Minimum Then valor = control.Minimum
        If valor > control.Maximum Then valor = control.Maximum
        control.Value = valor
    End Sub

    Private Sub F_ExportAR_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Runs at Load, before the form is first shown, so the window never appears partly
        ' off-screen.
        AjustarVentanaAlAreaTrabajo()
    End Sub

    ''' <summary>
    ''' Fits the window to the working area of its current monitor. The maximum size is the working
    ''' area minus 16 px, but never less than 420 × 360. For example, a 1280 × 720 area gives a
    ''' limit of 1264 × 704, while a 300-wide area still gives a width limit of 420.
    ''' </summary>
    Private Sub AjustarVentanaAlAreaTrabajo()
        Try
            Dim area = Screen.FromControl(Me).WorkingArea
            Dim maximoAncho = Math.Max(420, area.Width - 16)
            Dim maximoAlto = Math.Max(360, area.Height - 16)
            Dim minimoDisenado = MinimumSize

            ' MinimumSize is reduced first, because Width and Height cannot be set below it.
            MinimumSize = New Size(Math.Min(minimoDisenado.Width, maximoAncho),
                                   Math.Min(minimoDisenado.Height, maximoAlto))

            ' El formulario se adapta con barras de desplazamiento si el espacio vertical
            ' disponible en el monitor es menor que la suma de grupos y botones.
            AutoScrollMinSize = New Size(minimoDisenado.Width,
                                         Math.Max(btnExportar.Bottom, btnCerrar.Bottom) + 16)

            If Width > maximoAncho Then Width = maximoAncho
            If Height > maximoAlto Then Height = maximoAlto

            ' Keeps the window inside the working area, with the left and top edges taking
            ' priority. For example, with Left = 1200, Width = 400 and area.Right = 1280, x
            ' becomes 880. If the window is wider than the area, x stays at area.Left.
            Dim x = Math.Max(area.Left, Math.Min(Left, area.Right - Width))
            Dim y = Math.Max(area.Top, Math.Min(Top, area.Bottom - Height))
            Location = New Point(x, y)
        Catch
            ' Si no se puede consultar la pantalla, se conserva la ubicación diseñada.
        End Try
    End Sub

    Private Sub F_ExportAR_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The model is read at Shown rather than Load, so any warning message box appears over a
        ' visible form.
        CargarModeloActivo(mostrarMensaje:=True)
        ActualizarCuentaDestino(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Reads the active SOLIDWORKS document into the _modeloActivo, _tipoModeloActivo,
    ''' _nombreModeloActivo and _configuracionActiva fields, and enables export only for a part or
    ''' assembly. It returns False when there is no session, no active document or an unsupported
    ''' type, and the message is shown only when mostrarMensaje is True.
    ''' </summary>
    Private Function CargarModeloActivo(mostrarMensaje As Boolean) As Boolean
        ' Every field is reset first, so a failed reload never leaves the previous model selected
        ' for export.
        _modeloActivo = Nothing
        _tipoModeloActivo = -1
        _nombreModeloActivo = String.Empty
        _configuracionActiva = String.Empty

        ' The SOLIDWORKS session found here is kept and reused on later reloads. It is only looked
        ' up again while it is still Nothing.
        If _swApp Is Nothing Then _swApp = ObtenerSolidWorksActivo()
        If _swApp Is Nothing Then
            ActualizarTextoModelo()
            btnExportar.Enabled = False
            If mostrarMensaje Then
                MessageBox.Show(Me,
                                Localize("No se encontró una sesión activa de SOLIDWORKS.", "No active SOLIDWORKS session was found.", "Es wurde keine aktive SOLIDWORKS-Sitzung gefunden.", "Aucune session SOLIDWORKS active n’a été trouvée.", "Non è stata trovata una sessione SOLIDWORKS attiva.", "Não foi encontrada uma sessão ativa do SOLIDWORKS."),
                                Text,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
            End If
            Return False
        End If

        Try
            _modeloActivo = _swApp.ActiveDoc
        Catch
            _modeloActivo = Nothing
        End Try

        If _modeloActivo Is Nothing Then
            ActualizarTextoModelo()
            btnExportar.Enabled = False
            If mostrarMensaje Then
                MessageBox.Show(Me,
                                Localize("No hay ningún documento activo en SOLIDWORKS.", "There is no active document in SOLIDWORKS.", "In SOLIDWORKS ist kein Dokument aktiv.", "Aucun document n’est actif dans SOLIDWORKS.", "Non è presente alcun documento attivo in SOLIDWORKS.", "Não existe nenhum documento ativo no SOLIDWORKS."),
                                Text,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
            End If
            Return False
        End If

        Try
            ' If reading the type throws, -1 is used, which fails the part/assembly check below.
            _tipoModeloActivo = _modeloActivo.GetType()
        Catch
            _tipoModeloActivo = -1
        End Try

        ' Drawings and any other type clear _modeloActivo, so ActualizarTextoModelo shows "no
        ' valid model".
        If _tipoModeloActivo <> CInt(swDocumentTypes_e.swDocPART) AndAlso _tipoModeloActivo <> CInt(swDocumentTypes_e.swDocASSEMBLY) Then
            _modeloActivo = Nothing
            ActualizarTextoModelo()
            btnExportar.Enabled = False
            If mostrarMensaje Then
                MessageBox.Show(Me,
                                Localize("El documento activo debe ser una pieza o un ensamblaje; los planos no se exportan directamente.", "The active document must be a part or assembly; drawings cannot be exported directly.", "Das aktive Dokument muss ein Teil oder eine Baugruppe sein; Zeichnungen können nicht direkt exportiert werden.", "Le document actif doit être une pièce ou un assemblage ; les plans ne peuvent pas être exportés directement.", "Il documento attivo deve essere una parte o un assieme; le tavole non possono essere esportate direttamente.", "O documento ativo deve ser uma peça ou uma montagem; os desenhos não podem ser exportados diretamente."),
                                Text,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
            End If
            Return False
        End If

        Try
            ' Saved documents show their file name with its extension. A document that has never
            ' been saved has an empty path, so its title is shown instead.
            Dim ruta = _modeloActivo.GetPathName()
            If Not String.IsNullOrWhiteSpace(ruta) Then
                _nombreModeloActivo = IO.Path.GetFileName(ruta)
            Else
                _nombreModeloActivo = _modeloActivo.GetTitle()
            End If
        Catch
            _nombreModeloActivo = Localize("Documento sin nombre", "Untitled document", "Unbenanntes Dokument", "Document sans nom", "Documento senza nome", "Documento sem nome")
        End Try

        Try
            ' If there is no active configuration or the call fails, the name stays empty and the
            ' label shows a dash.
            Dim configuracion As Configuration = DirectCast(_modeloActivo.GetActiveConfiguration(), Configuration)
            If configuracion IsNot Nothing Then _configuracionActiva = configuracion.Name
        Catch
            _configuracionActiva = String.Empty
        End Try

        ActualizarTextoModelo()
        ' Export is re-enabled only if no export is running, so reloading during an export cannot
        ' start a second one.
        btnExportar.Enabled = Not _exportando
        Return True
    End Function

    ''' <summary>
    ''' Shows the model's name, its type and its configuration. Any loaded type other than assembly
    ''' is labelled as a part, because CargarModeloActivo only keeps parts and assemblies.
    ''' </summary>
    Private Sub ActualizarTextoModelo()
        If _modeloActivo Is Nothing Then
            lblModelo.Text = Localize("— Sin modelo válido —", "— No valid model —", "— Kein gültiges Modell —", "— Aucun modèle valide —", "— Nessun modello valido —", "— Nenhum modelo válido —")
            lblConfiguracion.Text = "—"
            Return
        End If

        Dim tipo = If(_tipoModeloActivo = CInt(swDocumentTypes_e.swDocASSEMBLY),
                      Localize("Ensamblaje", "Assembly", "Baugruppe", "Assemblage", "Assieme", "Montagem"),
                      Localize("Pieza", "Part", "Bauteil", "Pièce", "Parte", "Peça"))
        Dim nombreVisible = OcultarFormatoInterno(_nombreModeloActivo)
        Dim configuracionVisible = OcultarFormatoInterno(_configuracionActiva)

        lblModelo.Text = $"{nombreVisible}  ({tipo})"
        lblConfiguracion.Text = If(String.IsNullOrWhiteSpace(configuracionVisible), "—", configuracionVisible)
        tt.SetToolTip(lblModelo, nombreVisible)
        tt.SetToolTip(lblConfiguracion, lblConfiguracion.Text)
    End Sub

    Private Sub btnRecargar_Click(sender As Object, e As EventArgs) Handles btnRecargar.Click
        CargarModeloActivo(mostrarMensaje:=True)
        ActualizarCuentaDestino(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Handles a language change in the selector. While _inicializando is set, the event is
    ''' ignored, which stops changes made by code from re-applying or re-saving the language.
    ''' </summary>
    Private Sub cmbIdioma_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbIdioma.SelectedIndexChanged
        If _inicializando OrElse cmbIdioma.SelectedIndex < 0 Then Return
        If _idiomaDesdeAddin Then
            ' When the language comes from the add-in, a user's change is undone by reselecting
            ' _idioma. The flag stops the event raised by that reselection from doing anything.
            If Not String.Equals(Convert.ToString(cmbIdioma.SelectedItem), _idioma, StringComparison.OrdinalIgnoreCase) Then
                _inicializando = True
                Try
                    cmbIdioma.SelectedItem = _idioma
                Finally
                    _inicializando = False
                End Try
            End If
            Return
        End If

        ' The selected item is normalized before it is used, so any unexpected entry becomes EN.
        ' It is applied first and then saved, so GuardarPreferencias stores the normalized value.
        _idioma = NormalizarIdioma(Convert.ToString(cmbIdioma.SelectedItem))
        AplicarIdioma()
        GuardarPreferencias()
    End Sub

    Private Sub OpcionesQr_CheckedChanged(sender As Object, e As EventArgs) Handles chkGenerarPdf.CheckedChanged, chkQrEnPlano.CheckedChanged
        ActualizarEstadoOpcionesQr()
    End Sub

    Private Sub cboQrPosicion_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboQrPosicion.SelectedIndexChanged
        ActualizarEstadoOpcionesQr()
    End Sub

    ''' <summary>
    ''' Enables the QR controls in stages. The PDF option, when no export is running, enables the
    ''' panel; the QR option also enables position, size and margin; and the custom position, index
    ''' 4, also enables X and Y.
    ''' </summary>
    Private Sub ActualizarEstadoOpcionesQr()
        ' This handler is also raised by checkbox and combo events, and it returns early while
        ' pnlQr has not yet been created.
        If pnlQr Is Nothing Then Return
        Dim generarPdf = chkGenerarPdf.Checked AndAlso Not _exportando

        pnlQr.Enabled = generarPdf
        Dim qr = generarPdf AndAlso chkQrEnPlano.Checked
        cboQrPosicion.Enabled = qr
        nudQrTam.Enabled = qr
        nudQrMargen.Enabled = qr
        ' X and Y stay disabled unless every earlier condition holds. For example, choosing the
        ' custom position while "Insert QR" is cleared still leaves X and Y disabled.
        Dim personalizada = qr AndAlso cboQrPosicion.SelectedIndex = 4
        nudQrX.Enabled = personalizada
        nudQrY.Enabled = personalizada
        lblQrX.Enabled = personalizada
        lblQrY.Enabled = personalizada
        lblQrCoordenadasUnidad.Enabled = personalizada
    End Sub
End Class
