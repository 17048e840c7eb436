Partial Public Class F_ExportAR
    Inherits System.Windows.Forms.Form

#Region "Export AR de PRIVORIX"

#Region "Localizer"

    ''' <summary>
    ''' Translates one status or error line from the export engine, which writes in Spanish, into
    ''' the language whose code is held in _idioma. Tags are handled first, then exact messages,
    ''' then fixed prefixes, and finally the two patterns that carry a file name.
    ''' </summary>
    Private Function TraducirMensajeMotor(texto As String) As String
        ' A Nothing message is treated as empty, so this method never returns Nothing.
        Dim original As String = If(texto, String.Empty)
        ' Spanish is the engine's own language, so it is returned untouched, and the language code
        ' is compared without regard to case. Blank or whitespace-only text is also returned as it
        ' came, including an empty tail left after a stripped tag.
        If String.Equals(_idioma, "ES", StringComparison.OrdinalIgnoreCase) OrElse
           String.IsNullOrWhiteSpace(original) Then
            ' Because this check runs again on every recursive call, a Spanish setting returns at
            ' the first call, and the tag branches below run only for other languages. A Nothing
            ' _idioma is not equal to "ES", so such a line goes on through tags, whole messages
            ' and patterns like any non-Spanish setting.
            Return original
        End If

        ' Severity and source tags are peeled off one at a time, and the rest is translated by
        ' recursion. A stacked line such as "ERROR: PRIVORIX: No se pudo leer la configuración
        ' activa." translates the tag and the message and keeps the engine name. Each call removes
        ' a non-empty tag, so the recursion always ends. Matching is ordinal and needs the space
        ' after the colon, so "ERROR:" without that space is not stripped.
        If original.StartsWith("ERROR: ", StringComparison.Ordinal) Then
            ' French puts a space before the colon, so its tag is one character longer than the
            ' others. Nothing here depends on the tag lengths matching.
            Return Localize("ERROR: ", "ERROR: ", "FEHLER: ", "ERREUR : ", "ERRORE: ", "ERRO: ") &
                   TraducirMensajeMotor(original.Substring("ERROR: ".Length))
        End If

        ' The warning tag is seven characters, the same as the error tag, so Substring(7) leaves
        ' just the message. Example: "AVISO: El ensamblaje no tiene una vista explosionada; se
        ' exportará montado." loses its first seven characters, and the rest matches a
        ' whole-message case below. Tags can come in any order, because each one is handled by the
        ' same recursive call.
        If original.StartsWith("AVISO: ", StringComparison.Ordinal) Then
            ' Spanish and Portuguese use the same word, so the first and last arguments are
            ' identical. French keeps its space before the colon, as in the error tag.
            Return Localize("AVISO: ", "WARNING: ", "WARNUNG: ", "AVERTISSEMENT : ", "AVVISO: ", "AVISO: ") &
                   TraducirMensajeMotor(original.Substring("AVISO: ".Length))
        End If

        ' The engine name is kept as is in every language, and only the text after it is
        ' translated.
        If original.StartsWith("PRIVORIX: ", StringComparison.Ordinal) Then
            ' Only the tag with a colon and a space is stripped. Lines where the engine name is
            ' followed by a word, or by ".dll", keep the name inside the matched text and are
            ' handled as whole messages further down. The tag is ten characters long, so
            ' Substring(10) starts at the first letter of the message.
            Return "PRIVORIX: " & TraducirMensajeMotor(original.Substring("PRIVORIX: ".Length))
        End If

        ' Whole fixed messages are matched before any prefix pattern. A full message that happens
        ' to begin with a pattern prefix, such as "No se pudo subir el HTML a R2.", therefore
        ' keeps its own translation. Each label must equal the engine text exactly, including
        ' accents, the trailing "..." and the final period. A label that drifts from that text
        ' lets the message fall through and show in Spanish.
        Select Case original
            ' Progress lines end in three literal periods. A line that ends in a single ellipsis
            ' character, or that has a count appended, does not equal this label and falls through
            ' to the prefix checks and then back to Spanish.
            Case "Validando el modelo activo..."
                ' Every Localize call in this method lists the Spanish text first, then English,
                ' German, French, Italian and Portuguese. New entries must keep that order.
                Return Localize(original, "Validating the active model...",
                         "Aktives Modell wird validiert...", "Validation du modèle actif...",
                         "Validazione del modello attivo...", "A validar o modelo ativo...")
            ' The order of the Case labels has no effect on the result. Each label is a different
            ' full string, so at most one can equal the line, and a new case may be added anywhere
            ' in the list.
            Case "Exportando el modelo 3D principal..."
                Return Localize(original, "Exporting the main 3D model...",
                         "3D-Hauptmodell wird exportiert...", "Exportation du modèle 3D principal...",
                         "Esportazione del modello 3D principale...", "A exportar o modelo 3D principal...")
            ' The French and Italian strings use a typographic apostrophe (’), not a straight one.
            ' This affects only what is shown, because matching uses the Spanish label alone.
            Case "Generando la vista previa..."
                Return Localize(original, "Generating the preview...",
                         "Vorschau wird erzeugt...", "Génération de l’aperçu...",
                         "Generazione dell’anteprima...", "A gerar a pré-visualização...")
            ' Generating the QR code and uploading it are separate labels, each with its own case.
            ' A failure at either step has its own "No se pudo ..." label further down.
            Case "Generando el código QR..."
                Return Localize(original, "Generating the QR code...",
                         "QR-Code wird erzeugt...", "Génération du code QR...",
                         "Generazione del codice QR...", "A gerar o código QR...")
            ' The main PDF is named in three related labels: this export line, the upload progress
            ' line and the upload failure line. Each must match its own engine text separately.
            Case "Exportando el PDF principal..."
                Return Localize(original, "Exporting the main PDF...",
                         "Haupt-PDF wird exportiert...", "Exportation du PDF principal...",
                         "Esportazione del PDF principale...", "A exportar o PDF principal...")
            ' Upload progress lines starting with "Subiendo" return here on a full match. They
            ' never reach the "Subiendo planos: " and "Subiendo subensamblajes: " prefixes below,
            ' which differ from every one of these labels after "Subiendo ".
            Case "Subiendo el modelo 3D principal..."
                Return Localize(original, "Uploading the main 3D model...",
                         "3D-Hauptmodell wird hochgeladen...", "Téléversement du modèle 3D principal...",
                         "Caricamento del modello 3D principale...", "A carregar o modelo 3D principal...")
            ' The names HTML, meta.json and tree.json are kept unchanged in all six strings. Only
            ' the words around them are translated.
            Case "Subiendo el HTML..."
                Return Localize(original, "Uploading the HTML...",
                         "HTML wird hochgeladen...", "Téléversement du HTML...",
                         "Caricamento dell’HTML...", "A carregar o HTML...")
            ' The file name stays lowercase even at the start of the English and German strings,
            ' because it is a literal file name.
            Case "Subiendo meta.json..."
                Return Localize(original, "Uploading meta.json...",
                         "meta.json wird hochgeladen...", "Téléversement de meta.json...",
                         "Caricamento di meta.json...", "A carregar meta.json...")
            ' Generating tree.json and a failed tree.json upload each have their own label. The
            ' per-file line that ends in "; no se enlazará en tree.json." is handled by the
            ' start-and-end pattern at the end of the method instead.
            Case "Generando tree.json..."
                Return Localize(original, "Generating tree.json...",
                         "tree.json wird erzeugt...", "Génération de tree.json...",
                         "Generazione di tree.json...", "A gerar tree.json...")
            ' The preview, the QR code and the main PDF each have an upload progress line here.
            ' Their failure lines further down do not mention R2, unlike those for the 3D model,
            ' the HTML and meta.json.
            Case "Subiendo la vista previa..."
                Return Localize(original, "Uploading the preview...",
                         "Vorschau wird hochgeladen...", "Téléversement de l’aperçu...",
                         "Caricamento dell’anteprima...", "A carregar a pré-visualização...")
            Case "Subiendo el código QR..."
                Return Localize(original, "Uploading the QR code...",
                         "QR-Code wird hochgeladen...", "Téléversement du code QR...",
                         "Caricamento del codice QR...", "A carregar o código QR...")
            Case "Subiendo el PDF principal..."
                Return Localize(original, "Uploading the main PDF...",
                         "Haupt-PDF wird hochgeladen...", "Téléversement du PDF principal...",
                         "Caricamento del PDF principale...", "A carregar o PDF principal...")
            ' Publishing the final metadata has both a progress line and a failure line. The
            ' failure label uses the plural "pudieron" and is matched separately.
            Case "Publicando los metadatos finales..."
                Return Localize(original, "Publishing the final metadata...",
                         "Finale Metadaten werden veröffentlicht...", "Publication des métadonnées finales...",
                         "Pubblicazione dei metadati finali...", "A publicar os metadados finais...")
            ' The Spanish "caché" carries an accent. The German string joins the words into one,
            ' and Portuguese uses the feminine article, so the translations differ in form as well
            ' as in wording.
            Case "Actualizando la caché web..."
                Return Localize(original, "Updating the web cache...",
                         "Webcache wird aktualisiert...", "Mise à jour du cache Web...",
                         "Aggiornamento della cache Web...", "A atualizar a cache Web...")
            ' The service name stays untranslated in every language, just as the engine name does.
            Case "Purga de caché omitida: no hay credenciales de Cloudflare configuradas."
                ' This skip line is a full sentence with a colon in the middle. It is matched
                ' whole here, before any prefix check, so the part after the colon is translated
                ' together with the part before it.
                Return Localize(original,
                         "Cache purge skipped: Cloudflare credentials are not configured.",
                         "Cache-Leerung übersprungen: Es sind keine Cloudflare-Anmeldedaten konfiguriert.",
                         "Purge du cache ignorée : aucun identifiant Cloudflare n’est configuré.",
                         "Svuotamento della cache ignorato: non sono configurate credenziali Cloudflare.",
                         "Limpeza da cache ignorada: não existem credenciais da Cloudflare configuradas.")
            ' Completion and completion with errors are two separate labels. A summary line that
            ' carries extra text, such as counts, would equal neither and would fall through to
            ' Spanish.
            Case "Exportación AR completada."
                Return Localize(original, "AR export completed.",
                         "AR-Export abgeschlossen.", "Exportation AR terminée.",
                         "Esportazione AR completata.", "Exportação AR concluída.")
            Case "La exportación terminó con errores."
                Return Localize(original, "The export finished with errors.",
                         "Der Export wurde mit Fehlern beendet.", "L’exportation s’est terminée avec des erreurs.",
                         "L’esportazione è terminata con errori.", "A exportação terminou com erros.")

            ' The generation failures from here to the QR copy line each describe one artifact.
            ' Each is matched whole, and the Spanish "No se pudo generar" start is not used as a
            ' pattern anywhere.
            Case "No se pudo generar el modelo 3D principal."
                Return Localize(original, "The main 3D model could not be generated.",
                         "Das 3D-Hauptmodell konnte nicht erzeugt werden.", "Impossible de générer le modèle 3D principal.",
                         "Impossibile generare il modello 3D principale.", "Não foi possível gerar o modelo 3D principal.")
            Case "No se pudo generar el HTML del modelo."
                Return Localize(original, "The model HTML could not be generated.",
                         "Das Modell-HTML konnte nicht erzeugt werden.", "Impossible de générer le HTML du modèle.",
                         "Impossibile generare l’HTML del modello.", "Não foi possível gerar o HTML do modelo.")
            Case "No se pudo generar la imagen de vista previa."
                Return Localize(original, "The preview image could not be generated.",
                         "Das Vorschaubild konnte nicht erzeugt werden.", "Impossible de générer l’image d’aperçu.",
                         "Impossibile generare l’immagine di anteprima.", "Não foi possível gerar a imagem de pré-visualização.")
            Case "No se pudo generar el código QR."
                Return Localize(original, "The QR code could not be generated.",
                         "Der QR-Code konnte nicht erzeugt werden.", "Impossible de générer le code QR.",
                         "Impossibile generare il codice QR.", "Não foi possível gerar o código QR.")
            ' This is the longest progress-or-failure label so far. Any change in its wording on
            ' the engine side, even a single word, makes it fall through unmatched.
            Case "No se pudo conservar una copia local del código QR para mostrarla en el formulario."
                Return Localize(original,
                         "A local copy of the QR code could not be kept for display in the form.",
                         "Es konnte keine lokale Kopie des QR-Codes zur Anzeige im Formular gespeichert werden.",
                         "Impossible de conserver une copie locale du code QR pour l’afficher dans le formulaire.",
                         "Impossibile conservare una copia locale del codice QR da visualizzare nel modulo.",
                         "Não foi possível conservar uma cópia local do código QR para a mostrar no formulário.")
            ' This label begins with "No se pudo subir ", the same start the file pattern at the
            ' end uses. It ends in "a R2." rather than the pattern's ending, so without this case
            ' the line would stay in Spanish instead of reaching that pattern.
            Case "No se pudo subir el modelo 3D principal a R2."
                Return Localize(original, "The main 3D model could not be uploaded to R2.",
                         "Das 3D-Hauptmodell konnte nicht zu R2 hochgeladen werden.", "Impossible de téléverser le modèle 3D principal vers R2.",
                         "Impossibile caricare il modello 3D principale su R2.", "Não foi possível carregar o modelo 3D principal para o R2.")
            ' R2 is kept as is in every language, and Portuguese adds the article "o" before it.
            ' Only the Spanish label has to match the engine text.
            Case "No se pudo subir el HTML a R2."
                Return Localize(original, "The HTML could not be uploaded to R2.",
                         "Das HTML konnte nicht zu R2 hochgeladen werden.", "Impossible de téléverser le HTML vers R2.",
                         "Impossibile caricare l’HTML su R2.", "Não foi possível carregar o HTML para o R2.")
            ' The meta.json upload failure is one of several meta.json lines. Reading, invalid
            ' JSON, reconciling, repairing and removing the PDF link each have their own label or
            ' prefix.
            Case "No se pudo subir meta.json a R2."
                Return Localize(original, "meta.json could not be uploaded to R2.",
                         "meta.json konnte nicht zu R2 hochgeladen werden.", "Impossible de téléverser meta.json vers R2.",
                         "Impossibile caricare meta.json su R2.", "Não foi possível carregar meta.json para o R2.")
            ' Generating tree.json and uploading it fail with different labels. This one has no "a
            ' R2" ending, and the next one does.
            Case "No se pudo generar tree.json."
                Return Localize(original, "tree.json could not be generated.",
                         "tree.json konnte nicht erzeugt werden.", "Impossible de générer tree.json.",
                         "Impossibile generare tree.json.", "Não foi possível gerar tree.json.")
            Case "No se pudo subir tree.json a R2."
                Return Localize(original, "tree.json could not be uploaded to R2.",
                         "tree.json konnte nicht zu R2 hochgeladen werden.", "Impossible de téléverser tree.json vers R2.",
                         "Impossibile caricare tree.json su R2.", "Não foi possível carregar tree.json para o R2.")
            ' Being unable to read the existing metadata and finding it holds invalid JSON are
            ' separate cases, so the user sees which of the two steps failed.
            Case "No se pudieron leer los metadatos web existentes."
                Return Localize(original, "The existing web metadata could not be read.",
                         "Die vorhandenen Web-Metadaten konnten nicht gelesen werden.", "Impossible de lire les métadonnées Web existantes.",
                         "Impossibile leggere i metadati Web esistenti.", "Não foi possível ler os metadados Web existentes.")
            Case "Los metadatos web existentes no contienen JSON válido."
                Return Localize(original, "The existing web metadata does not contain valid JSON.",
                         "Die vorhandenen Web-Metadaten enthalten kein gültiges JSON.", "Les métadonnées Web existantes ne contiennent pas de JSON valide.",
                         "I metadati Web esistenti non contengono JSON valido.", "Os metadados Web existentes não contêm JSON válido.")
            ' Like the QR and main PDF upload failures that follow, this label ends without "a
            ' R2". The exact Spanish ending has to be kept when the engine text changes.
            Case "No se pudo subir la imagen de vista previa."
                Return Localize(original, "The preview image could not be uploaded.",
                         "Das Vorschaubild konnte nicht hochgeladen werden.", "Impossible de téléverser l’image d’aperçu.",
                         "Impossibile caricare l’immagine di anteprima.", "Não foi possível carregar a imagem de pré-visualização.")
            Case "No se pudo subir el código QR."
                Return Localize(original, "The QR code could not be uploaded.",
                         "Der QR-Code konnte nicht hochgeladen werden.", "Impossible de téléverser le code QR.",
                         "Impossibile caricare il codice QR.", "Não foi possível carregar o código QR.")
            Case "No se pudo subir el PDF principal."
                Return Localize(original, "The main PDF could not be uploaded.",
                         "Das Haupt-PDF konnte nicht hochgeladen werden.", "Impossible de téléverser le PDF principal.",
                         "Impossibile caricare il PDF principale.", "Não foi possível carregar o PDF principal.")
            ' This failure differs from the meta.json reconcile and repair lines. Those carry
            ' variable detail after a colon and are handled by prefixes further down.
            Case "No se pudieron publicar los metadatos finales."
                Return Localize(original, "The final metadata could not be published.",
                         "Die finalen Metadaten konnten nicht veröffentlicht werden.", "Impossible de publier les métadonnées finales.",
                         "Impossibile pubblicare i metadati finali.", "Não foi possível publicar os metadados finais.")
            ' The whole message starts like the prefix "No se pudo reconciliar meta.json tras el
            ' fallo: " but diverges at "con". It is matched here in full, and the prefix check
            ' below only sees lines that are not exactly this one.
            Case "No se pudo reconciliar meta.json con los artefactos publicados."
                Return Localize(original, "meta.json could not be reconciled with the published artifacts.",
                         "meta.json konnte nicht mit den veröffentlichten Artefakten abgeglichen werden.", "Impossible de réconcilier meta.json avec les artefacts publiés.",
                         "Impossibile riconciliare meta.json con gli artefatti pubblicati.", "Não foi possível reconciliar meta.json com os artefactos publicados.")
            ' The Spanish "Tampoco" means "not either", and every translation keeps that sense
            ' with "either", "auch", "également", "neppure" or "Também".
            Case "Tampoco se pudo actualizar meta.json sin el enlace PDF."
                Return Localize(original, "meta.json could not be updated without the PDF link either.",
                         "meta.json konnte auch ohne den PDF-Link nicht aktualisiert werden.", "La mise à jour de meta.json sans le lien PDF a également échoué.",
                         "Non è stato possibile aggiornare meta.json neppure senza il collegamento PDF.", "Também não foi possível atualizar meta.json sem o link do PDF.")
            ' The whole line is matched in full. Its "No se pudo retirar" start is not shared with
            ' any prefix below.
            Case "No se pudo retirar de meta.json el enlace al PDF no publicado."
                Return Localize(original, "The unpublished PDF link could not be removed from meta.json.",
                         "Der Link zum unveröffentlichten PDF konnte nicht aus meta.json entfernt werden.", "Impossible de retirer de meta.json le lien vers le PDF non publié.",
                         "Impossibile rimuovere da meta.json il collegamento al PDF non pubblicato.", "Não foi possível remover de meta.json o link para o PDF não publicado.")
            ' The platform name is kept in capitals in every string. Italian and Portuguese add an
            ' article or a preposition before it.
            Case "No se ha proporcionado una instancia de SOLIDWORKS."
                Return Localize(original, "No SOLIDWORKS instance was provided.",
                         "Es wurde keine SOLIDWORKS-Instanz bereitgestellt.", "Aucune instance de SOLIDWORKS n’a été fournie.",
                         "Non è stata fornita alcuna istanza di SOLIDWORKS.", "Não foi fornecida nenhuma instância do SOLIDWORKS.")
            Case "No hay un modelo activo para exportar."
                Return Localize(original, "There is no active model to export.",
                         "Es ist kein aktives Modell zum Exportieren vorhanden.", "Aucun modèle actif n’est disponible pour l’exportation.",
                         "Non è presente alcun modello attivo da esportare.", "Não existe nenhum modelo ativo para exportar.")
            ' This line and the SOLIDWORKS instance line above are matched whole, and only their
            ' exact wording reaches these cases.
            Case "No se ha proporcionado el invocador del hilo principal."
                Return Localize(original, "No main-thread invoker was provided.",
                         "Es wurde kein Aufrufer für den Hauptthread bereitgestellt.", "Aucun invocateur du thread principal n’a été fourni.",
                         "Non è stato fornito alcun invocatore del thread principale.", "Não foi fornecido o invocador da thread principal.")
            ' The slash in "licencia/cliente" is part of the label and is repeated in every
            ' translation.
            Case "No se ha encontrado el identificador de licencia/cliente."
                Return Localize(original, "The licence/client identifier was not found.",
                         "Die Lizenz-/Kundenkennung wurde nicht gefunden.", "L’identifiant de licence/client est introuvable.",
                         "L’identificatore di licenza/cliente non è stato trovato.", "O identificador de licença/cliente não foi encontrado.")
            ' The client identifier has two separate labels: one for a missing identifier and one
            ' for invalid characters.
            Case "El identificador de cliente contiene caracteres no válidos."
                Return Localize(original, "The client identifier contains invalid characters.",
                         "Die Kundenkennung enthält ungültige Zeichen.", "L’identifiant client contient des caractères non valides.",
                         "L’identificatore cliente contiene caratteri non validi.", "O identificador do cliente contém caracteres inválidos.")
            ' The two token lines differ: one for an invalid account identifier and one for an
            ' account that does not match the token.
            Case "El identificador de cuenta del token AR no es válido."
                Return Localize(original, "The AR token account identifier is invalid.",
                         "Die Kontokennung des AR-Tokens ist ungültig.", "L’identifiant de compte du jeton AR n’est pas valide.",
                         "L’identificatore dell’account del token AR non è valido.", "O identificador da conta do token AR não é válido.")
            Case "La cuenta efectiva no coincide con la cuenta del token AR."
                Return Localize(original, "The effective account does not match the AR token account.",
                         "Das verwendete Konto stimmt nicht mit dem Konto des AR-Tokens überein.", "Le compte utilisé ne correspond pas au compte du jeton AR.",
                         "L’account effettivo non corrisponde all’account del token AR.", "A conta efetiva não corresponde à conta do token AR.")
            ' A missing R2 API URL and an invalid one are distinct labels. Each needs its own
            ' case, because neither is a prefix the other could fall back on.
            Case "No se ha configurado la URL de la API R2."
                Return Localize(original, "The R2 API URL is not configured.",
                         "Die URL der R2-API ist nicht konfiguriert.", "L’URL de l’API R2 n’est pas configurée.",
                         "L’URL dell’API R2 non è configurato.", "O URL da API R2 não está configurado.")
            Case "La URL de la API R2 no es válida."
                Return Localize(original, "The R2 API URL is invalid.",
                         "Die URL der R2-API ist ungültig.", "L’URL de l’API R2 n’est pas valide.",
                         "L’URL dell’API R2 non è valido.", "O URL da API R2 não é válido.")
            ' The address is part of the matched text and is repeated unchanged in all six
            ' strings. If the engine's wording or address changes, the label and every translation
            ' must change together.
            Case "La API AR debe usar https://api.dalrelio.example sin ruta, consulta ni credenciales embebidas."
                Return Localize(original,
                         "The AR API must use https://api.dalrelio.example without a path, query, or embedded credentials.",
                         "Die AR-API muss https://api.dalrelio.example ohne Pfad, Abfrage oder eingebettete Anmeldedaten verwenden.",
                         "L’API AR doit utiliser https://api.dalrelio.example sans chemin, requête ni identifiants intégrés.",
                         "L’API AR deve usare https://api.dalrelio.example senza percorso, query o credenziali incorporate.",
                         "A API AR deve usar https://api.dalrelio.example sem caminho, consulta ou credenciais incorporadas.")
            ' "API key" is kept in English inside the Spanish label, and the label must match it
            ' exactly as written.
            Case "No se ha configurado una API key válida para R2."
                Return Localize(original, "A valid R2 API key is not configured.",
                         "Es ist kein gültiger API-Schlüssel für R2 konfiguriert.", "Aucune clé API R2 valide n’est configurée.",
                         "Non è configurata una chiave API valida per R2.", "Não está configurada uma chave de API válida para o R2.")
            ' The public AR URL, like the R2 API URL, has separate labels for not configured,
            ' invalid and not in the required form.
            Case "No se ha configurado la URL pública de AR."
                Return Localize(original, "The public AR URL is not configured.",
                         "Die öffentliche AR-URL ist nicht konfiguriert.", "L’URL publique AR n’est pas configurée.",
                         "L’URL pubblico AR non è configurato.", "O URL público de AR não está configurado.")
            Case "La URL pública de AR no es válida."
                Return Localize(original, "The public AR URL is invalid.",
                         "Die öffentliche AR-URL ist ungültig.", "L’URL publique AR n’est pas valide.",
                         "L’URL pubblico AR non è valido.", "O URL público de AR não é válido.")
            ' The URL, including the trailing "ar-", must match the engine text exactly. Every
            ' translation repeats it unchanged.
            Case "La URL pública debe ser https://ar.dalrelio.example/arfilesr2/ar-."
                Return Localize(original, "The public URL must be https://ar.dalrelio.example/arfilesr2/ar-.",
                         "Die öffentliche URL muss https://ar.dalrelio.example/arfilesr2/ar- lauten.", "L’URL publique doit être https://ar.dalrelio.example/arfilesr2/ar-.",
                         "L’URL pubblico deve essere https://ar.dalrelio.example/arfilesr2/ar-.", "O URL público deve ser https://ar.dalrelio.example/arfilesr2/ar-.")
            ' The three QR checks reject a size of zero or below, a negative margin and negative
            ' custom coordinates. Each has its own fixed line.
            Case "El tamaño del QR debe ser mayor que cero."
                Return Localize(original, "The QR size must be greater than zero.",
                         "Die QR-Code-Größe muss größer als null sein.", "La taille du QR doit être supérieure à zéro.",
                         "La dimensione del QR deve essere maggiore di zero.", "O tamanho do QR deve ser superior a zero.")
            ' The Spanish "no puede" becomes "cannot" or its equivalent in each language, and no
            ' value is included, so a line that quotes the margin would not match.
            Case "El margen del QR no puede ser negativo."
                Return Localize(original, "The QR margin cannot be negative.",
                         "Der QR-Code-Rand darf nicht negativ sein.", "La marge du QR ne peut pas être négative.",
                         "Il margine del QR non può essere negativo.", "A margem do QR não pode ser negativa.")
            Case "Las coordenadas personalizadas del QR no pueden ser negativas."
                Return Localize(original, "Custom QR coordinates cannot be negative.",
                         "Benutzerdefinierte QR-Code-Koordinaten dürfen nicht negativ sein.", "Les coordonnées personnalisées du QR ne peuvent pas être négatives.",
                         "Le coordinate personalizzate del QR non possono essere negative.", "As coordenadas personalizadas do QR não podem ser negativas.")
            Case "La exportación AR requiere SOLIDWORKS 2022 o posterior."
                Return Localize(original, "AR export requires SOLIDWORKS 2022 or later.",
                         "Der AR-Export erfordert SOLIDWORKS 2022 oder höher.", "L’exportation AR nécessite SOLIDWORKS 2022 ou une version ultérieure.",
                         "L’esportazione AR richiede SOLIDWORKS 2022 o versione successiva.", "A exportação AR requer o SOLIDWORKS 2022 ou posterior.")
            ' This type check line is matched in full. It lists both accepted document kinds, and
            ' the translations use each language's own terms for part and assembly.
            Case "El documento activo debe ser una pieza o un ensamblaje."
                Return Localize(original, "The active document must be a part or assembly.",
                         "Das aktive Dokument muss ein Teil oder eine Baugruppe sein.", "Le document actif doit être une pièce ou un assemblage.",
                         "Il documento attivo deve essere una parte o un assieme.", "O documento ativo deve ser uma peça ou uma montagem.")
            ' This line is an instruction to the user, not a status, and each translation keeps an
            ' imperative or polite form. German uses "Sie".
            Case "Guarda el modelo en disco antes de exportarlo."
                Return Localize(original, "Save the model to disk before exporting it.",
                         "Speichern Sie das Modell vor dem Exportieren auf dem Datenträger.", "Enregistrez le modèle sur le disque avant de l’exporter.",
                         "Salvare il modello su disco prima di esportarlo.", "Guarde o modelo no disco antes de o exportar.")
            ' Reached directly or after tags are stripped. For example, "ERROR: No se pudo leer la
            ' configuración activa." arrives here with its first seven characters removed.
            Case "No se pudo leer la configuración activa."
                Return Localize(original, "The active configuration could not be read.",
                         "Die aktive Konfiguration konnte nicht gelesen werden.", "Impossible de lire la configuration active.",
                         "Impossibile leggere la configurazione attiva.", "Não foi possível ler a configuração ativa.")
            Case "No se pudo leer el árbol del ensamblaje."
                Return Localize(original, "The assembly tree could not be read.",
                         "Der Baugruppenbaum konnte nicht gelesen werden.", "Impossible de lire l’arborescence de l’assemblage.",
                         "Impossibile leggere l’albero dell’assieme.", "Não foi possível ler a árvore da montagem.")
            ' Although worded as a warning, this line has no tag of its own in the label. When the
            ' engine sends it with "AVISO: " in front, the tag branch strips that and recurses
            ' into this same case.
            Case "El ensamblaje no tiene una vista explosionada; se exportará montado."
                Return Localize(original, "The assembly has no exploded view; it will be exported assembled.",
                         "Die Baugruppe hat keine Explosionsansicht und wird montiert exportiert.", "L’assemblage ne possède pas de vue éclatée ; il sera exporté assemblé.",
                         "L’assieme non dispone di una vista esplosa; verrà esportato assemblato.", "A montagem não tem uma vista explodida; será exportada montada.")
            ' Matched in full, so a variant that names the changed model or configuration would
            ' not be recognised here.
            Case "El modelo o la configuración activa cambió durante la exportación."
                Return Localize(original, "The model or active configuration changed during export.",
                         "Das Modell oder die aktive Konfiguration wurde während des Exports geändert.", "Le modèle ou la configuration active a changé pendant l’exportation.",
                         "Il modello o la configurazione attiva è cambiato durante l’esportazione.", "O modelo ou a configuração ativa mudou durante a exportação.")
            ' The line starts with the engine name followed by a space and a word, not by ": ".
            ' The tag branch leaves it whole, and it is matched here with the name kept inside
            ' every translation.
            Case "PRIVORIX no pudo exportar el modelo; se intenta el exportador nativo de SOLIDWORKS."
                Return Localize(original,
                         "PRIVORIX could not export the model; trying the native SOLIDWORKS exporter.",
                         "PRIVORIX konnte das Modell nicht exportieren; der native SOLIDWORKS-Exporter wird versucht.",
                         "PRIVORIX n’a pas pu exporter le modèle ; tentative avec l’exportateur natif de SOLIDWORKS.",
                         "PRIVORIX non ha potuto esportare il modello; viene provato l’esportatore nativo di SOLIDWORKS.",
                         "O PRIVORIX não conseguiu exportar o modelo; será tentado o exportador nativo do SOLIDWORKS.")
            ' Like the previous case, the engine name is part of the sentence. Portuguese adds the
            ' article "O" in front of it.
            Case "PRIVORIX no devolvió un modelo 3D válido."
                Return Localize(original, "PRIVORIX did not return a valid 3D model.",
                         "PRIVORIX hat kein gültiges 3D-Modell zurückgegeben.", "PRIVORIX n’a pas renvoyé de modèle 3D valide.",
                         "PRIVORIX non ha restituito un modello 3D valido.", "O PRIVORIX não devolveu um modelo 3D válido.")
            ' Both .dll file names are part of the label and are repeated unchanged. Renaming
            ' either file changes the engine text and requires a matching change here.
            Case "No se encontró PRIVORIX.dll junto a ArTreeView.dll."
                Return Localize(original, "PRIVORIX.dll was not found next to ArTreeView.dll.",
                         "PRIVORIX.dll wurde nicht neben ArTreeView.dll gefunden.", "PRIVORIX.dll est introuvable à côté de ArTreeView.dll.",
                         "PRIVORIX.dll non è stato trovato accanto ad ArTreeView.dll.", "O PRIVORIX.dll não foi encontrado junto ao ArTreeView.dll.")
            ' The labels from here to the end of the Select Case also match by full text. A
            ' version of any of these lines that carries extra detail falls through to the prefix
            ' checks and then back to Spanish.
            Case "La versión de PRIVORIX.dll no admite la exportación AR atómica y exclusivamente temporal."
                Return Localize(original,
                         "This PRIVORIX.dll version does not support atomic AR export exclusively to temporary storage.",
                         "Diese Version von PRIVORIX.dll unterstützt keinen atomaren AR-Export ausschließlich in den temporären Speicher.",
                         "Cette version de PRIVORIX.dll ne prend pas en charge l’exportation AR atomique exclusivement vers le stockage temporaire.",
                         "Questa versione di PRIVORIX.dll non supporta l’esportazione AR atomica esclusivamente nell’archivio temporaneo.",
                         "Esta versão do PRIVORIX.dll não suporta a exportação AR atómica exclusivamente para armazenamento temporário.")
            ' This line reports that the export continues without the main PDF. It is a full
            ' sentence with a semicolon, and the whole of it must match.
            Case "No se encontró el plano principal; se continúa sin PDF principal."
                Return Localize(original,
                         "The main drawing was not found; continuing without the main PDF.",
                         "Die Hauptzeichnung wurde nicht gefunden; der Vorgang wird ohne Haupt-PDF fortgesetzt.",
                         "Le plan principal est introuvable ; poursuite sans PDF principal.",
                         "La tavola principale non è stata trovata; si continua senza il PDF principale.",
                         "O desenho principal não foi encontrado; o processo continuará sem o PDF principal.")
            ' This label shares its opening "No se pudo exportar el p" with the component-drawing
            ' prefix below, but neither is a prefix of the other. It is also tried first, so the
            ' two never compete.
            Case "No se pudo exportar el PDF del plano principal."
                Return Localize(original, "The main drawing PDF could not be exported.",
                         "Das PDF der Hauptzeichnung konnte nicht exportiert werden.", "Impossible d’exporter le PDF du plan principal.",
                         "Impossibile esportare il PDF della tavola principale.", "Não foi possível exportar o PDF do desenho principal.")
            ' This label, about inserting the QR into the main PDF, is separate from the main
            ' drawing PDF export failure above.
            Case "No se pudo insertar el QR en el PDF principal."
                Return Localize(original, "The QR code could not be inserted into the main PDF.",
                         "Der QR-Code konnte nicht in das Haupt-PDF eingefügt werden.", "Impossible d’insérer le QR dans le PDF principal.",
                         "Impossibile inserire il QR nel PDF principale.", "Não foi possível inserir o QR no PDF principal.")
            ' This refusal line is matched whole. A purge failure that carries detail after a
            ' colon is handled instead by the "No se pudo purgar la caché de Cloudflare: " prefix
            ' below.
            Case "Cloudflare no aceptó la purga de caché."
                Return Localize(original, "Cloudflare did not accept the cache purge.",
                         "Cloudflare hat die Cache-Leerung nicht akzeptiert.", "Cloudflare n’a pas accepté la purge du cache.",
                         "Cloudflare non ha accettato lo svuotamento della cache.", "A Cloudflare não aceitou a limpeza da cache.")
            ' This is the last whole-message case. Any line still unmatched after it goes on to
            ' the prefix checks.
            Case "No se pudo reservar una carpeta temporal exclusiva para la exportación."
                Return Localize(original, "An exclusive temporary folder could not be reserved for the export.",
                         "Für den Export konnte kein exklusiver temporärer Ordner reserviert werden.", "Impossible de réserver un dossier temporaire exclusif pour l’exportation.",
                         "Non è stato possibile riservare una cartella temporanea esclusiva per l’esportazione.", "Não foi possível reservar uma pasta temporária exclusiva para a exportação.")
        End Select

        ' Patterned messages carry variable text after a fixed Spanish prefix. A Nothing result
        ' means this prefix did not match, and the next candidate is tried. The first match wins,
        ' so a new prefix that begins with an existing one has to be checked before it.
        Dim traducido As String =
            TraducirPrefijoMotor(original,
                                 "Error inesperado durante la exportación: ",
                                 "Unexpected error during export: ",
                                 "Unerwarteter Fehler beim Export: ",
                                 "Erreur inattendue pendant l’exportation : ",
                                 "Errore imprevisto durante l’esportazione: ",
                                 "Erro inesperado durante a exportação: ")
        ' The unexpected-error prefix is checked first. It cannot hide any later prefix, because
        ' none of them begins with "Error inesperado".
        If traducido IsNot Nothing Then
            Return traducido
        End If

        ' This prefix and the next share "No se pudo re" but diverge at "reparar" and
        ' "reconciliar". Their order therefore does not change the result.
        traducido = TraducirPrefijoMotor(original,
            "No se pudo reparar meta.json tras el fallo: ",
            "meta.json could not be repaired after the failure: ",
            "meta.json konnte nach dem Fehler nicht repariert werden: ",
            "Impossible de réparer meta.json après l’échec : ",
            "Impossibile riparare meta.json dopo l’errore: ",
            "Não foi possível reparar meta.json após a falha: ")
        If traducido IsNot Nothing Then
            Return traducido
        End If

        traducido = TraducirPrefijoMotor(original,
            "No se pudo reconciliar meta.json tras el fallo: ",
            "meta.json could not be reconciled after the failure: ",
            "meta.json konnte nach dem Fehler nicht abgeglichen werden: ",
            "Impossible de réconcilier meta.json après l’échec : ",
            "Impossibile riconciliare meta.json dopo l’errore: ",
            "Não foi possível reconciliar meta.json após a falha: ")
        If traducido IsNot Nothing Then
            Return traducido
        End If

        ' This prefix shares only "No se pudieron " with the whole-message labels above. Those
        ' were tried first, so it is reached only by lines carrying the variable list of
        ' components.
        traducido = TraducirPrefijoMotor(original,
            "No se pudieron resolver todos los componentes aligerados: ",
            "Not all lightweight components could be resolved: ",
            "Nicht alle reduzierten Komponenten konnten aufgelöst werden: ",
            "Tous les composants allégés n’ont pas pu être résolus : ",
            "Non è stato possibile risolvere tutti i componenti alleggeriti: ",
            "Não foi possível resolver todos os componentes aligeirados: ")
        If traducido IsNot Nothing Then
            Return traducido
        End If

        ' This prefix and the unexpected-error prefix both begin with "Error " and diverge at the
        ' seventh character, so either order gives the same result.
        traducido = TraducirPrefijoMotor(original,
            "Error exportando el modelo 3D: ",
            "Error exporting the 3D model: ",
            "Fehler beim Exportieren des 3D-Modells: ",
            "Erreur lors de l’exportation du modèle 3D : ",
            "Errore durante l’esportazione del modello 3D: ",
            "Erro ao exportar o modelo 3D: ")
        If traducido IsNot Nothing Then
            Return traducido
        End If

        ' The engine name appears inside this prefix, not at the start of the line. The tag branch
        ' never strips it, and the whole start is replaced here.
        traducido = TraducirPrefijoMotor(original,
            "No se pudieron desactivar todos los efectos laterales de PRIVORIX: ",
            "Not all PRIVORIX side effects could be disabled: ",
            "Nicht alle Seiteneffekte von PRIVORIX konnten deaktiviert werden: ",
            "Tous les effets secondaires de PRIVORIX n’ont pas pu être désactivés : ",
            "Non è stato possibile disattivare tutti gli effetti collaterali di PRIVORIX: ",
            "Não foi possível desativar todos os efeitos secundários do PRIVORIX: ")
        If traducido IsNot Nothing Then
            Return traducido
        End If

        ' This prefix and the subassembly prefix below both begin with "Exportando " and then
        ' diverge. Neither can match the other's lines.
        traducido = TraducirPrefijoMotor(original,
            "Exportando plano de componente: ",
            "Exporting component drawing: ",
            "Komponentenzeichnung wird exportiert: ",
            "Exportation du plan du composant : ",
            "Esportazione della tavola del componente: ",
            "A exportar o desenho do componente: ")
        If traducido IsNot Nothing Then
            Return traducido
        End If

        ' The Spanish prefix ends in a bare space with no colon, while every translation ends in
        ' ": ". The translated line therefore shows a colon before the component name where the
        ' Spanish one has none.
        traducido = TraducirPrefijoMotor(original,
            "No se pudo exportar el plano de componente ",
            "The component drawing could not be exported: ",
            "Komponentenzeichnung konnte nicht exportiert werden: ",
            "Impossible d’exporter le plan du composant : ",
            "Impossibile esportare la tavola del componente: ",
            "Não foi possível exportar o desenho do componente: ")
        If traducido IsNot Nothing Then
            Return traducido
        End If

        ' This progress prefix ends in ": ", while the matching failure prefix two checks below
        ' ends in a bare space. They differ from the word after "Exportando" onward.
        traducido = TraducirPrefijoMotor(original,
            "Exportando subensamblaje: ",
            "Exporting subassembly: ",
            "Unterbaugruppe wird exportiert: ",
            "Exportation du sous-assemblage : ",
            "Esportazione del sottoassieme: ",
            "A exportar a submontagem: ")
        If traducido IsNot Nothing Then
            Return traducido
        End If

        ' As with the component drawing, the Spanish prefix has no colon but each translation adds
        ' one.
        traducido = TraducirPrefijoMotor(original,
            "No se pudo exportar el modelo 3D del subensamblaje ",
            "The subassembly 3D model could not be exported: ",
            "Das 3D-Modell der Unterbaugruppe konnte nicht exportiert werden: ",
            "Impossible d’exporter le modèle 3D du sous-assemblage : ",
            "Impossibile esportare il modello 3D del sottoassieme: ",
            "Não foi possível exportar o modelo 3D da submontagem: ")
        If traducido IsNot Nothing Then
            Return traducido
        End If

        ' The drawing and subassembly upload prefixes begin with "Subiendo " like the
        ' whole-message progress cases. Those full lines return earlier, so only lines with text
        ' after the colon reach here.
        traducido = TraducirPrefijoMotor(original,
            "Subiendo planos: ",
            "Uploading drawings: ",
            "Zeichnungen werden hochgeladen: ",
            "Téléversement des plans : ",
            "Caricamento delle tavole: ",
            "A carregar os desenhos: ")
        If traducido IsNot Nothing Then
            Return traducido
        End If

        traducido = TraducirPrefijoMotor(original,
            "Subiendo subensamblajes: ",
            "Uploading subassemblies: ",
            "Unterbaugruppen werden hochgeladen: ",
            "Téléversement des sous-assemblages : ",
            "Caricamento dei sottoassiemi: ",
            "A carregar as submontagens: ")
        If traducido IsNot Nothing Then
            Return traducido
        End If

        ' Only purge failures that carry detail after the colon reach this prefix. The fixed
        ' refusal line was matched in full by the Select Case.
        traducido = TraducirPrefijoMotor(original,
            "No se pudo purgar la caché de Cloudflare: ",
            "The Cloudflare cache could not be purged: ",
            "Der Cloudflare-Cache konnte nicht geleert werden: ",
            "Impossible de purger le cache Cloudflare : ",
            "Impossibile svuotare la cache di Cloudflare: ",
            "Não foi possível limpar a cache da Cloudflare: ")
        If traducido IsNot Nothing Then
            Return traducido
        End If

        ' The location of the leftover temporary files follows the colon and is left as the engine
        ' wrote it. Only the Spanish start is replaced.
        traducido = TraducirPrefijoMotor(original,
            "Quedaron archivos temporales pendientes de limpieza en: ",
            "Temporary files pending cleanup remain at: ",
            "Noch zu bereinigende temporäre Dateien befinden sich in: ",
            "Des fichiers temporaires en attente de nettoyage restent dans : ",
            "Sono rimasti file temporanei in attesa di pulizia in: ",
            "Ficaram ficheiros temporários pendentes de limpeza em: ")
        If traducido IsNot Nothing Then
            Return traducido
        End If

        ' The Spanish prefix ends partway through the account name at "ar-", and each translation
        ' ends at the same point. The text that follows the prefix then still reads as the account
        ' name.
        traducido = TraducirPrefijoMotor(original,
            "TOKEN AR activo: subiendo a la cuenta ar-",
            "AR TOKEN active: uploading to account ar-",
            "AR-TOKEN aktiv: Upload in das Konto ar-",
            "JETON AR actif : téléversement vers le compte ar-",
            "TOKEN AR attivo: caricamento nell’account ar-",
            "TOKEN AR ativo: a carregar para a conta ar-")
        ' This is the last prefix check. A line that gets past it can only be translated by one of
        ' the two start-and-end patterns that follow.
        If traducido IsNot Nothing Then
            Return traducido
        End If

        ' The file name sits between a fixed Spanish start and end. Both are stripped, and the
        ' name is placed into each language's sentence, because German puts the name first and a
        ' plain prefix swap could not do that. Example: "No se pudo subir a.pdf; no se enlazará en
        ' tree.json." is 52 characters long, the start is 17 and the end is 30, so Substring(17,
        ' 52 - 17 - 30) gives "a.pdf".
        If original.StartsWith("No se pudo subir ", StringComparison.Ordinal) AndAlso
           original.EndsWith("; no se enlazará en tree.json.", StringComparison.Ordinal) Then
            ' The end text begins with ';', which the start never contains, so the two cannot
            ' overlap. The length passed to Substring is therefore zero or more, and a line with
            ' nothing between them gives an empty name.
            Dim archivo As String =
                original.Substring("No se pudo subir ".Length,
                                   original.Length - "No se pudo subir ".Length -
                                   "; no se enlazará en tree.json.".Length)
            ' This first argument is rebuilt from the extracted name and equals the original
            ' message.
            Return Localize("No se pudo subir " & archivo & "; no se enlazará en tree.json.",
                     "Could not upload " & archivo & "; it will not be linked in tree.json.",
                     archivo & " konnte nicht hochgeladen werden und wird nicht in tree.json verknüpft.",
                     "Impossible de téléverser " & archivo & " ; il ne sera pas lié dans tree.json.",
                     "Impossibile caricare " & archivo & "; non verrà collegato in tree.json.",
                     "Não foi possível carregar " & archivo & "; não será associado em tree.json.")
        End If

        ' This uses the same start-and-end pattern, with an 11-character start. The "255 MB"
        ' figure is part of the text being matched, so if the engine reports any other limit, the
        ' message is no longer recognised and stays in Spanish. French writes the unit as "Mo".
        If original.StartsWith("El archivo ", StringComparison.Ordinal) AndAlso
           original.EndsWith(" supera el límite de subida actual de 255 MB.", StringComparison.Ordinal) Then
            ' Example: "El archivo x.glb supera el límite de subida actual de 255 MB." is 61
            ' characters long. The start is 11 and the end is 45, so Substring(11, 61 - 11 - 45)
            ' gives "x.glb".
            Dim archivo As String =
                original.Substring("El archivo ".Length,
                                   original.Length - "El archivo ".Length -
                                   " supera el límite de subida actual de 255 MB.".Length)
            ' The extracted name is placed unchanged into every language, so spaces or accents in
            ' it appear as the engine sent them. The first argument rebuilds the original line
            ' from that name.
            Return Localize("El archivo " & archivo & " supera el límite de subida actual de 255 MB.",
                     "The file " & archivo & " exceeds the current 255 MB upload limit.",
                     "Die Datei " & archivo & " überschreitet das aktuelle Upload-Limit von 255 MB.",
                     "Le fichier " & archivo & " dépasse la limite actuelle de téléversement de 255 Mo.",
                     "Il file " & archivo & " supera il limite di caricamento attuale di 255 MB.",
                     "O ficheiro " & archivo & " excede o limite atual de carregamento de 255 MB.")
        End If

        ' Any message not recognised above, including new engine texts, comes back in Spanish
        ' rather than being dropped or raising an error.
        Return original
    End Function

#End Region

#End Region

End Class
