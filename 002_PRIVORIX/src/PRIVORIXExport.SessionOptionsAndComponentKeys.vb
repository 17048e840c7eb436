' Drives a SolidWorks session for the export: it opens files through a document specification,
' restarts the application by killing running processes and creating a COM instance, and checks
' the machine's registered serial number against an allowed list. It also builds string keys for
' assembly components. The geometry key combines file path, configuration and occurrence path. The
' reuse key drops the occurrence path and appends an appearance signature chosen by
' UsarTexturasNivelEnsamblaje, so equal instances can share one key. Finally it searches for a
' gltf-transform command and builds a redirected ProcessStartInfo for it, recording the search
' outcome in LastDracoCliPath and LastDracoWasFound.
Imports Microsoft.Win32
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports System.Web.Script.Serialization
Imports System.Globalization

Partial Public Class PRIVORIXExport

    ''' <summary>
    ''' Null or empty arguments throw; any later failure is caught at the end and reported as a
    ''' Nothing result with errorMessage filled in, otherwise the opened model is wrapped in a
    ''' SolidWorksFile.
    ''' </summary>
    Public Function OpenSolidWorksFile(ByVal swApp As SldWorks, ByVal filePath As String, Optional ByVal silent As Boolean = True,
                               Optional ByRef errorMessage As String = "") As SolidWorksFile
        If swApp Is Nothing Then
            Throw New ArgumentNullException(NameOf(swApp), "La instancia de SolidWorks no puede ser nula.")
        End If

        If String.IsNullOrEmpty(filePath) Then
            Throw New ArgumentException("La ruta del archivo no puede ser nula o vacía.", NameOf(filePath))
        End If

        ' Asegurarse de que SolidWorks está visible si es necesario
        Try
            ' If setting Visible fails, the application is restarted as "2023", which
            ' StartSolidWorks maps to ProgID suffix 31 ((2023 - 2000) + 8). Because swApp is
            ' ByVal, only this call uses the new instance.
            swApp.Visible = True
        Catch ex As Exception
            ' Si falla, intentar iniciar SolidWorks
            swApp = StartSolidWorks("2023")
        End Try

        Try
            ' Crear una DocumentSpecification
            Dim docSpec As DocumentSpecification = TryCast(swApp.GetOpenDocSpec(filePath), DocumentSpecification)
            ' TryCast gives Nothing when GetOpenDocSpec returns another type; the throw is caught
            ' by the outer handler and becomes the Nothing return.
            If docSpec Is Nothing Then
                Throw New InvalidOperationException($"No se pudo crear el DocumentSpecification para el archivo: {filePath}")
            End If

            ' Configurar el documento 
            docSpec.Silent = silent
            docSpec.LoadModel = True

            ' Abrir el documento
            Dim swModel As ModelDoc2 = swApp.OpenDoc7(docSpec)
            If swModel Is Nothing Then
                Throw New InvalidOperationException($"No se pudo abrir el documento: {filePath}")
            End If

            Dim errorActivate As Integer = 0
            Try
                ' Any activation failure, including the explicit throw below, is absorbed by the
                ' inner Catch, so a model that opened but could not be activated is still
                ' returned.
                Dim swActivado As ModelDoc2 = CType(swApp.ActivateDoc2(filePath, False, errorActivate), ModelDoc2)
                If swActivado Is Nothing Then
                    Throw New InvalidOperationException($"No se pudo activar el documento: {filePath}")
                End If
            Catch ex As Exception
                ' The document is open all the same: the opened model is returned.
            End Try

            Return New SolidWorksFile(swModel)

        Catch ex As Exception
            ' The message goes both to the ByRef argument and to the console, so callers that omit
            ' the optional argument only see the console line and the Nothing result.
            errorMessage = $"Error al abrir el archivo: {filePath}. Detalles: {ex.Message}"
            Console.WriteLine(errorMessage)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every running process named sldworks is killed before the new instance is created. A numeric
    ''' version selects a versioned ProgID, while an empty or non-numeric value falls back to the
    ''' unversioned one.
    ''' </summary>
    Public Function StartSolidWorks(Optional ByVal versionSW As String = "") As SldWorks
        Dim swApp As SldWorks = Nothing

        Try
            ' Matar cualquier instancia de SolidWorks en ejecución
            CloseProcess("sldworks")

            ' Determinar qué versión de SolidWorks iniciar
            Dim yearSW As Integer
            If Not String.IsNullOrEmpty(versionSW) AndAlso Integer.TryParse(versionSW, yearSW) Then
                ' Worked example: "2019" gives (2019 - 2000) + 8 = 27, so the ProgID is
                ' "SldWorks.Application.27".
                Dim swVersion As Integer = (yearSW - 2000) + 8 '2019 --> 27 '2020 --> 28 etcc
                swApp = CType(CreateObject($"SldWorks.Application.{swVersion}"), SldWorks)
            Else
                ' Si no se especifica una versión crear una nueva instancia ya que por que esta no se cierra
                swApp = CType(CreateObject("SldWorks.Application"), SldWorks)
            End If

            ' Hacer SolidWorks visible
            swApp.Visible = True

            Return swApp
        Catch ex As Exception
            ' Any failure, such as a ProgID that is not registered, is rethrown with the original
            ' exception kept as the inner exception.
            Throw New Exception($"Error al iniciar SolidWorks: {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' Each match is killed and then waited on, so the following CreateObject runs only after the
    ''' old processes have exited. An exception stops the loop at the failing process and is only
    ''' logged.
    ''' </summary>
    Private Sub CloseProcess(ByVal processName As String)
        Try
            ' Obtener todos los procesos con el nombre deseado
            Dim processes As Process() = Process.GetProcessesByName(processName)
            For Each proc As Process In processes
                proc.Kill()
                proc.WaitForExit()
            Next
        Catch ex As Exception
            Console.WriteLine($"Error al cerrar el proceso {processName}: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the serial number read from HKEY_LOCAL_MACHINE appears in
    ''' licenciasPermitidas. A registry error shows a message box and returns False.
    ''' </summary>
    Public Function ComprobarAcceso() As Boolean
        ' Ruta, nombre de la clave del registro y número de serie de mi licencia
        Dim registryPath As String = "SOFTWARE\SolidWorks\Security"
        Dim keyName As String = "Serial Number"
        Dim numeroSerieLicencia As String = ""

        Try
            ' Abrir la clave de registro
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(registryPath)
                If key IsNot Nothing Then
                    ' Obtener el valor de la clave del registro
                    numeroSerieLicencia = key.GetValue(keyName, "").ToString()
                End If
            End Using

            ' Comprobar si el número de serie obtenido está en la lista de licencias permitidas
            If licenciasPermitidas.Contains(numeroSerieLicencia) Then
                ' ----------  Ejecucion permitida ---------- 
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Manejo de errores al acceder al registro
            MessageBox.Show("Error al leer el número de serie de SolidWorks: " & ex.Message, "Error",
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' When True, reuse keys embed assembly-level render materials and the inherited material; when
    ''' False, they all use the fixed marker "appearance:piece-level".
    ''' </summary>
    Public Property UsarTexturasNivelEnsamblaje As Boolean

    Public Property ExportarMaterialesLigeroSinTexturas As Boolean

    Public Property ExportarTexturasColorBaseSinMapasPBR As Boolean

    Public Property ModeloContextoEnsamblajeRaiz As ModelDoc2

    Public Property ComponenteContextoEnsamblajeRaiz As Component2

    ''' <summary>
    ''' Sixteen values with ones at indices 0, 5, 10 and 15 and zeros elsewhere.
    ''' </summary>
    Private Function CreateIdentityMatrix() As List(Of Single)
        Return New List(Of Single) From {
            1F, 0F, 0F, 0F,
            0F, 1F, 0F, 0F,
            0F, 0F, 1F, 0F,
            0F, 0F, 0F, 1F
        }
    End Function

    ''' <summary>
    ''' Compares element by element with tolerance 0.0001. For example, 1.00005 at index 0 still
    ''' counts as identity, while 1.0002 does not. Nothing, or a count other than 16, returns False.
    ''' </summary>
    Private Function IsIdentityMatrix(ByVal matrix As List(Of Single)) As Boolean
        Dim identityMatrix As List(Of Single) = CreateIdentityMatrix()

        If matrix Is Nothing OrElse matrix.Count <> identityMatrix.Count Then
            Return False
        End If

        For index As Integer = 0 To identityMatrix.Count - 1
            If Math.Abs(matrix(index) - identityMatrix(index)) > 0.0001F Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Walks upward through GetParent, inserting each Name2 at the front so the result reads root
    ''' first; a part "P-1" under "Sub-1" gives "Sub-1/P-1". A name read that throws ends the walk
    ''' with what was collected.
    ''' </summary>
    Private Function BuildComponentOccurrencePath(ByVal swComp As Component2) As String
        Dim pathParts As New List(Of String)
        Dim current As Component2 = swComp

        While current IsNot Nothing
            Try
                pathParts.Insert(0, current.Name2)
            Catch
                Exit While
            End Try

            Try
                current = current.GetParent()
            Catch
                current = Nothing
            End Try
        End While

        ' Reached only when the very first Name2 read failed.
        If pathParts.Count = 0 Then
            Return swComp.Name2
        End If

        Return String.Join("/", pathParts)
    End Function

    ''' <summary>
    ''' Produces "file|configuration|occurrence path". The occurrence path keeps two instances of
    ''' the same file and configuration distinct. Without a component path it falls back to the
    ''' model's path, then its title, then the occurrence path. Any exception yields Name2 alone.
    ''' </summary>
    Private Function GetComponentGeometryKey(ByVal swComp As Component2) As String
        Try
            Dim componentPath As String = swComp.GetPathName()
            Dim referencedConfiguration As String = swComp.ReferencedConfiguration
            Dim occurrencePath As String = BuildComponentOccurrencePath(swComp)

            If Not String.IsNullOrWhiteSpace(componentPath) Then
                Return $"{componentPath}|{referencedConfiguration}|{occurrencePath}"
            End If

            Dim componentManaged As String = ""
            Try
                Dim modelDoc As ModelDoc2 = CType(swComp.GetModelDoc2(), ModelDoc2)
                If modelDoc IsNot Nothing Then
                    Dim modelPath As String = modelDoc.GetPathName()
                    If Not String.IsNullOrWhiteSpace(modelPath) Then
                        componentManaged = modelPath
                    Else
                        componentManaged = modelDoc.GetTitle()
                    End If
                End If
            Catch
            End Try

            If String.IsNullOrWhiteSpace(componentManaged) Then
                componentManaged = occurrencePath
            End If

            Return $"{componentManaged}|{referencedConfiguration}|{occurrencePath}"
        Catch
            Return swComp.Name2
        End Try
    End Function

    ''' <summary>
    ''' Unlike the geometry key there is no occurrence path, so instances with equal file,
    ''' configuration and appearance signature share a key, e.g.
    ''' "C:\p\a.sldprt|Default|appearance:piece-level". A missing path or configuration, or any
    ''' error, returns "".
    ''' </summary>
    Private Function GetComponentReuseKey(ByVal swComp As Component2, Optional ByVal inheritedAssemblyMaterial As MaterialDescriptor = Nothing) As String
        Try
            Dim componentPath As String = swComp.GetPathName()
            Dim referencedConfiguration As String = swComp.ReferencedConfiguration

            If String.IsNullOrWhiteSpace(componentPath) OrElse String.IsNullOrWhiteSpace(referencedConfiguration) Then
                Return ""
            End If

            Dim appearanceSignature As String = If(UsarTexturasNivelEnsamblaje, GetAssemblyLevelComponentAppearanceSignature(swComp, inheritedAssemblyMaterial), "appearance:piece-level")
            Return $"{componentPath}|{referencedConfiguration}|{appearanceSignature}"
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Produces "appearance:assembly:" followed by "file|id1|id2|color" entries joined with ";" in
    ''' the order GetRenderMaterials2 returned them, then "|inherited:" plus the material signature.
    ''' With no usable render material the prefix is "appearance:none".
    ''' </summary>
    Private Function GetAssemblyLevelComponentAppearanceSignature(ByVal swComp As Component2, Optional ByVal inheritedAssemblyMaterial As MaterialDescriptor = Nothing) As String
        Try
            If swComp Is Nothing Then
                Return "appearance:none"
            End If

            Dim componentModel As ModelDoc2 = CType(swComp.GetModelDoc2(), ModelDoc2)
            Dim displayStateNames As Object = GetDisplayStateNamesForModel(componentModel)

            Dim renderMaterialsRaw As Object = Nothing
            Try
                renderMaterialsRaw = swComp.GetRenderMaterials2(1, displayStateNames)
            Catch
            End Try

            Dim renderMaterials As Object() = ConvertVariantArrayToObjectArray(renderMaterialsRaw)
            If renderMaterials.Length = 0 Then
                Return "appearance:none|inherited:" & GetMaterialSignature(inheritedAssemblyMaterial)
            End If

            Dim appearanceParts As New List(Of String)

            For Each rawMaterial As Object In renderMaterials
                Dim renderMaterial As RenderMaterial = TryCast(rawMaterial, RenderMaterial)
                ' Entries that are not RenderMaterial are skipped; if all are skipped, the count
                ' check below returns the none form.
                If renderMaterial Is Nothing Then
                    Continue For
                End If

                Dim fileName As String = ""
                Try
                    fileName = renderMaterial.FileName
                Catch
                End Try

                Dim matId1 As Integer = 0
                Dim matId2 As Integer = 0
                Try
                    ' Both IDs stay 0 when GetMaterialIds fails, so such materials still
                    ' contribute an entry.
                    renderMaterial.GetMaterialIds(matId1, matId2)
                Catch
                End Try

                Dim primaryColor As String = TryGetAppearancePrimaryColor(renderMaterial)
                appearanceParts.Add($"{fileName}|{matId1}|{matId2}|{primaryColor}")
            Next

            If appearanceParts.Count = 0 Then
                Return "appearance:none|inherited:" & GetMaterialSignature(inheritedAssemblyMaterial)
            End If

            Return "appearance:assembly:" & String.Join(";", appearanceParts) & "|inherited:" & GetMaterialSignature(inheritedAssemblyMaterial)
        Catch
            Return "appearance:none|inherited:" & GetMaterialSignature(inheritedAssemblyMaterial)
        End Try
    End Function

    ''' <summary>
    ''' Uses the invariant culture so the decimal separator is "." on every system locale. Colours
    ''' get six decimals and alpha, metallic and roughness four; for example 0.25 with F6 becomes
    ''' "0.250000". Nothing gives "none".
    ''' </summary>
    Private Function GetMaterialSignature(ByVal material As MaterialDescriptor) As String
        If material Is Nothing Then
            Return "none"
        End If

        Return String.Format(CultureInfo.InvariantCulture, "{0}|{1:F6}|{2:F6}|{3:F6}|{4:F4}|{5:F4}|{6:F4}",
                             NormalizeMaterialName(material.Name, material), Clamp01(material.R), Clamp01(material.G), Clamp01(material.B),
                             Clamp01(material.Alpha), Clamp01(material.Metallic), Clamp01(material.Roughness))
    End Function

    ''' <summary>
    ''' Only the first render material is used. It prefers the lower-cased file name, then
    ''' "appearance:id:id1:id2", then "appearance:generic". A missing model or material gives
    ''' "appearance:none". Any exception, including DirectCast on a result that is not an Object
    ''' array, gives "appearance:error".
    ''' </summary>
    Private Function GetComponentAppearanceSignature(ByVal swComp As Component2) As String
        Try
            Dim componentModel As ModelDoc2 = CType(swComp.GetModelDoc2(), ModelDoc2)
            If componentModel Is Nothing Then
                Return "appearance:none"
            End If

            Dim displayStateNames As Object = GetDisplayStateNamesForModel(componentModel)
            Dim renderMaterialsRaw As Object = Nothing

            Try
                ' If the component-level call throws, the model's own extension is asked instead,
                ' with Nothing for the display states.
                renderMaterialsRaw = swComp.GetRenderMaterials2(1, displayStateNames)
            Catch
                Try
                    renderMaterialsRaw = componentModel.Extension.GetRenderMaterials2(1, Nothing)
                Catch
                End Try
            End Try

            Dim materials As Object() = DirectCast(renderMaterialsRaw, Object())
            If materials Is Nothing OrElse materials.Length = 0 Then
                Return "appearance:none"
            End If

            Dim renderMaterial As RenderMaterial = TryCast(materials(0), RenderMaterial)
            If renderMaterial Is Nothing Then
                Return "appearance:none"
            End If

            Dim fileName As String = ""
            Try
                fileName = renderMaterial.FileName
            Catch
            End Try

            If Not String.IsNullOrWhiteSpace(fileName) Then
                ' Lower-casing makes paths that differ only in letter case produce the same
                ' signature.
                Return "appearance:file:" & fileName.ToLowerInvariant()
            End If

            Try
                Dim matId1 As Integer = 0
                Dim matId2 As Integer = 0
                renderMaterial.GetMaterialIds(matId1, matId2)
                Return $"appearance:id:{matId1}:{matId2}"
            Catch
            End Try

            Return "appearance:generic"
        Catch
            Return "appearance:error"
        End Try
    End Function

    ''' <summary>
    ''' Candidates are checked in this order: the PLOTT3D_DRACO_CLI environment variable, then three
    ''' relative locations under each search root and its ancestors, then npm under ApplicationData.
    ''' The first file that exists wins; its path is also stored in LastDracoCliPath and
    ''' LastDracoWasFound.
    ''' </summary>
    Private Function FindDracoCliPath() As String
        Dim candidateFiles As New List(Of String)
        Dim candidateSearchRoots As New List(Of String)
        Dim candidateAbsoluteSearchRoots As New List(Of String)
        Try
            Dim envPath As String = System.Environment.GetEnvironmentVariable("PLOTT3D_DRACO_CLI")
            If Not String.IsNullOrWhiteSpace(envPath) Then
                candidateFiles.Add(envPath)
            End If
        Catch
        End Try

        Try
            candidateSearchRoots.Add(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location))
        Catch
        End Try

        Try
            candidateSearchRoots.Add(System.Environment.CurrentDirectory)
        Catch
        End Try

        Try
            candidateSearchRoots.Add(System.AppDomain.CurrentDomain.BaseDirectory)
        Catch
        End Try

        Try
            Dim processPath As String = Process.GetCurrentProcess().MainModule.FileName
            If Not String.IsNullOrWhiteSpace(processPath) Then
                candidateSearchRoots.Add(Path.GetDirectoryName(processPath))
            End If
        Catch
        End Try

        Try
            For Each asm As Assembly In System.AppDomain.CurrentDomain.GetAssemblies()
                Dim asmPath As String = ""
                Try
                    asmPath = asm.Location
                Catch
                End Try
                If Not String.IsNullOrWhiteSpace(asmPath) Then
                    candidateSearchRoots.Add(Path.GetDirectoryName(asmPath))
                End If
            Next
        Catch
        End Try

        ' Blank roots are dropped and GetFullPath normalises the rest. The next step removes
        ' duplicates case-insensitively, so each directory is searched once.
        For Each root In candidateSearchRoots.Where(Function(v) Not String.IsNullOrWhiteSpace(v))
            Try
                candidateAbsoluteSearchRoots.Add(Path.GetFullPath(root))
            Catch
            End Try
        Next

        candidateAbsoluteSearchRoots = candidateAbsoluteSearchRoots.Distinct(StringComparer.OrdinalIgnoreCase).ToList()

        Debug.Print("Buscando gltf-transform/Draco CLI...")
        For Each root In candidateAbsoluteSearchRoots
            Debug.Print("  SearchRoot: " & root)
        Next

        For Each baseRoot As String In candidateAbsoluteSearchRoots
            Try
                Dim currentDir As New DirectoryInfo(baseRoot)
                ' i runs from 0 to 6, so at most seven levels are tried (the root plus six
                ' parents), stopping early at the drive root.
                For i As Integer = 0 To 6
                    candidateFiles.Add(Path.Combine(currentDir.FullName, ".tools", "draco", "node_modules", ".bin", "gltf-transform.cmd"))
                    candidateFiles.Add(Path.Combine(currentDir.FullName, "Plott3D", ".tools", "draco", "node_modules", ".bin", "gltf-transform.cmd"))
                    candidateFiles.Add(Path.Combine(currentDir.FullName, "RunMacro", ".tools", "draco", "node_modules", ".bin", "gltf-transform.cmd"))

                    If currentDir.Parent Is Nothing Then
                        Exit For
                    End If

                    currentDir = currentDir.Parent
                Next
            Catch
            End Try
        Next

        Dim applicationDataPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
        If Not String.IsNullOrWhiteSpace(applicationDataPath) Then
            candidateFiles.Add(Path.Combine(applicationDataPath, "npm", "gltf-transform.cmd"))
        End If

        ' Distinct here uses the default case-sensitive string comparison, unlike the root list
        ' above.
        For Each candidate As String In candidateFiles.Distinct()
            Try
                ' GetFullPath resolves a relative environment value against the current directory;
                ' an invalid path throws and that candidate is skipped.
                Dim candidateFullPath As String = Path.GetFullPath(candidate)
                If File.Exists(candidateFullPath) Then
                    Me.LastDracoCliPath = candidateFullPath
                    Me.LastDracoWasFound = True
                    Debug.Print("Draco CLI encontrado en: " & candidateFullPath)
                    Return candidateFullPath
                End If
            Catch
            End Try
        Next

        ' These diagnostics print only after no candidate existed.
        Try
            Debug.Print("Assembly.Location: " & Assembly.GetExecutingAssembly().Location)
        Catch
        End Try

        Try
            Debug.Print("CurrentDirectory: " & System.Environment.CurrentDirectory)
        Catch
        End Try

        Try
            Debug.Print("BaseDirectory: " & System.AppDomain.CurrentDomain.BaseDirectory)
        Catch
        End Try

        Try
            Debug.Print("ProcessPath: " & Process.GetCurrentProcess().MainModule.FileName)
        Catch
        End Try

        Debug.Print("Draco CLI no encontrado tras revisar " & candidateFiles.Distinct().Count().ToString() & " ruta(s).")

        Me.LastDracoCliPath = ""
        Me.LastDracoWasFound = False
        Return ""
    End Function

    ''' <summary>
    ''' Chooses among three launch forms. A resolved CLI script plus a private Node executable runs
    ''' Node directly. A .cmd or .bat file runs through cmd.exe. Anything else is started as is.
    ''' </summary>
    Private Function CreateToolProcessStartInfo(ByVal toolPath As String, ByVal arguments As String) As ProcessStartInfo
        Dim psi As New ProcessStartInfo()
        Dim extension As String = ""

        Try
            extension = Path.GetExtension(toolPath).ToLowerInvariant()
        Catch
        End Try

        Dim gltfTransformCliPath As String = ResolveGltfTransformCliJsPath(toolPath)
        Dim privateNodeExePath As String = ResolvePrivateNodeExePath(toolPath)

        If Not String.IsNullOrWhiteSpace(gltfTransformCliPath) AndAlso Not String.IsNullOrWhiteSpace(privateNodeExePath) Then
            Debug.Print("Usando runtime Node privado para gltf-transform: " & privateNodeExePath)
            psi.FileName = privateNodeExePath
            ' Example: arguments "optimize a.glb b.glb" run the resolved Node executable with the
            ' CLI script path in quotes followed by "optimize a.glb b.glb", from the script's
            ' folder.
            psi.Arguments = $"""{gltfTransformCliPath}"" {arguments}"
            psi.WorkingDirectory = Path.GetDirectoryName(gltfTransformCliPath)
        ElseIf extension = ".cmd" OrElse extension = ".bat" Then
            psi.FileName = "cmd.exe"
            ' The extra outer quotes wrap the whole command line so cmd /c keeps the inner quoted
            ' path intact, e.g. /c ""C:\t\gltf-transform.cmd" optimize a.glb b.glb".
            psi.Arguments = $"/c """"{toolPath}"" {arguments}"""
            psi.WorkingDirectory = Path.GetDirectoryName(toolPath)
        Else
            psi.FileName = toolPath
            psi.Arguments = arguments
            psi.WorkingDirectory = Path.GetDirectoryName(toolPath)
        End If

        ' Redirecting standard output and error requires UseShellExecute to be False;
        ' CreateNoWindow keeps the console hidden.
        psi.UseShellExecute = False
        psi.CreateNoWindow = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Return psi
    End Function

End Class
