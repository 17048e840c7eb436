Imports System.IO
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports Xunit

' Jobs F1-F7 of SwFunctions on the small JSON models in Modelos/, opened in the CAD stand-in.
Public Class SwFunctionsTests

    ''' <summary>
    ''' Models are read from the Modelos folder beside the test binaries; expected paths below are
    ''' built from it.
    ''' </summary>
    Private Shared ReadOnly Carpeta As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Modelos")

    ' Starts the host as the program does (stored in the module's swApp) and opens a model.
    Private Shared Function Abrir(nombre As String) As ModelDoc2
        ' The host is stored in the module's swApp so that module functions called later act on
        ' it, and only the model part of the opened file is returned.
        swApp = StartSolidWorks()
        Return OpenSolidWorksFile(swApp, Path.Combine(Carpeta, nombre)).Model
    End Function

    ''' <summary>
    ''' Console.Out is redirected for the duration of the action; the Finally restores it even when
    ''' an assertion inside the action throws, so later tests still write to the real console.
    ''' </summary>
    Private Shared Function SalidaDeConsola(accion As Action) As String
        Dim salida As New StringWriter()
        Dim anterior = Console.Out
        Console.SetOut(salida)
        Try
            accion()
        Finally
            Console.SetOut(anterior)
        End Try
        Return salida.ToString()
    End Function

    <Fact>
    Public Sub StartSolidWorks_StartsTheInstalledVersionOnly()
        ' The default and "2023" both start a visible host, while "2021" throws a plain Exception
        ' whose message starts with the Spanish text.
        Assert.True(StartSolidWorks().Visible)
        Assert.True(StartSolidWorks("2023").Visible)
        Dim ex = Assert.Throws(Of Exception)(Function() StartSolidWorks("2021"))
        Assert.StartsWith("Error al iniciar SolidWorks", ex.Message)
    End Sub

    <Fact>
    Public Sub OpenSolidWorksFile_OpensAndActivates_MissingFileGivesNothing()
        swApp = StartSolidWorks()
        Dim archivo = OpenSolidWorksFile(swApp, Path.Combine(Carpeta, "brida.sldprt"))
        Assert.Equal("part", archivo.DocumentType)
        Assert.Equal("brida", archivo.FileName)
        Assert.Equal(".sldprt", archivo.Extension)
        ' Assert.Same checks reference identity: the opened model must be the very object the host
        ' reports as active.
        Assert.Same(archivo.Model, swApp.ActiveDoc)
        ' A missing file yields Nothing and a console message that ends with its full path, which
        ' is captured here instead of thrown.
        Dim salida = SalidaDeConsola(Sub() Assert.Null(OpenSolidWorksFile(swApp, Path.Combine(Carpeta, "falta.sldprt"))))
        Assert.Contains("Error al abrir el archivo: " & Path.Combine(Carpeta, "falta.sldprt"), salida)
    End Sub

    <Fact>
    Public Sub AbrirArchivo_TypeFromExtension_ReadOnly_MissingFile()
        swApp = StartSolidWorks()
        ' abrir_archivo picks the document type from the extension (.sldasm gives an assembly,
        ' .slddrw a drawing), and its last argument sets read-only, checked through a cast to
        ' ModelDocument.
        Dim conjunto As ModelDoc2 = abrir_archivo(swApp, Path.Combine(Carpeta, "conjunto.sldasm"), True)
        Assert.Equal(swDocumentTypes_e.swDocASSEMBLY, conjunto.GetType())
        Assert.True(CType(conjunto, ModelDocument).OpenedReadOnly)
        Dim plano As ModelDoc2 = abrir_archivo(swApp, Path.Combine(Carpeta, "brida.slddrw"), False)
        Assert.Equal(swDocumentTypes_e.swDocDRAWING, plano.GetType())
        Assert.False(CType(plano, ModelDocument).OpenedReadOnly)
        ' On a missing file the module's nErrors holds the file-not-found code and its swModel is
        ' left as Nothing.
        Assert.Null(abrir_archivo(swApp, Path.Combine(Carpeta, "falta.sldprt"), False))
        Assert.Equal(CInt(swFileLoadError_e.swFileNotFoundError), nErrors)
        Assert.Null(swModel)
    End Sub

    <Theory>
    <InlineData(Nothing, "Comprobar_doc_abierto", False, "NO EXISTE DOCUMENTO ACTIVO.")>
    <InlineData("brida.slddrw", "es_pieza", False, "ESTA FUNCIÓN SÓLO ES APLICABLE A PIEZAS")>
    <InlineData("brida.sldprt", "es_ensamblaje", False, "ESTA FUNCIÓN SÓLO ES APLICABLE A ENSAMBLAJES")>
    <InlineData("brida.slddrw", "es_pieza_ensamblaje", False, "ESTA FUNCIÓN SÓLO ES APLICABLE A PIEZAS Y ENSAMBLAJES")>
    <InlineData("conjunto.sldasm", "es_pieza_plano", False, "ESTA FUNCIÓN SÓLO ES APLICABLE A PIEZAS Y PLANOS")>
    <InlineData("brida.sldprt", "es_ensamblaje_plano", False, "ESTA FUNCIÓN SÓLO ES APLICABLE A PLANOS Y ENSAMBLAJES")>
    <InlineData("conjunto.sldasm", "es_plano", False, "ESTA FUNCIÓN SÓLO ES APLICABLE A PLANOS")>
    <InlineData("conjunto.sldasm", "es_pieza_ensamblaje", True, Nothing)>
    <InlineData("brida.slddrw", "es_ensamblaje_plano", True, Nothing)>
    Public Sub DocumentChecks_TellTheUserWhenTheTypeIsWrong(archivo As String, funcion As String, esperado As Boolean, mensaje As String)
        ' With no file, no document is opened, so the check receives Nothing; the host is still
        ' started so its Messages can be read.
        Dim modelo = If(archivo Is Nothing, Nothing, Abrir(archivo))
        If archivo Is Nothing Then swApp = StartSolidWorks()
        Dim host = CType(swApp, SldWorksClass)
        ' The check is found by name with reflection and called as a shared method with the model
        ' as its only argument; the result is a boxed Boolean.
        Assert.Equal(esperado, GetType(Funciones_generales).GetMethod(funcion).Invoke(Nothing, {modelo}))
        ' A failing check shows exactly one message to the user, and a passing one shows none.
        Assert.Equal(If(mensaje Is Nothing, {}, {mensaje}), host.Messages)
    End Sub

    <Fact>
    Public Sub Configurations_ActiveNamesAndDerived()
        Dim modelo = Abrir("brida.sldprt")
        Assert.Equal("DN50", nombre_conf_activa(modelo))
        Dim configuraciones = GetConfigurations(modelo)
        ' Keys keep the model's configuration order; Item2 is the derived flag (DN80 true, DN50
        ' false) and Item1 the configuration object.
        Assert.Equal({"DN50", "DN80", "Conf2", "Alt", "Libre"}, configuraciones.Keys)
        Assert.True(configuraciones("DN80").Item2)
        Assert.False(configuraciones("DN50").Item2)
        Assert.Equal("DN80", configuraciones("DN80").Item1.Name)
        Assert.Equal(configuraciones.Keys, obtener_nombres_configuraciones_modelo(modelo))
    End Sub

    <Theory>
    <InlineData("DN50", "brida")>
    <InlineData("Conf2", "Conf2")>
    <InlineData("DN80", "brida")>
    <InlineData("Alt", "BR-ALT")>
    <InlineData("Libre", "")>
    Public Sub ObtenerDrawingName_PerBomPartNoSource(configuracion As String, nombre As String)
        Dim modelo = Abrir("brida.sldprt")
        ' The drawing path joins the model folder, a name and ".slddrw" with a literal backslash:
        ' DN50 and DN80 give "brida", Conf2 its own name, Alt "BR-ALT", and Libre an empty name,
        ' giving "\.slddrw".
        Assert.Equal(Carpeta & "\" & nombre & ".slddrw", OBTENER_DRAWING_NAME(modelo, modelo.GetConfigurationByName(configuracion)))
    End Sub

    <Fact>
    Public Sub ObtenerMaterial_PerConfiguration_PartsOnly()
        Dim modelo = Abrir("brida.sldprt")
        ' Material is read per configuration; a drawing or a Nothing model gives an empty string
        ' instead of an error.
        Assert.Equal("AISI 304", obtener_material(modelo, "DN50"))
        Assert.Equal("AISI 316", obtener_material(modelo, "DN80"))
        Assert.Equal("", obtener_material(Abrir("brida.slddrw"), "Default"))
        Assert.Equal("", obtener_material(Nothing, "DN50"))
    End Sub

    <Fact>
    Public Sub LeerPropiedadConfiguracion_ConfigurationFirstThenFile()
        Dim modelo = Abrir("brida.sldprt")
        ' The configuration stores Descripcion as "Brida $PRP:"Norma"" (checked below), but the
        ' value read here is "Brida EN 1092", with the file's Norma filled in; an empty
        ' configuration name reads file properties.
        Assert.Equal("Brida EN 1092", LeerPropiedadConfiguracion(modelo, "DN50", "Descripcion"))
        Assert.Equal("Pulido", LeerPropiedadConfiguracion(modelo, "DN50", "Acabado"))
        Assert.Equal("EN 1092", LeerPropiedadConfiguracion(modelo, "", "Norma"))
        Assert.Equal("", LeerPropiedadConfiguracion(modelo, "DN50", "Falta"))
        Assert.Equal("", LeerPropiedadConfiguracion(Nothing, "DN50", "Norma"))
    End Sub

    <Fact>
    Public Sub GetModelProperties_RepeatedNameKeepsEarlierEntries()
        ' Per the test name, a property name repeated in the file is listed only once, in
        ' first-seen order, keeping the earlier entry.
        Dim propiedades = New SolidWorksModelManager().GetModelProperties(Abrir("brida.sldprt"))
        Assert.Equal(Path.Combine(Carpeta, "brida.sldprt"), propiedades.FullName)
        Assert.Equal({"Norma", "Autor", "Acabado"}, propiedades.GeneralProperties.Keys)
        Assert.Equal("JM", propiedades.GeneralProperties("Autor"))
        Assert.Equal(5, propiedades.Configurations.Count)
        ' Unlike LeerPropiedadConfiguracion, this keeps the raw $PRP expression unresolved.
        Assert.Equal("Brida $PRP:""Norma""", propiedades.Configurations("DN50").Properties("Descripcion"))
        Assert.True(propiedades.Configurations("DN80").IsDerived)
    End Sub

    <Fact>
    Public Sub LeerPropiedadConfiguracion_ListsFileAndConfigurationProperties()
        Dim salida As New StringWriter()
        Dim oyente As New TextWriterTraceListener(salida)
        ' leer_propiedad_configuracion writes through Trace, so a listener on a StringWriter
        ' captures its output.
        Trace.Listeners.Add(oyente)
        Try
            leer_propiedad_configuracion(Abrir("brida.sldprt"), "DN50")
        Finally
            ' The listener is removed in Finally so other tests don't write into it, then flushed
            ' so buffered text reaches the StringWriter before it is read.
            Trace.Listeners.Remove(oyente)
            oyente.Flush()
        End Try
        ' Each line is a comma-separated name, number and raw value, with file properties such as
        ' Peso and configuration properties such as the unresolved Descripcion both listed.
        Assert.Contains("Peso, 0, 2.5", salida.ToString())
        Assert.Contains("Descripcion, 0, Brida $PRP:""Norma""", salida.ToString())
    End Sub
End Class
