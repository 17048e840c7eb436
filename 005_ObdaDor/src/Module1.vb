' Runs a tray-only WinForms application whose context menu can kill SolidWorks processes, restart
' SolidWorks, or restart PDM processes and Windows Explorer. Main first reads a language code from
' the current user's registry into IDIOMA_INSTALACION. MensajePorIdioma then picks the menu,
' dialog and error texts from six translations based on that shared value. Every kill goes through
' cerrarProceso. Restarting SolidWorks reads installed versions from the local machine registry,
' finds each executable on disk, and asks the user to choose when more than one is found. The
' message loop runs without a visible main form until Exit is chosen.
Imports Microsoft.Win32
Imports System.IO
Imports System.Runtime.InteropServices
Imports SolidWorks.Interop.sldworks
Imports System.Windows
Imports System.Windows.Forms


Module Module1
    ''' <summary>
    ''' Kept at module level so ExitItem_Click can hide the same icon that Main created and placed
    ''' in the tray.
    ''' </summary>
    Private notifyIcon As NotifyIcon
    Private contextMenu As ContextMenuStrip

    ' Clave de registro donde se obtiene el idioma de instalación
    Public clave_de_registro_idioma As String = "SOFTWARE\Norrevex\2\SETTINGS"
    ''' <summary>
    ''' Two-letter code matched exactly in MensajePorIdioma; it stays "EN" unless the registry
    ''' supplies another value.
    ''' </summary>
    Public IDIOMA_INSTALACION As String = "EN"

    Sub Main()
        ' Must run before any MensajePorIdioma call below, otherwise every menu label would be
        ' built from the default "EN" regardless of the registry.
        CargarIdiomaDesdeRegistro()

        ' Esta aplicación no muestra ventanas, sólo crea un ícono en la bandeja de sistema
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' Crear el ícono de notificación
        notifyIcon = New NotifyIcon()
        contextMenu = New ContextMenuStrip()

        ' Asignar el ícono del proyecto a NotifyIcon
        notifyIcon.Icon = New System.Drawing.Icon(My.Application.Info.DirectoryPath & "\LT_64X64.ico")
        notifyIcon.Text = "Dalrelio"
        notifyIcon.Visible = True

        ' Obtener textos traducidos para el menú contextual
        Dim cerrarProcesosTexto As String = MensajePorIdioma(
            "Cerrar todos los procesos de SolidWorks",
            "Close all SolidWorks processes",
            "Chiudi tutti i processi di SolidWorks",
            "Alle SolidWorks-Prozesse schließen",
            "Fermer tous les processus de SolidWorks",
            "Fechar todos os processos do SolidWorks"
        )

        Dim cerrarReiniciarTexto As String = MensajePorIdioma(
            "Cerrar y reiniciar SolidWorks",
            "Close and restart SolidWorks",
            "Chiudi e riavvia SolidWorks",
            "SolidWorks schließen und neu starten",
            "Fermer et redémarrer SolidWorks",
            "Fechar e reiniciar o SolidWorks"
        )

        Dim reiniciarPDM_ExplorerTexto As String = MensajePorIdioma(
            "Reiniciar PDM y Explorer",
            "Restart PDM and Explorer",
            "Riavvia PDM ed Explorer",
            "PDM und Explorer neu starten",
            "Redémarrer PDM et Explorer",
            "Reiniciar PDM e Explorer"
        )

        Dim salirTexto As String = MensajePorIdioma(
            "Salir",
            "Exit",
            "Esci",
            "Beenden",
            "Quitter",
            "Sair"
        )

        ' Crear opciones del menú
        Dim closeProcessesItem As New ToolStripMenuItem(cerrarProcesosTexto)
        ' Each handler runs on the UI thread, so the tray menu stays unresponsive while a kill is
        ' waiting for processes to exit.
        AddHandler closeProcessesItem.Click, AddressOf CloseProcessesItem_Click
        Dim restartSolidWorksItem As New ToolStripMenuItem(cerrarReiniciarTexto)
        AddHandler restartSolidWorksItem.Click, AddressOf RestartSolidWorksItem_Click
        Dim restartPdmExplorerItem As New ToolStripMenuItem(reiniciarPDM_ExplorerTexto)
        AddHandler restartPdmExplorerItem.Click, AddressOf RestartPdmExplorerItem_Click
        Dim exitItem As New ToolStripMenuItem(salirTexto)
        AddHandler exitItem.Click, AddressOf ExitItem_Click

        ' Añadir opciones al menú contextual
        contextMenu.Items.Add(closeProcessesItem)
        contextMenu.Items.Add(restartSolidWorksItem)
        contextMenu.Items.Add(restartPdmExplorerItem)
        ' The separator keeps Exit apart from the three actions above it.
        contextMenu.Items.Add(New ToolStripSeparator())
        contextMenu.Items.Add(exitItem)

        ' Asignar el menú al NotifyIcon
        notifyIcon.ContextMenuStrip = contextMenu

        ' Crear el formulario principal oculto
        Dim formularioOculto As New Form()
        formularioOculto.WindowState = FormWindowState.Minimized
        formularioOculto.ShowInTaskbar = False

        ' No ocultamos la aplicación para permitir que NotifyIcon gestione el evento
        Application.Run()
    End Sub

    ''' <summary>
    ''' All three paths leave a value: the stored "language" value, "EN" when the key does not
    ''' exist, and "EN" when opening or reading throws. OpenSubKey with only a name opens the key
    ''' read-only.
    ''' </summary>
    Private Sub CargarIdiomaDesdeRegistro()
        Try
            ' Acceder a la clave de registro con la propiedad 'language'
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(clave_de_registro_idioma)
            If key IsNot Nothing Then
                ' The default applies only when the value name is absent; ToString turns a
                ' non-string value into text, e.g. a DWORD 1 becomes "1", which matches no case in
                ' MensajePorIdioma and so yields English.
                Dim idioma = key.GetValue("language", "EN").ToString() ' Si no existe, default a "EN"
                IDIOMA_INSTALACION = idioma
                key.Close()
            Else
                IDIOMA_INSTALACION = "EN"
            End If
        Catch ex As Exception
            ' En caso de error en acceso, default a inglés
            IDIOMA_INSTALACION = "EN"
        End Try
    End Sub

    ' Función para obtener el mensaje traducido según el idioma
    Private Function MensajePorIdioma(es As String, en As String, it As String, de As String, fr As String, pt As String) As String
        ' Arguments arrive in the fixed order es, en, it, de, fr, pt, and every caller must keep
        ' that order. With IDIOMA_INSTALACION = "FR" the fifth argument is returned; an unlisted
        ' code such as "JA" returns the second, English one.
        Select Case IDIOMA_INSTALACION
            Case "ES"
                Return es
            Case "EN"
                Return en
            Case "IT"
                Return it
            Case "DE"
                Return de
            Case "FR"
                Return fr
            Case "PT"
                Return pt
            Case Else
                Return en ' Default a inglés si no está definido el idioma
        End Select
    End Function

    ''' <summary>
    ''' Kills every running process whose name, without extension, matches proceso, and waits for
    ''' each one to exit. An error on one process is ignored and the loop goes on; an error while
    ''' listing is also swallowed, so the method returns normally even when nothing was killed. With
    ''' zero matches the loop does nothing.
    ''' </summary>
    Public Sub cerrarProceso(proceso As String)
        Try
            Dim processes() As Process = System.Diagnostics.Process.GetProcessesByName(proceso)

            For Each proc As Process In processes
                Try
                    proc.Kill()
                    ' Waiting here means RestartSolidWorksItem_Click starts the new instance only
                    ' after the old process has ended.
                    proc.WaitForExit()
                Catch ex As Exception
                Finally
                    ' Releases the process handle whether Kill succeeded or failed.
                    proc.Dispose()
                End Try
            Next

        Catch ex As Exception

        End Try
    End Sub

    ' Funciones de los elementos del menú
    Private Sub CloseProcessesItem_Click(sender As Object, e As EventArgs)
        Try
            ' "sldworks" is the process name of the SolidWorks executable, given without ".exe" as
            ' GetProcessesByName requires.
            cerrarProceso("sldworks")
        Catch ex As Exception
            Dim errorClosingMessage As String = MensajePorIdioma(
                "Error al cerrar SolidWorks: ",
                "Error closing SolidWorks: ",
                "Errore durante la chiusura di SolidWorks: ",
                "Fehler beim Schließen von SolidWorks: ",
                "Erreur lors de la fermeture de SolidWorks: ",
                "Erro ao fechar o SolidWorks: "
            )
            MessageBox.Show(errorClosingMessage & ex.Message)
        End Try
    End Sub

    Private Sub RestartSolidWorksItem_Click(sender As Object, e As EventArgs)
        Try
            ' Kill first, then launch, so the fresh instance does not start alongside the old
            ' ones.
            cerrarProceso("sldworks")
            IniciarSolidWorks()
        Catch ex As Exception
            Dim errorRestartingMessage As String = MensajePorIdioma(
                "Error al reiniciar SolidWorks: ",
                "Error restarting SolidWorks: ",
                "Errore durante il riavvio di SolidWorks: ",
                "Fehler beim Neustart von SolidWorks: ",
                "Erreur lors du redémarrage de SolidWorks: ",
                "Erro ao reiniciar o SolidWorks: "
            )
            MessageBox.Show(errorRestartingMessage & ex.Message)
        End Try
    End Sub

    Private Sub RestartPdmExplorerItem_Click(sender As Object, e As EventArgs)
        Try
            ' A message appears only for exceptions that escape ReiniciarPDMYExplorer; failures
            ' inside its own Try blocks stay silent.
            ReiniciarPDMYExplorer()
        Catch ex As Exception
            Dim errorRestartingPDMMessage As String = MensajePorIdioma(
                "Error al reiniciar PDM y Explorer: ",
                "Error restarting PDM and Explorer: ",
                "Errore durante il riavvio di PDM ed Explorer: ",
                "Fehler beim Neustart von PDM und Explorer: ",
                "Erreur lors du redémarrage de PDM et Explorer: ",
                "Erro ao reiniciar o PDM e Explorer: "
            )
            MessageBox.Show(errorRestartingPDMMessage & ex.Message)
        End Try
    End Sub

    Private Sub ReiniciarPDMYExplorer()
        ' The names carry an extension that is stripped before lookup, e.g. "EdmSer~1.exe" is
        ' searched as "EdmSer~1". Each name has its own Try, so one failure does not stop the
        ' rest.
        Dim procesosPDM() As String = {"ViewServer.exe", "ConisioAdmin.exe", "Search.exe", "InBox.exe", "EdmServer.exe", "EdmSer~1.exe"}

        For Each proceso In procesosPDM
            Try
                ' GetProcessesByName espera el nombre sin extensión
                cerrarProceso(Path.GetFileNameWithoutExtension(proceso))
            Catch ex As Exception
            End Try
        Next

        Try
            ' Killing explorer removes the desktop shell and taskbar until the Start call below
            ' launches it again.
            cerrarProceso("explorer")
        Catch ex As Exception
        End Try

        Try
            ' Process.Start can return Nothing, hence the null-conditional Dispose. The new
            ' process is not tracked, so its handle is released at once.
            Process.Start("explorer.exe")?.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ' Función para iniciar SolidWorks
    Private Sub IniciarSolidWorks()
        ' Chooses by how many installations were found. With none it falls back to a fixed default
        ' path, with one it starts it directly, and with several it asks via
        ' MostrarSeleccionDeVersion. An empty answer, from a dialog closed without OK, starts
        ' nothing.
        Try
            Dim versiones As Dictionary(Of String, String) = ObtenerRutasSolidWorks()

            If versiones.Count = 0 Then
                Dim rutaSolidWorks As String = "C:\Program Files\Dassault Systemes\SOLIDWORKS 3DEXPERIENCE\SOLIDWORKS\sldworks.exe"
                ' The fixed path is launched only if the file exists; otherwise the user gets a
                ' localized not-found message.
                If File.Exists(rutaSolidWorks) Then
                    Process.Start(rutaSolidWorks)?.Dispose()
                Else
                    Dim solidworksNotFoundMessage As String = MensajePorIdioma(
                        "No se pudo encontrar la instalación de SolidWorks.",
                        "Could not find the SolidWorks installation.",
                        "Impossibile trovare l'installazione di SolidWorks.",
                        "SolidWorks-Installation konnte nicht gefunden werden.",
                        "Impossible de trouver l'installation de SolidWorks.",
                        "Não foi possível encontrar a instalação do SolidWorks."
                    )
                    MessageBox.Show(solidworksNotFoundMessage)
                End If
            ElseIf versiones.Count = 1 Then
                ' Si solo hay una versión, iniciarla directamente
                Process.Start(versiones.Values.First())?.Dispose()
            Else
                ' Mostrar el formulario para seleccionar la versión
                Dim rutaVersion As String = MostrarSeleccionDeVersion(versiones)

                ' Si se seleccionó una versión, iniciarla
                If Not String.IsNullOrEmpty(rutaVersion) Then
                    Try
                        ' A launch failure for the chosen version is caught here, so the outer
                        ' localized error message is not shown for it.
                        Process.Start(rutaVersion)?.Dispose()
                    Catch ex As Exception

                    End Try

                End If
            End If
        Catch ex As Exception
            Dim errorStartingMessage As String = MensajePorIdioma(
                "Error al iniciar SolidWorks: ",
                "Error starting SolidWorks: ",
                "Errore durante l'avvio di SolidWorks: ",
                "Fehler beim Starten von SolidWorks: ",
                "Erreur lors du démarrage de SolidWorks: ",
                "Erro ao iniciar o SolidWorks: "
            )
            MessageBox.Show(errorStartingMessage & ex.Message)
        End Try
    End Sub

    ' Función para obtener las rutas de las versiones instaladas de SolidWorks
    Private Function ObtenerRutasSolidWorks() As Dictionary(Of String, String)
        ' Maps version number text to the full path of the SolidWorks executable. The result is
        ' empty when the key is missing or no path resolves; after a registry error it holds only
        ' the entries added before the exception.
        Dim versiones As New Dictionary(Of String, String)

        Try
            ' Acceder al registro de Windows para encontrar las rutas de instalación de SolidWorks
            Dim localMachineKey As RegistryKey
            Dim solidWorksImKey As RegistryKey

            localMachineKey = Registry.LocalMachine
            ' The WOW6432Node path reads the 32-bit registry view on a 64-bit system.
            solidWorksImKey = localMachineKey.OpenSubKey("SOFTWARE\WOW6432Node\SolidWorks\IM")

            If solidWorksImKey IsNot Nothing Then

                ' Lista para almacenar las versiones encontradas
                Dim versions As New List(Of KeyValuePair(Of String, Integer))

                ' Obtener los valores que empiezan con "InstallDir"
                For Each valueName In solidWorksImKey.GetValueNames()
                    ' Filtramos solo los valores que comienzan con "InstallDir"
                    If valueName.StartsWith("InstallDir") Then
                        ' Extraer el número de versión
                        Dim version As Integer
                        ' The number comes from the value name, e.g. "InstallDir2024" leaves
                        ' "2024" and parses to 2024; a name such as "InstallDirX" fails TryParse
                        ' and is skipped.
                        If Integer.TryParse(valueName.Replace("InstallDir", ""), version) Then
                            versions.Add(New KeyValuePair(Of String, Integer)(valueName, version))
                        End If
                    End If
                Next

                ' Ordenar las versiones de mayor a menor
                versions = versions.OrderByDescending(Function(x) x.Value).ToList()

                ' Validar rutas y filtrar duplicados
                For Each entry In versions
                    ' If the value has disappeared, GetValue returns Nothing and ToString throws;
                    ' the outer Catch then returns whatever was collected up to that point.
                    Dim ruta As String = solidWorksImKey.GetValue(entry.Key).ToString()

                    If Not String.IsNullOrEmpty(ruta) Then
                        Dim executablePath As String = BuscarSLDWORKSEnSubcarpetas(ruta)

                        ' Because entries are handled highest version first, when 2023 and 2024
                        ' resolve to the same executable only 2024 is kept. Installations whose
                        ' folder yields no executable are left out.
                        If Not String.IsNullOrEmpty(executablePath) AndAlso Not versiones.ContainsValue(executablePath) Then
                            versiones.Add(entry.Value.ToString(), executablePath)
                        End If
                    End If
                Next

            End If

        Catch ex As Exception
        End Try

        Return versiones
    End Function

    Private Function BuscarSLDWORKSEnSubcarpetas(directorioBase As String) As String
        Try

            ' Searches the install directory and all its subfolders, and the first match found is
            ' returned. Any error, such as a missing directory or denied access, yields
            ' String.Empty, which the caller treats as not found.
            Dim archivos As String() = Directory.GetFiles(directorioBase, "SLDWORKS.exe", SearchOption.AllDirectories)

            For Each archivo As String In archivos
                Return archivo
            Next

        Catch ex As Exception

        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Creates a SolidWorks COM instance with UserControl set to False and user preference toggle
    ''' 706 set off. Load failures are rethrown as general exceptions with Spanish messages, one for
    ''' each of missing file, COM error and bad image format, and the original is kept as
    ''' InnerException.
    ''' </summary>
    Private Function CreateSession() As SldWorks
        Try
            ' Crear la instancia de SOLIDWORKS
            Dim swApp As New SldWorksClass With {.UserControl = False}
            swApp.SetUserPreferenceToggle(706, False)
            Dim id As Integer = swApp.GetProcessID()

            Return swApp
        Catch ex As FileNotFoundException
            Throw New Exception("No se ha podido encontrar SOLIDWORKS.", ex)
        Catch ex As COMException
            Throw New Exception("Versión incorrecta de SOLIDWORKS.", ex)
        Catch ex As BadImageFormatException
            Throw New Exception("Instalación incorrecta de SOLIDWORKS.", ex)
        End Try
    End Function

    ' Función para mostrar el formulario de selección de versión
    Private Function MostrarSeleccionDeVersion(versiones As Dictionary(Of String, String)) As String
        ' Crear el formulario de selección de versión
        Dim seleccionVersionForm As New Form()

        ' The dialog title and button text follow the installation language like the tray menu.
        Dim selectVersionTexto As String = MensajePorIdioma(
            "Seleccionar versión",
            "Select version",
            "Selezionare la versione",
            "Version auswählen",
            "Sélectionner la version",
            "Selecionar versão"
        )

        Dim aceptarTexto As String = MensajePorIdioma(
            "Aceptar",
            "Accept",
            "Accettare",
            "Akzeptieren",
            "Accepter",
            "Aceitar"
        )

        seleccionVersionForm.Text = selectVersionTexto
        seleccionVersionForm.Width = 300
        seleccionVersionForm.Height = 150
        ' FixedDialog keeps the small hand-placed layout from being resized.
        seleccionVersionForm.FormBorderStyle = FormBorderStyle.FixedDialog
        seleccionVersionForm.StartPosition = FormStartPosition.CenterScreen
        seleccionVersionForm.BackColor = System.Drawing.Color.White

        ' Crear el ComboBox de selección de versión
        Dim versionComboBox As New ComboBox()
        versionComboBox.Left = 50
        versionComboBox.Top = 20
        versionComboBox.Width = 200

        ' Ajustes del lista de versiones dentro del combobox
        versionComboBox.DataSource = New BindingSource(
                versiones.OrderByDescending(Function(entry) entry.Key).Select(Function(entry) entry).ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value),
                Nothing
                )
        ' The combo lists the dictionary's KeyValuePair items sorted by key text descending, e.g.
        ' "2024" before "2023", so the newest version is preselected. It shows Key (the version)
        ' and holds Value (the executable path).
        versionComboBox.DisplayMember = "Key"
        versionComboBox.ValueMember = "Value"

        ' Crear el botón de aceptar
        Dim aceptarBoton As New Button()
        aceptarBoton.Text = aceptarTexto
        aceptarBoton.Width = 80
        aceptarBoton.Top = 60
        ' Clicking closes the modal form with OK; as AcceptButton it also answers the Enter key.
        aceptarBoton.DialogResult = DialogResult.OK
        aceptarBoton.Left = 110

        ' Agregar el ComboBox y el botón al formulario
        seleccionVersionForm.Controls.Add(versionComboBox)
        seleccionVersionForm.Controls.Add(aceptarBoton)

        ' Establecer el botón Aceptar como el valor predeterminado
        seleccionVersionForm.AcceptButton = aceptarBoton

        ' Mostrar el formulario (y liberarlo al cerrarse)
        Using seleccionVersionForm
            ' ShowDialog blocks until the form closes. Closing with the window's X gives Cancel
            ' and so an empty string. The cast works because the combo items are the dictionary's
            ' pairs, and Using disposes the form and its controls after either return.
            If seleccionVersionForm.ShowDialog() = DialogResult.OK Then
                ' Si se presionó OK, obtener el valor seleccionado
                Return CType(versionComboBox.SelectedItem, KeyValuePair(Of String, String)).Value
            Else
                Return String.Empty
            End If
        End Using
    End Function

    ''' <summary>
    ''' Hiding the icon first keeps a stale icon from lingering in the tray. Application.Exit ends
    ''' the loop that Application.Run started in Main.
    ''' </summary>
    Private Sub ExitItem_Click(sender As Object, e As EventArgs)
        notifyIcon.Visible = False
        Application.Exit()
    End Sub
End Module
