Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

' Module1 keeps its state in shared fields and the jobs end processes by name: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tray menu's jobs (O2-O5) through Module1's own handlers, on the process stand-ins
''' SLDWORKS.exe (stubs/SolidWorks/SldworksProcess) and explorer.exe (stubs/Explorer).
''' </summary>
Public Class MenuTests

    ''' <summary>
    ''' Reaches Module1's Shared members whatever their access level.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
    ''' <summary>
    ''' The InstallDir values under this key are what the version lookups read; WOW6432Node is the
    ''' 32-bit view of HKLM on 64-bit Windows, and writing there needs administrator rights.
    ''' </summary>
    Private Const ClaveVersiones As String = "SOFTWARE\WOW6432Node\SolidWorks\IM"

    ''' <summary>
    ''' Module1 is found by name in the assembly that holds SelectVersion; GetType gives Nothing if
    ''' no type has that name.
    ''' </summary>
    Private Shared ReadOnly module1 As Type = GetType(ObdaDor.SelectVersion).Assembly.GetType("ObdaDor.Module1")
    ''' <summary>
    ''' Five levels up from the test's bin output is the repository root, under which the helper
    ''' programs are built.
    ''' </summary>
    Private Shared ReadOnly raiz As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
    Private Shared ReadOnly sldworksExe As String = Path.Combine(raiz, "stubs", "SolidWorks", "SldworksProcess", "bin", "Debug", "net48", "SLDWORKS.exe")
    Private Shared ReadOnly explorerExe As String = Path.Combine(raiz, "stubs", "Explorer", "bin", "Debug", "net48", "explorer.exe")

    Private Shared Function Llamar(nombre As String, ParamArray args As Object()) As Object
        ' The target is Nothing because every member called is Shared; an exception thrown inside
        ' comes back wrapped in TargetInvocationException.
        Return module1.GetMethod(nombre, Flags).Invoke(Nothing, args)
    End Function

    ''' <summary>Waits until exactly n processes carry the name (a started process takes its name at exec).</summary>
    Private Shared Function Procesos(nombre As String, n As Integer) As Process()
        Dim encontrados = Process.GetProcessesByName(nombre)
        ' Up to 100 tries 100 ms apart, about ten seconds; after that the last list is returned
        ' whatever its length and the caller's assert fails.
        For intento = 1 To 100
            If encontrados.Length = n Then Exit For
            Threading.Thread.Sleep(100)
            encontrados = Process.GetProcessesByName(nombre)
        Next
        Return encontrados
    End Function

    ''' <summary>Runs the call with only the given InstallDir values in the registry key, then puts back what it held.</summary>
    Private Shared Function ConVersiones(Of T)(valores As Dictionary(Of String, String), llamada As Func(Of T)) As T
        Dim key = Registry.LocalMachine.CreateSubKey(ClaveVersiones)
        ' Snapshot of every value the key held, taken before it is cleared, so Finally can write
        ' it back.
        Dim antes = key.GetValueNames().ToDictionary(Function(n) n, Function(n) key.GetValue(n))
        Try
            For Each nombre In antes.Keys : key.DeleteValue(nombre) : Next
            For Each valor In valores : key.SetValue(valor.Key, valor.Value) : Next
            Return llamada()
        Finally
            ' Runs even if the call throws: the test values go and the snapshot is restored.
            For Each nombre In key.GetValueNames() : key.DeleteValue(nombre) : Next
            For Each valor In antes : key.SetValue(valor.Key, valor.Value) : Next
            key.Close()
        End Try
    End Function

    Private Shared Function CarpetaNueva() As String
        Dim carpeta = Path.Combine(Path.GetTempPath(), "obdador-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    <Fact>
    Public Sub CloseAll_EndsEverySldworksProcess()
        Dim iniciados = {Process.Start(sldworksExe), Process.Start(sldworksExe)}
        Assert.Equal(2, Procesos("sldworks", 2).Length)

        ' Called with the sender and EventArgs a menu click would pass.
        Llamar("CloseProcessesItem_Click", Nothing, EventArgs.Empty)

        ' The processes have ended by the time the handler returns, not merely been asked to
        ' close.
        Assert.All(iniciados, Sub(p) Assert.True(p.HasExited))
        Assert.Empty(Process.GetProcessesByName("sldworks"))
    End Sub

    <Fact>
    Public Sub CloseAndRestart_WithSeveralVersions_StartsTheOneChosenInTheDialog()
        Dim carpeta = CarpetaNueva()
        Dim versiones As New Dictionary(Of String, String)
        For Each version In {"2023", "2024"}
            ' Each version folder gets SOLIDWORKS\SLDWORKS.exe, while its InstallDir value points
            ' at the version folder itself, not at the executable.
            Directory.CreateDirectory(Path.Combine(carpeta, version, "SOLIDWORKS"))
            File.Copy(sldworksExe, Path.Combine(carpeta, version, "SOLIDWORKS", "SLDWORKS.exe"))
            versiones.Add("InstallDir" & version, Path.Combine(carpeta, version))
        Next
        Dim anterior = Process.Start(sldworksExe)
        Assert.Single(Procesos("sldworks", 1))

        ' The dialog is modal: a timer in its message loop reads the list, picks 2023 and accepts.
        Dim listadas As New List(Of String)
        Dim dialogo As Form = Nothing
        ' A Forms Timer ticks on this thread's message loop, which the modal dialog runs, so it
        ' fires while the handler is blocked in the dialog.
        Dim reloj As New Timer With {.Interval = 200}
        AddHandler reloj.Tick,
            Sub(sender, e)
                ' The dialog is told apart from other open forms as the first one holding a
                ' ComboBox.
                dialogo = Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(f) f.Controls.OfType(Of ComboBox)().Any())
                If dialogo Is Nothing Then Return
                ' Stopped before acting, so a later tick cannot click a second time.
                reloj.Stop()
                Dim lista = dialogo.Controls.OfType(Of ComboBox)().Single()
                For Each item In lista.Items : listadas.Add(lista.GetItemText(item)) : Next
                ' Index 1 is 2023 because the list is newest first, as checked below.
                lista.SelectedIndex = 1
                dialogo.Controls.OfType(Of Button)().Single().PerformClick()
            End Sub
        reloj.Start()
        Dim nuevo As Process = Nothing
        Try
            ' By the time this returns the old process has ended and the dialog is closed; the new
            ' process is waited for on the next line.
            ConVersiones(versiones, Function() Llamar("RestartSolidWorksItem_Click", Nothing, EventArgs.Empty))
            nuevo = Procesos("sldworks", 1).Single()

            Assert.True(anterior.HasExited)
            Assert.Equal({"2024", "2023"}, listadas)
            Assert.True(dialogo.IsDisposed)
            ' The new process's own file path shows which copy was started.
            Assert.Equal(Path.Combine(carpeta, "2023", "SOLIDWORKS", "SLDWORKS.exe"), nuevo.MainModule.FileName)
        Finally
            reloj.Dispose()
            ' The new process is ended and awaited so its executable no longer blocks deleting the
            ' folder.
            If nuevo IsNot Nothing Then nuevo.Kill() : nuevo.WaitForExit()
            Directory.Delete(carpeta, True)
        End Try
    End Sub

    <Fact>
    Public Sub RestartPdmAndExplorer_EndsThemAndStartsExplorerFromPath()
        Dim carpeta = CarpetaNueva()
        ' A copy of the explorer program under another name gives a running EdmServer process for
        ' the handler to end.
        File.Copy(explorerExe, Path.Combine(carpeta, "EdmServer.exe"))
        Dim pdm = Process.Start(Path.Combine(carpeta, "EdmServer.exe"))
        Dim anterior = Process.Start(explorerExe)
        Assert.Single(Procesos("EdmServer", 1))
        Assert.Single(Procesos("explorer", 1))
        Dim pathAnterior = Environment.GetEnvironmentVariable("PATH")
        ' Putting the helper's folder first on PATH makes an explorer started by name resolve to
        ' this copy.
        Environment.SetEnvironmentVariable("PATH", Path.GetDirectoryName(explorerExe) & Path.PathSeparator & pathAnterior)
        Try
            Llamar("RestartPdmExplorerItem_Click", Nothing, EventArgs.Empty)

            Assert.True(pdm.HasExited)
            Assert.True(anterior.HasExited)
            Dim nuevo = Procesos("explorer", 1).Single()
            ' A different Id shows a new explorer was started rather than the old one left
            ' running.
            Assert.NotEqual(anterior.Id, nuevo.Id)
            nuevo.Kill() : nuevo.WaitForExit()
        Finally
            Environment.SetEnvironmentVariable("PATH", pathAnterior)
            Directory.Delete(carpeta, True)
        End Try
    End Sub

    <Fact>
    Public Sub Exit_FromTheMenu_RemovesTheIconAndEndsMain()
        Dim icono As NotifyIcon = Nothing
        ' Application.Idle fires once Main's message loop is running; the handler removes itself
        ' so it acts only once.
        Dim onIdle As EventHandler =
            Sub(sender, e)
                RemoveHandler Application.Idle, onIdle
                icono = DirectCast(module1.GetField("notifyIcon", Flags).GetValue(Nothing), NotifyIcon)
                ' The last menu item is the exit entry, clicked as a user would.
                icono.ContextMenuStrip.Items.OfType(Of ToolStripItem)().Last().PerformClick()
            End Sub
        AddHandler Application.Idle, onIdle

        ' Main blocks in its message loop, so returning at all means the exit click ended it.
        Llamar("Main")

        Assert.False(icono.Visible)
    End Sub

    <Theory>
    <InlineData("pt", "Exit")>
    <InlineData(Nothing, "Exit")>
    Public Sub Language_UnknownLowerCaseOrAbsentCode_FallsBackToEnglish(codigo As String, esperado As String)
        Dim key = Registry.CurrentUser.CreateSubKey("SOFTWARE\Norrevex\2\SETTINGS")
        ' Nothing stands for no language value at all, so the value is deleted rather than set.
        If codigo Is Nothing Then key.DeleteValue("language", False) Else key.SetValue("language", codigo)
        Try
            Llamar("CargarIdiomaDesdeRegistro")
            ' The texts are given in Spanish, English, Italian, German, French and Portuguese
            ' order; lowercase "pt" still gets the English one.
            Assert.Equal(esperado, Llamar("MensajePorIdioma", "Salir", "Exit", "Esci", "Beenden", "Quitter", "Sair"))
        Finally
            key.DeleteValue("language", False)
            key.Close()
        End Try
    End Sub

    <Fact>
    Public Sub InstallDirs_SkipUnparsedNamesAndMissingFolders_SameExecutableKeepsHigherVersion()
        Dim carpeta = CarpetaNueva()
        ' Empty files are enough since only their presence matters: A holds the executable in a
        ' SOLIDWORKS subfolder, B and C directly.
        For Each subcarpeta In {Path.Combine("A", "SOLIDWORKS"), "B", "C"}
            Directory.CreateDirectory(Path.Combine(carpeta, subcarpeta))
            File.WriteAllText(Path.Combine(carpeta, subcarpeta, "SLDWORKS.exe"), "")
        Next
        ' 2022 and 2024 share folder A, Beta has no year to parse, and 2023 points at a folder
        ' that does not exist.
        Dim valores As New Dictionary(Of String, String) From {
            {"InstallDir2022", Path.Combine(carpeta, "A")},
            {"InstallDir2024", Path.Combine(carpeta, "A")},
            {"InstallDir2021", Path.Combine(carpeta, "B")},
            {"InstallDirBeta", Path.Combine(carpeta, "C")},
            {"InstallDir2023", Path.Combine(carpeta, "missing")}}
        Try
            Dim rutas = ConVersiones(valores, Function() DirectCast(Llamar("ObtenerRutasSolidWorks"), Dictionary(Of String, String)))

            ' A is kept once, under 2024, the higher of its two years, with its SOLIDWORKS
            ' subfolder path; B is found directly; Beta and the missing 2023 folder drop out.
            Assert.Equal(New Dictionary(Of String, String) From {
                {"2024", Path.Combine(carpeta, "A", "SOLIDWORKS", "SLDWORKS.exe")},
                {"2021", Path.Combine(carpeta, "B", "SLDWORKS.exe")}}, rutas)
        Finally
            Directory.Delete(carpeta, True)
        End Try
    End Sub

End Class
