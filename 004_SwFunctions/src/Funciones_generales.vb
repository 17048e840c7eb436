Imports System.IO
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swconst.swDocumentTypes_e
Imports SolidWorks.Interop.swconst.swOpenDocOptions_e

''' <summary>
''' Module-level fields are shared by every caller. abrir_archivo overwrites swModel, nErrors and
''' nWarnings, and the es_* checks write respuesta. Nothing here assigns swApp: StartSolidWorks only
''' returns its instance, so callers must store it before using the checks below.
''' </summary>
Public Module Funciones_generales
    Public swApp As SldWorks
    Public swModel As ModelDoc2
    Public swSelMgr As SelectionMgr
    Public lErrors As Long
    Public nErrors As Integer
    Public nWarnings As Integer
    Public lWarnings As Long
    Public FEATURE As Feature
    Public subFeat As Feature
    Public subFeatureName As String
    Public featureName As String
    Public respuesta As String

    Public Sub general()

    End Sub

    ''' <summary>
    ''' Inicia SolidWorks con una versión específica o la última versión instalada.
    ''' </summary>
    ''' <param name="versionSW">Versión de SolidWorks (por defecto, la última instalada).</param>
    ''' <returns>Instancia de SolidWorks.</returns>
    Function StartSolidWorks(Optional versionSW As String = "") As SolidWorks.Interop.sldworks.SldWorks
        ' Every running sldworks process is killed first, without saving, so CreateObject below
        ' always starts a new instance. Any failure is rethrown wrapped in a new Exception that
        ' keeps the original as InnerException.
        Try
            ' Cierra cualquier instancia existente de SolidWorks
            CloseProcess("sldworks")

            ' Inicia SolidWorks con la versión especificada o la última instalada
            If Not String.IsNullOrEmpty(versionSW) AndAlso Integer.TryParse(versionSW, Nothing) Then
                ' A numeric versionSW is turned into the ProgID suffix by subtracting 2000 and
                ' adding 8. For example "2021" gives 29, so the ProgID is
                ' "SldWorks.Application.29".
                Dim versionNumber As Integer = Integer.Parse(versionSW) - 2000 + 8
                StartSolidWorks = CType(CreateObject(String.Format("SldWorks.Application.{0}", versionNumber)), SldWorks)
            Else
                ' An empty or non-numeric versionSW falls back to the version-independent ProgID.
                StartSolidWorks = CType(CreateObject("SldWorks.Application"), SldWorks)
            End If

            ' Configura SolidWorks para que sea visible
            StartSolidWorks.Visible = True

        Catch ex As Exception
            ' Manejo de errores típico para cuando el proceso no es encontrado o no hay acceso
            Throw New Exception($"Error al iniciar SolidWorks: {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' Cierra un proceso por su nombre.
    ''' </summary>
    ''' <param name="processName">Nombre del proceso.</param>

    Private Sub CloseProcess(processName As String)
        Try
            Dim processes = Process.GetProcessesByName(processName)

            ' An exception from any Kill or WaitForExit ends the loop, so later processes in the
            ' list are left running. The error is only written to the console.
            For Each proc In processes
                proc.Kill()
                ' Waiting for each exit keeps the new instance from being created while the old
                ' one is still shutting down.
                proc.WaitForExit() ' Espera a que el proceso se cierre por completo
            Next
        Catch ex As Exception
            Console.WriteLine($"Error al cerrar el proceso {processName}: {ex.Message}")
        End Try
    End Sub


    ''' <summary>
    ''' Abre un archivo de SolidWorks utilizando el API.
    ''' </summary>
    ''' <param name="swApp">Instancia de SolidWorks.</param>
    ''' <param name="filePath">Ruta del archivo de SolidWorks.</param>
    ''' <param name="silent">Indica si se debe abrir en modo silencioso (sin mostrar el documento en pantalla).</param>
    ''' <param name="ajustarVista">Indica si se debe ajustar la vista al tamaño del documento.</param>
    ''' <returns>Instancia de SolidWorksFile del documento abierto.</returns>
    Public Function OpenSolidWorksFile(swApp As SolidWorks.Interop.sldworks.SldWorks, filePath As String, Optional silent As Boolean = True, Optional ajustarVista As Boolean = True) As SolidWorksFile
        ' Verificar que los parámetros de entrada no sean nulos o vacíos
        If swApp Is Nothing Then
            Throw New ArgumentNullException(NameOf(swApp), "La instancia de SolidWorks no puede ser nula.")
        End If

        If String.IsNullOrEmpty(filePath) Then
            Throw New ArgumentException("La ruta del archivo no puede ser nula o vacía.", NameOf(filePath))
        End If

        ' From here on, every failure is written to the console and returns Nothing. Only the two
        ' argument checks above throw to the caller.
        Try
            ' Crear especificación del documento
            Dim docSpec = TryCast(swApp.GetOpenDocSpec(filePath), DocumentSpecification)
            If docSpec Is Nothing Then
                Throw New InvalidOperationException($"No se pudo crear el DocumentSpecification para el archivo: {filePath}")
            End If

            docSpec.Silent = silent
            docSpec.LoadModel = True

            ' Abrir el documento
            Dim swModel As ModelDoc2 = swApp.OpenDoc7(docSpec)

            If swModel Is Nothing Then
                Throw New InvalidOperationException($"No se pudo abrir el documento: {filePath}")
            End If

            Dim nErrores As Integer = 0

            Try
                ' If activation fails, the local catch absorbs it and the open continues with the
                ' opened model.
                Dim swActivado As ModelDoc2 = swApp.ActivateDoc2(filePath, False, nErrores)
                If swActivado Is Nothing Then
                    Throw New InvalidOperationException($"No se pudo activar el documento: {filePath}")
                End If
            Catch ex As Exception
                ' Manejo del error de activación
            End Try

            ' Verificar el tipo de documento
            Dim tipo_doc As Integer
            ' If GetType fails, tipo_doc stays 0 and only the zoom-to-fit branch runs.
            Try
                tipo_doc = swModel.GetType()
            Catch ex As Exception
                ' Manejo de error al obtener el tipo de documento
            End Try

            ' Ajustar la vista si se solicita
            If ajustarVista Then
                Try
                    Dim vistas = swModel.GetModelViewNames()
                    ' Drawings only get zoom-to-fit.
                    If tipo_doc = swDocPART Or tipo_doc = swDocASSEMBLY Then
                        Try
                            ' Mostrar la vista isométrica
                            swModel.ShowNamedView2("", 7)
                        Catch ex As Exception
                            ' Manejo de error al mostrar la vista isométrica
                        End Try

                        Try
                            ' Ajustar zoom a la ventana
                            swModel.ViewZoomtofit2()
                        Catch ex As Exception
                            ' Manejo de error al ajustar zoom
                        End Try
                    Else
                        ' Ajustar zoom a la ventana
                        swModel.ViewZoomtofit2()
                    End If
                Catch ex As Exception
                    ' Manejo de error al ajustar vista
                End Try
            End If

            ' Retornar el documento de SolidWorks
            Return New SolidWorksFile(swModel)

        Catch ex As Exception
            ' Manejo de errores y salida
            Console.WriteLine($"Error al abrir el archivo: {filePath}. Detalles: {ex.Message}")
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Comprueba si hay algún documento abierto en SolidWorks.
    ''' </summary>
    ''' <param name="swmodel">Modelo de SolidWorks.</param>
    ''' <returns>Verdadero si hay un documento abierto, falso en caso contrario.</returns>
    Public Function Comprobar_doc_abierto(swmodel As ModelDoc2)
        ' Uses the module-level swApp, not a parameter, to show the message. Like the es_* checks,
        ' it has no As clause, so the Boolean is returned as Object.
        If swmodel Is Nothing Then
            respuesta = swApp.SendMsgToUser2("NO EXISTE DOCUMENTO ACTIVO.", swMessageBoxIcon_e.swMbQuestion, swMessageBoxBtn_e.swMbOk)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Comprueba ESTA FUNCION ES APLICABLE SÓLO A PIEZAS.
    ''' </summary>
    ''' <param name="swmodel">Modelo de SolidWorks.</param>
    ''' <returns>Verdadero si el modelo es una pieza, falso en caso contrario.</returns>
    Public Function es_pieza(swmodel As ModelDoc2)
        ' These checks work by exclusion: any type not listed counts as accepted. A Nothing
        ' swmodel throws NullReferenceException. On rejection the user sees a message and False is
        ' returned.
        If swmodel.GetType = swDocDRAWING Or swmodel.GetType = swDocASSEMBLY Then
            respuesta = swApp.SendMsgToUser2("ESTA FUNCIÓN SÓLO ES APLICABLE A PIEZAS", swMessageBoxIcon_e.swMbQuestion, swMessageBoxBtn_e.swMbOk)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Comprueba ESTA FUNCION ES APLICABLE SÓLO A ENSAMBLAJES.
    ''' </summary>
    ''' <param name="swmodel">Modelo de SolidWorks.</param>
    ''' <returns>Verdadero si el modelo es un ensamblaje, falso en caso contrario.</returns>
    Public Function es_ensamblaje(swmodel As ModelDoc2)
        If swmodel.GetType = swDocDRAWING Or swmodel.GetType = swDocPART Then
            respuesta = swApp.SendMsgToUser2("ESTA FUNCIÓN SÓLO ES APLICABLE A ENSAMBLAJES", swMessageBoxIcon_e.swMbQuestion, swMessageBoxBtn_e.swMbOk)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Comprueba ESTA FUNCION ES APLICABLE SÓLO A PIEZAS Y ENSAMBLAJES.
    ''' </summary>
    ''' <param name="swmodel">Modelo de SolidWorks.</param>
    ''' <returns>Verdadero si el modelo es una pieza o un ensamblaje, falso en caso contrario.</returns>
    Public Function es_pieza_ensamblaje(swmodel As ModelDoc2)
        ' Only drawings are rejected, so parts, assemblies and any other type pass.
        If swmodel.GetType = swDocDRAWING Then
            respuesta = swApp.SendMsgToUser2("ESTA FUNCIÓN SÓLO ES APLICABLE A PIEZAS Y ENSAMBLAJES", swMessageBoxIcon_e.swMbQuestion, swMessageBoxBtn_e.swMbOk)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Comprueba ESTA FUNCION ES APLICABLE SÓLO A PIEZAS Y PLANOS.
    ''' </summary>
    ''' <param name="swmodel">Modelo de SolidWorks.</param>
    ''' <returns>Verdadero si el modelo es una pieza o un plano, falso en caso contrario.</returns>
    Public Function es_pieza_plano(swmodel As ModelDoc2)
        If swmodel.GetType = swDocASSEMBLY Then
            respuesta = swApp.SendMsgToUser2("ESTA FUNCIÓN SÓLO ES APLICABLE A PIEZAS Y PLANOS", swMessageBoxIcon_e.swMbQuestion, swMessageBoxBtn_e.swMbOk)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Comprueba ESTA FUNCION ES APLICABLE SÓLO A ENSAMBLAJES Y PLANOS.
    ''' </summary>
    ''' <param name="swmodel">Modelo de SolidWorks.</param>
    ''' <returns>Verdadero si el modelo es un ensamblaje o un plano, falso en caso contrario.</returns>
    Public Function es_ensamblaje_plano(swmodel As ModelDoc2)
        If swmodel.GetType = swDocPART Then
            respuesta = swApp.SendMsgToUser2("ESTA FUNCIÓN SÓLO ES APLICABLE A PLANOS Y ENSAMBLAJES", swMessageBoxIcon_e.swMbQuestion, swMessageBoxBtn_e.swMbOk)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Comprueba ESTA FUNCION ES APLICABLE SÓLO A PLANOS.
    ''' </summary>
    ''' <param name="swmodel">Modelo de SolidWorks.</param>
    ''' <returns>Verdadero si el modelo es un plano, falso en caso contrario.</returns>
    Public Function es_plano(swmodel As ModelDoc2)
        If swmodel.GetType = swDocPART Or swmodel.GetType = swDocASSEMBLY Then
            respuesta = swApp.SendMsgToUser2("ESTA FUNCIÓN SÓLO ES APLICABLE A PLANOS", swMessageBoxIcon_e.swMbQuestion, swMessageBoxBtn_e.swMbOk)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Obtiene el nombre de la configuración activa de un modelo de SolidWorks.
    ''' </summary>
    ''' <param name="swmodel">Modelo de SolidWorks.</param>
    ''' <returns>Nombre de la configuración activa.</returns>
    Public Function nombre_conf_activa(ByVal swmodel As ModelDoc2)
        Dim nombreConf As String = ""
        Dim swConf As Configuration
        ' Throws if swmodel is Nothing or if no active configuration is returned.
        swConf = swmodel.GetActiveConfiguration()
        nombreConf = swConf.Name
        Return nombreConf
    End Function

    ''' <summary>
    ''' Abre un archivo en SolidWorks.
    ''' </summary>
    ''' <param name="swapp">Instancia de SolidWorks.</param>
    ''' <param name="nombre_archivo">Nombre del archivo.</param>
    ''' <param name="modo_lectura">Indica si se debe abrir en modo de solo lectura.</param>
    ''' <returns>Instancia del documento abierto.</returns>
    Public Function abrir_archivo(ByVal swapp As SldWorks, ByVal nombre_archivo As String, modo_lectura As Boolean) As Object
        Dim tipodoc As Integer
        Dim modo As Integer
        Dim modoValue As Boolean = True
        Dim tipo As String = ""

        'Determinar el tipo de archivo
        tipo = LCase(Path.GetExtension(nombre_archivo))
        ' The extension is lowercased before matching. Any other extension leaves tipodoc at 0,
        ' which is passed to OpenDoc6 unchanged.
        Select Case tipo
            Case ".sldprt"
                tipodoc = swDocPART
            Case ".sldasm"
                tipodoc = swDocASSEMBLY
            Case ".slddrw"
                tipodoc = swDocDRAWING
        End Select

        ' Definir modo de apertura
        Select Case modo_lectura
            Case False
                modo = swOpenDocOptions_Silent
            Case modoValue
                ' Read-only mode adds the ReadOnly flag to Silent; both flags are bit values
                ' combined with Or.
                modo = swOpenDocOptions_Silent Or swOpenDocOptions_ReadOnly
        End Select

        'Abrimos el documento
        swModel = swapp.OpenDoc6(nombre_archivo, tipodoc, modo, "", nErrors, nWarnings)

        ' Returns the module-level swModel, which is Nothing when OpenDoc6 could not open the
        ' file.
        Return swModel

    End Function
    ''' <summary>
    ''' Builds the expected drawing path from the model's folder and a name chosen by the
    ''' configuration's BOMPartNoSource. For C:\P\brida.sldprt, source 1 gives C:\P\brida.slddrw.
    ''' Source 2 with configuration "A" gives C:\P\A.slddrw.
    ''' </summary>
    Public Function OBTENER_DRAWING_NAME(swmodel As ModelDoc2, configuration As Configuration) As String
        ' CREACION EN 2021-05-26, NO USAR ANTES DE ESTA FECHA 
        ' Esta Funcion da el nombre del plano asociado a la pieza en función del COMPONENTNAMING elegido para crearlo

        Dim folder As String
        Dim nombre As String = Nothing

        ' igualamos la configuration que la pasamos a config para acortar nombres
        Dim config As Configuration = configuration

        '=======================================================================================================================================
        ' Una vez conocida la carpeta en la que está el archivo
        folder = Path.GetDirectoryName((swmodel.GetPathName()))
        ' Y el nombre de archivo con el que lo guarda la config seleccionada, construimos el nombre de archivo que buscar
        ' Obtenemos el nombre del archivo de la configuración seleccionada
        Dim fileName As String = Path.GetFileNameWithoutExtension((swmodel.GetPathName))

        ' Obtenemos las convenciones desde los ajustes de SolidWorks
        Select Case config.BOMPartNoSource
            Case 2
                '_ Part Numbers - En Configuración...
                nombre = config.Name
            Case 8
                '_ Usar nombre de configuración alternativo
                nombre = config.AlternateName
            Case 1
                '_ Archivo...
                nombre = fileName
            Case 4
                ' Toma el nombre de la configuración padre
                Dim configuration_padre As Configuration = config.GetParent()
                ' Recurses on the parent configuration and keeps only its file name, so the result
                ' stays in this folder. A Nothing parent makes the recursive call throw at
                ' config.BOMPartNoSource.
                nombre = Path.GetFileNameWithoutExtension(OBTENER_DRAWING_NAME(swmodel, configuration_padre))
            ' Source 3, and any value not listed, leaves nombre as Nothing. VB concatenates that
            ' as an empty string, so the result is folder\.slddrw.
            Case 3
                ' Usar un nombre personalizado
                ' Nos interesa a la hora de hacer un copy & rename de todo el contenido de una carpeta para no perder las referencias
        End Select

        ' ========================================================================================================================================
        ' BUSCAR DISTINTAS CONVENCIONES EN LOS DOCUMENTOS
        ' Verificamos si está con el nombre de la configuración
        Dim nueva_ruta_plano As String = folder + "\" + nombre + ".slddrw"
        nueva_ruta_plano = folder & "\" + nombre + ".slddrw"
        Return nueva_ruta_plano
    End Function

    ''' <summary>
    ''' Obtiene el material de un modelo de SolidWorks.
    ''' </summary>
    ''' <param name="swmodel">Modelo de SolidWorks.</param>
    ''' <returns>Nombre del material del modelo.</returns>
    Public Function obtener_material(swmodel As ModelDoc2, configname As String) As String
        If swmodel Is Nothing Then Return ""
        ' Drawings, assemblies and a Nothing model return "" before any cast is attempted.
        If swmodel.GetType() = swDocDRAWING Or swmodel.GetType() = swDocASSEMBLY Then Return ""


        Dim swPart As PartDoc
        'Si es una piexa sera tipo part, si es ensamblaje sera tipo Assembly
        Dim bodies As Body2
        Dim matstr As String = ""
        Dim dbname As String = ""


        'cast to part
        Try
            swPart = CType(swmodel, PartDoc)
        Catch ex As Exception

        End Try

        ' dbname receives the material database name but is not returned; only the material name
        ' for configname is.
        matstr = swPart.GetMaterialPropertyName2(configname, dbname)
        If matstr = "" Then matstr = ""
        obtener_material = matstr
    End Function
    ''' <summary>
    ''' Lee las propiedades personalizadas de un modelo y sus configuraciones.
    ''' </summary>
    ''' <param name="swmodel">Modelo de SolidWorks.</param>
    ''' <param name="configname">Nombre de la configuración.</param>

    Public Sub leer_propiedad_configuracion(swmodel As ModelDoc2, configname As String)

        Dim propValOut As String
        Dim mgrArchivo As CustomPropertyManager = Nothing
        Dim mgrConfiguracion As CustomPropertyManager = Nothing
        Dim mgr As CustomPropertyManager = Nothing
        Dim varNames As Object
        Dim varTypes As Object
        Dim varValues As Object 'Original
        Dim varResVals As Object
        Dim varLinks As Object
        Dim status As Boolean = True
        Dim nbrProps As Long
        Dim i As Integer, propType As Integer
        Dim varVal As String()
        Dim resValOut As String 'resolved prop value
        Dim valOut As String    'prop value


        ' This routine only prints to the Debug output, and the outer catch swallows every error.
        ' It returns nothing to the caller.
        Try

            ' Propiedades personalizadas de pieza / Ensamblaje ()
            Debug.Print(swmodel.GetPathName)
            Dim numberOfConfigs As Integer

            'Config name is "" getting file (part/assembly) properties
            Try
                ' An empty configuration name selects the file-level properties rather than a
                ' configuration's.
                mgrArchivo = swmodel.Extension.CustomPropertyManager("")
            Catch ex As Exception

            End Try

            mgr = mgrArchivo

            ' Get all property names for this CustomPropertyManager
            Dim count As Integer
            count = mgr.Count

            'Get property name, type, and Value for all
            ' properties of this configuration version
            nbrProps = mgr.GetAll3(varNames, varTypes, varValues,
           varResVals, varLinks)

            ' The loop bound is mgr.Count, not the GetAll3 result. With zero properties the loop
            ' does not run.
            For i = 0 To count - 1
                propType = mgr.GetType2(varNames(i))
                Debug.Print("    Name, swCustomInfoType_e value, and resolved value:  " & varNames(i) & ", " & propType &
                    ", " & varValues(i))

            Next

            numberOfConfigs = swmodel.GetConfigurationCount()

            ' Propiedades personalizadas configuración Pieza/Ensamblaje
            ' Para configuraciones
            Try
                ' The same listing is repeated for the properties of configname.
                mgrConfiguracion = swmodel.Extension.CustomPropertyManager(configname)
            Catch ex As Exception

            End Try

            mgr = mgrConfiguracion

            ' Get all property names for this CustomPropertyManager
            count = mgr.Count

            nbrProps = mgr.GetAll3(varNames, varTypes, varValues,
           varResVals, varLinks)

            For i = 0 To count - 1
                propType = mgr.GetType2(varNames(i))
                Debug.Print("    Name, swCustomInfoType_e value, and resolved value:  " & varNames(i) & ", " & propType &
                    ", " & varValues(i))

            Next 'i

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Obtiene los nombres de las configuraciones de un modelo.
    ''' </summary>
    ''' <param name="swmodel">Modelo de SolidWorks.</param>
    ''' <returns>Lista de nombres de configuraciones.</returns>
    Public Function obtener_nombres_configuraciones_modelo(swmodel As ModelDoc)
        '==============================================================================================
        ' CREADO 2022-01-31 
        Dim configNames As Object
        configNames = swmodel.GetConfigurationNames()

        Dim numberOfConfigs As Integer
        numberOfConfigs = swmodel.GetConfigurationCount()

        Dim swConfig As Configuration
        Dim swRootConfig As Configuration

        Dim IsDerived As Boolean = False

        swConfig = swmodel.GetActiveConfiguration()
        swRootConfig = swmodel.GetActiveConfiguration()

        For i = 0 To numberOfConfigs - 1

            Debug.Print(configNames(i))
            swConfig = swmodel.GetConfigurationByName(configNames(i))

            Dim configuracion As String = configNames(i)

            If swConfig.IsDerived Then
                IsDerived = True
            Else
                IsDerived = False
            End If
        Next
        Return configNames
    End Function
    ''' <summary>
    ''' Obtiene las configuraciones de un modelo de SolidWorks.
    ''' </summary>
    ''' <param name="modelDoc">Modelo de SolidWorks.</param>
    ''' <returns>Diccionario de configuraciones y si son derivadas o no.</returns>
    Public Function GetConfigurations(modelDoc As ModelDoc2) As Dictionary(Of String, Tuple(Of Configuration, Boolean))
        Dim configurations As New Dictionary(Of String, Tuple(Of Configuration, Boolean))()

        If modelDoc Is Nothing Then
            Throw New ArgumentNullException(NameOf(modelDoc), "El documento del modelo no puede ser nulo.")
        End If

        ' Obtener el ConfigurationManager
        Dim configManager As ConfigurationManager = modelDoc.ConfigurationManager
        If configManager Is Nothing Then
            Throw New InvalidOperationException("No se pudo obtener el ConfigurationManager del documento.")
        End If

        ' Obtener todas las configuraciones
        Dim configNamesObj As Object
        ' If GetConfigurationNames throws, configNamesObj stays Nothing and an empty dictionary is
        ' returned.
        Try
            configNamesObj = modelDoc.GetConfigurationNames()
        Catch ex As Exception
        End Try
        If configNamesObj IsNot Nothing Then
            ' DirectCast needs the returned array to be a String(). Any other array type throws
            ' InvalidCastException here, outside the Try.
            Dim configNames As String() = DirectCast(configNamesObj, String())

            For Each configName As String In configNames
                ' Obtener la configuración por nombre
                Dim config As Configuration = modelDoc.GetConfigurationByName(configName)
                ' Names that GetConfigurationByName cannot resolve are skipped, so the dictionary
                ' can hold fewer entries than there are names.
                If config IsNot Nothing Then
                    Dim isDerived As Boolean = config.IsDerived()
                    ' Add throws ArgumentException if a name repeats. Keys are compared
                    ' case-sensitively.
                    configurations.Add(configName, Tuple.Create(config, isDerived))
                End If
            Next
        End If

        Return configurations
    End Function

    ''' <summary>
    ''' Obtiene el valor de una propiedad personalizada de una configuración específica o del archivo si está vacía.
    ''' </summary>
    ''' <param name="swModel">Documento de SolidWorks.</param>
    ''' <param name="swConfigName">Nombre de la configuración específica.</param>
    ''' <param name="nombrePropiedad">Nombre de la propiedad personalizada.</param>
    ''' <returns>Valor de la propiedad personalizada.</returns>
    Public Function LeerPropiedadConfiguracion(swModel As ModelDoc2, swConfigName As String, nombrePropiedad As String) As String
        Dim swCustPropMgr As CustomPropertyManager = Nothing
        Dim propValOut As String = ""
        Dim propValueResolvedOut As String = ""
        Dim linkToPropOut As String = ""

        ' The configuration value is tried first, then the file-level value. A configuration
        ' property whose resolved value is empty falls through to the file property.
        Try
            If Not String.IsNullOrEmpty(swConfigName) Then
                ' The inner catches swallow errors, so a Nothing swModel or a missing manager ends
                ' in "" rather than an exception.
                Try
                    ' Intentar obtener el CustPropMgr de la configuración específica
                    swCustPropMgr = swModel.Extension.CustomPropertyManager(swConfigName)

                    ' Verificar que se obtuvo el CustPropMgr de la configuración
                    If Not swCustPropMgr Is Nothing Then
                        ' Only the resolved value is returned; the raw text from propValOut is
                        ' ignored.
                        Call swCustPropMgr.Get2(nombrePropiedad, propValOut, propValueResolvedOut)

                        ' Si se obtuvo el valor de la propiedad correctamente, devolverlo
                        If Not String.IsNullOrEmpty(propValueResolvedOut) Then
                            Return propValueResolvedOut
                        End If
                    End If
                Catch
                End Try
            End If

            ' Obtener el custPropMgr del archivo
            Try
                swCustPropMgr = swModel.Extension.CustomPropertyManager("")

                ' Verificar que se obtuvo el CustPropMgr del archivo
                If Not swCustPropMgr Is Nothing Then
                    Call swCustPropMgr.Get2(nombrePropiedad, propValOut, propValueResolvedOut)

                    ' Si se obtuvo el valor de la propiedad correctamente, devolverlo
                    If Not String.IsNullOrEmpty(propValueResolvedOut) Then
                        Return propValueResolvedOut
                    End If
                End If
            Catch
            End Try

            ' Si no se pudo obtener el valor de la propiedad, devolver una cadena vacía
            Return ""
        Catch ex As Exception
            Throw New Exception($"Error al obtener el valor de la propiedad '{nombrePropiedad}': {ex.Message}", ex)
        End Try
    End Function

End Module

''' <summary>
''' Properties is not initialized and stays Nothing until a caller assigns a dictionary.
''' </summary>
Public Class ConfigurationProperties
    Public Property Name As String
    Public Property IsDerived As Boolean
    Public Property Properties As Dictionary(Of String, String)
End Class
