' Covers three SolidWorks jobs on the shared class state: reading colour, metallic and roughness
' values for the active part, saving the active document as an IGES copy next to its source file,
' and reorienting isometric views in a drawing. CREAR_NODO_MATERIAL_GLB and HasFace work together:
' the appearance loop asks HasFace whether an appearance sits on a face before looking it up again
' by ID. IgsExport and the drawing methods share the class fields swApp, swmodel, respuesta and
' fullname, and the drawing routine also publishes the drawing and current view through
' VariablesGlobales. Each public routine reports problems through message boxes and returns early
' rather than throwing, except organizar_vistas_de_dibujo on a null application.
Option Strict Off
Option Explicit On
Imports System.IO
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SW = SolidWorks.Interop.sldworks

Partial Public Class PRIVORIXExport





    ''' <summary>
    ''' Works on the active configuration and its first display state. It walks that display state's
    ''' appearances, then takes RGB from the first solid body's material, which overrides the RGB
    ''' found in the loop. The collected values are written to debug output.
    ''' </summary>
    Sub CREAR_NODO_MATERIAL_GLB()
        Dim activeModel As SolidWorks.Interop.sldworks.ModelDoc2 = swApp.ActiveDoc
        ' Only part documents go on; with no active document, or an assembly or drawing, a message
        ' is shown and nothing else runs.
        Dim errorModel As Boolean = (activeModel Is Nothing OrElse activeModel.GetType() <> SolidWorks.Interop.swconst.swDocumentTypes_e.swDocPART)
        If (errorModel) Then
            MsgBox("Abre una pieza activa en SolidWorks.")
            Exit Sub
        End If
        Dim configMgr As SolidWorks.Interop.sldworks.ConfigurationManager = activeModel.ConfigurationManager
        Dim config As SolidWorks.Interop.sldworks.Configuration = configMgr.ActiveConfiguration
        Dim configName As String = config.Name
        ' GetDisplayStates returns an Object that is Nothing when there are none, so displayState
        ' stays empty in that case and only the first name is used otherwise.
        Dim displayStatesVariant = config.GetDisplayStates()
        Dim displayState As String = ""
        Dim hasDisplayStates As Boolean = displayStatesVariant IsNot Nothing
        If hasDisplayStates Then
            Dim displayStatesArray As String() = DirectCast(displayStatesVariant, String())
            If displayStatesArray.Length > 0 Then
                displayState = displayStatesArray(0)
            End If
        End If
        ' For example, configuration "Default" with display state "Estado1" gives "Default -
        ' Estado1", and with no display states it gives "Default - ".
        Dim configKey As String = $"{configName} - {displayState}"
        Dim swpart As SW.PartDoc = activeModel
        ' The bodies are read before the Try blocks, so the body section further down still has
        ' them even if the appearance loop fails. Passing False includes hidden solid bodies as
        ' well as visible ones.
        Dim bodiesVar = swpart.GetBodies2(CInt(swBodyType_e.swSolidBody), False)
        ' These defaults survive only when neither the appearance loop nor the first body supplies
        ' values.
        Dim currentR As Double = 0.2 ' valores por defecto
        Dim currentG As Double = 0.0588235
        Dim currentB As Double = 1.0
        Dim currentMetallic As Double = 1.0
        Dim currentRoughness As Double = 0.12
        Dim hasMaterialProperties As Boolean = False
        Dim ID1 As Integer
        Dim ID2 As Integer
        Try
            ' The same display-state array is printed here and then passed to GetRenderMaterials2
            ' as the list of display states to query.
            Dim [variant] As Object = config.GetDisplayStates()
            Dim displayStateCount As Integer = config.GetDisplayStatesCount()
            Debug.Print("This configuration's display states =")
            ' If the array is Nothing while the count is above zero, indexing throws and the outer
            ' Catch skips the whole appearance loop, leaving the defaults for the body section.
            For j As Integer = 0 To displayStateCount - 1
                Debug.Print(" Display state name = " & [variant](j))
            Next j
            ' Recorrer todas las apariencias
            Dim numRenderers As Integer = activeModel.Extension.GetRenderMaterialsCount2(swDisplayStateOpts_e.swAllDisplayState, Nothing)
            Debug.Print(" Number of appearances: " & numRenderers)
            For j As Integer = 0 To numRenderers - 1
                Debug.Print(" Name of appearance " & (j + 1) & ": " & activeModel.MaterialIdName)
            Next j
            ' swThisDisplayState restricts the result to appearances of the display states named
            ' in the array.
            Dim RenderMaterials = activeModel.Extension.GetRenderMaterials2(swDisplayStateOpts_e.swThisDisplayState, [variant])
            swpart = activeModel
            Dim matName = swpart.GetMaterialPropertyName2(configName, Nothing)
            ' When no appearances come back, UBound on Nothing throws and control jumps to the
            ' outer Catch, so nothing from this loop is kept.
            For i As Integer = 0 To UBound(RenderMaterials)
                Dim swRenderMaterial As SolidWorks.Interop.sldworks.RenderMaterial = RenderMaterials(i)
                Dim appearanceName As Object
                Try
                    ' If FileName cannot be read, appearanceName stays Nothing. The ToLower calls
                    ' below then throw and end the loop through the outer Catch.
                    appearanceName = Path.GetFileNameWithoutExtension(swRenderMaterial.FileName)
                Catch ex As Exception
                End Try
                ' Get AppId data from the appearance
                Dim AppearanceId1(0) As Long
                Dim AppearanceId2(0) As Long
                swRenderMaterial.GetMaterialIds(AppearanceId1(0), AppearanceId2(0))

                ' Obtener valores realistas basados en el tipo de material
                currentRoughness = swRenderMaterial.Roughness
                currentMetallic = swRenderMaterial.MetallicScale
                Dim nombreMaterial As String = appearanceName
                ' The first matching keyword wins. For example, "metal_plastic" takes the metal
                ' branch (0.9 and 0.2). A name with none of the keywords keeps the appearance's
                ' own Roughness and MetallicScale.
                If nombreMaterial.ToLower.Contains("metal") OrElse nombreMaterial.ToLower.Contains("steel") OrElse nombreMaterial.ToLower.Contains("alum") Then
                    currentMetallic = 0.9  ' Alta metalicidad para materiales metálicos
                    currentRoughness = 0.2  ' Baja rugosidad (acabado pulido)
                ElseIf nombreMaterial.ToLower.Contains("plastic") Then
                    currentMetallic = 0.1  ' Baja metalicidad para plásticos
                    currentRoughness = 0.8  ' Alta rugosidad (acabado mate)
                ElseIf nombreMaterial.ToLower.Contains("wood") Then
                    currentMetallic = 0.0  ' Sin metalicidad para madera
                    currentRoughness = 0.9  ' Alta rugosidad
                ElseIf nombreMaterial.ToLower.Contains("glass") Then
                    currentMetallic = 0.0  ' Sin metalicidad para vidrio
                    currentRoughness = 0.05  ' Muy baja rugosidad
                End If
                ' Luego, intentar obtener el material con GetMaterial si tiene una cara
                If HasFace(swRenderMaterial) Then
                    Dim swLo532 As Integer = 4 ' Para modificar el material en cara
                    Try
                        swRenderMaterial = activeModel.Extension.GetMaterial(CInt(AppearanceId1(0)), configName)
                    Catch ex As Exception
                        ' No se pudo obtener el material para esta apariencia
                    End Try
                End If
                Try
                    ' ID1 and ID2 are overwritten on every pass, so the printed IDs belong to the
                    ' current appearance only.
                    swRenderMaterial.GetMaterialIds(ID1, ID2)
                Catch ex As Exception
                End Try
                ' The null-conditional read gives Nothing instead of throwing when the lookup
                ' above left no render material.
                Dim textureFileName As String = swRenderMaterial?.TextureFilename
                If Not swRenderMaterial Is Nothing Then
                    Try
                        Dim metallicAmplitude As Double = swRenderMaterial.MetallicAmplitude
                        Dim metallicFlakeMaterial As String = swRenderMaterial.MetallicFlakeMaterial
                        Dim metallicMix As Double = swRenderMaterial.MetallicMix
                        Dim metallicRoughness As Double = swRenderMaterial.MetallicRoughness
                        Dim metallicScale As Double = swRenderMaterial.MetallicScale
                        Dim metallicTexture As String = swRenderMaterial.TextureFilename
                    Catch ex As Exception
                        MsgBox("Error al recuperar propiedades Metallic: " & ex.Message)
                    End Try
                Else
                    MsgBox("No se encontró ninguna apariencia activa.")
                End If
                Debug.Print(" Appearance IDs:")
                Debug.Print(" ID1 = " & ID1)
                Debug.Print(" ID2 = " & ID2)
                Dim matProps As Object = Nothing
                ' These are the document-level values for this configuration, so every pass reads
                ' the same array. Entries 0 to 2 are taken as RGB only when at least six entries
                ' exist.
                matProps = activeModel.Extension.GetMaterialPropertyValues(swInConfigurationOpts_e.swThisConfiguration, Nothing)
                If matProps IsNot Nothing Then
                    Dim props As Double() = matProps
                    If props.Length >= 6 Then
                        currentR = props(0)
                        currentG = props(1)
                        currentB = props(2)
                        hasMaterialProperties = True
                    End If
                End If
                Debug.Print("Material encontrado: " & nombreMaterial)
                Debug.Print("RGB: " & currentR & ", " & currentG & ", " & currentB)
                Debug.Print("Metallic: " & currentMetallic & ", Roughness: " & currentRoughness)
            Next i
        Catch ex As Exception
            ' Continuar con propiedades por defecto
        End Try
        Try
        Catch ex As Exception
            ' Continuar con propiedades por defecto
        End Try
        Try
            ' Se toma el material del primer sólido de la pieza
            Dim hasBodies As Boolean = If(bodiesVar IsNot Nothing, DirectCast(bodiesVar, Object()).Length > 0, False)
            If hasBodies Then
                Dim firstBody As Body2 = CType(DirectCast(bodiesVar, Object())(0), Body2)
                Dim nombreMaterial As String = ""
                Dim materialProperties As Object = Nothing
                materialProperties = firstBody.GetMaterialPropertyValues(swInConfigurationOpts_e.swThisConfiguration, Nothing)
                If materialProperties IsNot Nothing Then
                    Dim props As Double() = DirectCast(materialProperties, Double())
                    If props.Length >= 6 Then
                        ' Unlike the appearance loop, the keyword match here uses the part's
                        ' material name for the configuration, not an appearance file name.
                        nombreMaterial = swpart.GetMaterialPropertyName2(configName, Nothing)
                        ' Entries 0 to 2 are the material's RGB, as in the appearance loop; 3 to 5
                        ' are ambient, diffuse and specular. This overrides the RGB taken from the
                        ' appearance loop.
                        currentR = props(0)
                        currentG = props(1)
                        currentB = props(2)
                        hasMaterialProperties = True
                        ' Obtener valores realistas basados en el tipo de material
                        If nombreMaterial.ToLower.Contains("metal") OrElse nombreMaterial.ToLower.Contains("steel") OrElse nombreMaterial.ToLower.Contains("alum") Then
                            currentMetallic = 0.9
                            currentRoughness = 0.2
                        ElseIf nombreMaterial.ToLower.Contains("plastic") Then
                            currentMetallic = 0.1
                            currentRoughness = 0.8
                        ElseIf nombreMaterial.ToLower.Contains("wood") Then
                            currentMetallic = 0.0
                            currentRoughness = 0.9
                        ElseIf nombreMaterial.ToLower.Contains("glass") Then
                            currentMetallic = 0.0
                            currentRoughness = 0.05
                        End If
                    End If
                End If
                Debug.Print("Material encontrado: " & nombreMaterial)
                Debug.Print("RGB: " & currentR & ", " & currentG & ", " & currentB)
                Debug.Print("Metallic: " & currentMetallic & ", Roughness: " & currentRoughness)
            End If
        Catch ex As Exception
            ' Any failure in this block is reported only to debug output, and the flag is cleared
            ' so the values are not treated as coming from a material.
            Debug.Print("Error obteniendo propiedades del material: " & ex.Message)
            hasMaterialProperties = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns True as soon as any entity the appearance is applied to is a Face2. A Nothing or
    ''' non-array entity list gives False.
    ''' </summary>
    Public Function HasFace(appearance As RenderMaterial) As Boolean
        Dim entities = appearance.GetEntities()
        If entities IsNot Nothing AndAlso entities.GetType().IsArray Then
            For Each entity In CType(entities, Object())
                If TypeOf entity Is Face2 Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' The steps run in order: licence check, active document check, export preferences, coordinate
    ''' system check, saved-path check, overwrite prompt, then save. Any failed step stops the
    ''' export with a message.
    ''' </summary>
    Sub IgsExport()
        'This macro saves the active part or assembly as an IGES file in the same directory as the SOLIDWORKS file.
        Try
            ' A False result and an exception during the check both stop the export, each with its
            ' own message.
            If ComprobarAcceso() = True Then
            Else
                respuesta = swApp.SendMsgToUser2("No tienes permiso para usar este addin, ponte en contacto con soporte", swMessageBoxIcon_e.swMbStop, swMessageBoxBtn_e.swMbOk)
                Return
            End If
        Catch ex As Exception
            respuesta = swApp.SendMsgToUser2("Error comprobando la licencia, ponte en contacto con soporte", swMessageBoxIcon_e.swMbStop, swMessageBoxBtn_e.swMbOk)
            Return
        End Try

        'Make sure there is an active document:
        swmodel = swApp.ActiveDoc
        Try
            ' The path is printed inside a Try because swmodel may still be Nothing here; the null
            ' check follows.
            Debug.Print(swmodel.GetPathName())
        Catch ex As Exception
        End Try
        If swmodel Is Nothing Then
            respuesta = swApp.SendMsgToUser2(MSG_No_existe_documento_activo, swMessageBoxIcon_e.swMbInformation, swMessageBoxBtn_e.swMbOk)
            Exit Sub
        End If

        'Make sure the active document is a part or assembly document:
        If swmodel.GetType = swDocumentTypes_e.swDocDRAWING Or swmodel.GetType = swDocumentTypes_e.swDocDRAWING Then
            respuesta = swApp.SendMsgToUser2(MSG_Esta_funcion_solo_es_aplicable_a_Piezas, swMessageBoxIcon_e.swMbInformation, swMessageBoxBtn_e.swMbOk)
            Exit Sub
        End If
        Dim Bret As Boolean
        ' This preference is set to 3 here and then to 1 inside the Try below, so 1 is the value
        ' that stays unless that later call throws.
        Bret = swApp.SetUserPreferenceIntegerValue(83, 3) ' mejora la resolución para impresiones en funcion del valor fijado

        Try
            ''''''POR SI ACASO PONER A FALSE LAS DE ABAJO
            swApp.SetUserPreferenceToggle(185, False)
            swApp.SetUserPreferenceToggle(107, False)
            swApp.SetUserPreferenceToggle(110, False)
            'CONFIGURAR LAS SIGUIENTES VARIABLES A 3 SI QUEREMOS ALTA CALIDAD QUIZA HABRA QU COMENTAR ALGUNO SI NO LO HAY EN ALTA CALIDAD EN EL ADDIN
            'CONFIGURAR A LAS SIGUIENTES VARIABLES A 1 SI QUEREMOS BAJA CALIDAD QUIZA HABRA QU COMENTAR ALGUNO SI NO LO HAY EN BAJA CALIDAD EN EL ADDIN
            swApp.SetUserPreferenceIntegerValue(83, 1) ' mejora la resolución para impresiones en funcion del valor fijado


            swApp.SetUserPreferenceToggle(107, False)
            swApp.SetUserPreferenceToggle(110, False)
            swApp.SetUserPreferenceToggle(185, False)
        Catch ex As Exception
        End Try
        ' Verificar si el sistema de coordenadas "Sistema de coordenadas1" existe
        Dim coordSysName As String = "Sistema de coordenadas1"
        Dim errorModel1 As Boolean = False ' Modelo existente en la pieza
        Dim lastFeature As SolidWorks.Interop.sldworks.Feature
        Dim modelDoc = swmodel
        Dim corrent_feature_count = modelDoc.GetFeatureCount

        ' The index count - i runs from 0 up to count - 1, and position 0 in
        ' FeatureByPositionReverse is the newest feature. With 5 features, i = 5 reads the newest
        ' and i = 1 reads the oldest. The search stops at the first CoordSys feature with exactly
        ' that name.
        For i = corrent_feature_count To 1 Step -1
            lastFeature = modelDoc.FeatureByPositionReverse(corrent_feature_count - i)
            If Not lastFeature Is Nothing Then
                Dim featureName As String = lastFeature.Name
                Debug.Print("Feature " & i & " es " & featureName)
                If featureName = coordSysName And lastFeature.GetTypeName2() = "CoordSys" Then
                    errorModel1 = True
                    Exit For
                End If
            End If
        Next

        ' Without that coordinate system the user can still go on; any answer other than Yes
        ' cancels the export.
        If errorModel1 = False Then
            respuesta = swApp.SendMsgToUser2("No existe el sistema de coordenadas Sistema de coordenadas1, quieres continuar con la exportación", swMessageBoxIcon_e.swMbWarning, swMessageBoxBtn_e.swMbYesNo)
            If Not respuesta = vbYes Then
                Exit Sub
            End If
        Else
            ' Verificar si ya está configurado
            Dim currentSelectedCoordSys As String
            Try
                ' If this read throws, currentSelectedCoordSys stays Nothing. VB compares Nothing
                ' as an empty string, so the test below is true and the preference is written.
                currentSelectedCoordSys = swApp.GetUserPreferenceStringValue(134)
            Catch ex As Exception
            End Try
            If Not currentSelectedCoordSys = coordSysName Then
                Try
                    Bret = swApp.SetUserPreferenceStringValue(134, coordSysName)
                Catch ex As Exception
                End Try
            Else
                ' Bret is only recorded and is not checked afterwards.
                Bret = True
            End If
        End If

        ' Obtener la ruta completa del archivo SOLIDWORKS
        Dim pathName As String = swmodel.GetPathName()

        ' Verificar que el archivo esté guardado
        If String.IsNullOrEmpty(pathName) Then
            respuesta = swApp.SendMsgToUser2("El documento debe estar guardado antes de exportar.", swMessageBoxIcon_e.swMbStop, swMessageBoxBtn_e.swMbOk)
            Exit Sub
        End If

        ' Cambiar la extensión del archivo a .igs
        Dim igsPathName As String = Path.ChangeExtension(pathName, ".igs")

        ' Verificar si el archivo ya existe en el directorio
        If File.Exists(igsPathName) Then
            ' Only an explicit No stops the export; any other answer goes on and overwrites the
            ' file.
            Dim overwrite = swApp.SendMsgToUser2("El archivo IGES ya existe. ¿Desea reemplazarlo?", swMessageBoxIcon_e.swMbQuestion, swMessageBoxBtn_e.swMbYesNo)
            If overwrite = swMessageBoxResult_e.swMbHitNo Then
                Exit Sub
            End If
        End If

        ' Guardar como archivo IGES con manejo de errores mejorado
        Dim saveResult As Integer
        Try
            'Save the file to the same path and filename as
            'the SOLIDWORKS file, but with a .igs extension:
            saveResult = swmodel.SaveAs3(igsPathName, swSaveAsVersion_e.swSaveAsCurrentVersion, swSaveAsOptions_e.swSaveAsOptions_Copy)
        Catch ex As Exception
            ' After an exception the user sees only the target path. saveResult is then set to a
            ' non-zero error, so the failure message below also appears.
            respuesta = swApp.SendMsgToUser2($"{igsPathName}", swMessageBoxIcon_e.swMbInformation, swMessageBoxBtn_e.swMbOk)
            saveResult = swFileSaveError_e.swGenericSaveError
        End Try

        ' Verificar el resultado de la exportación
        If saveResult = 0 Then
            respuesta = swApp.SendMsgToUser2($"Exportación a IGES completada: {igsPathName}", swMessageBoxIcon_e.swMbInformation, swMessageBoxBtn_e.swMbOk)
        Else

            respuesta = swApp.SendMsgToUser2($"Error al exportar a IGES", swMessageBoxIcon_e.swMbStop, swMessageBoxBtn_e.swMbOk)
        End If
    End Sub

    ''' <summary>
    ''' Works on the drawing passed in, or opens fullname when none is given. It visits every view
    ''' on every sheet, and views whose names start with "IS" are selected and shown in a named
    ''' orientation before the drawing is rebuilt.
    ''' </summary>
    Sub VIEWNAMECHANGE_GALVOTO(swmodel As ModelDoc2)


        'Ha habido que añadirlo porque el worker no funcionaba por no saber porque no abre el ficehro
        If String.IsNullOrEmpty(fullname) Then fullname = "D:\Proyectos\Configurador\Ofertas_Web\2025\OF000001\Cad\Plano_ejemplo.SLDDRW"

        If swmodel Is Nothing Then
            Dim swFile As SolidWorksFile
            ' If the open returns Nothing, the null-conditional gives Nothing and the check below
            ' ends the routine with a message.
            swFile = OpenSolidWorksFile(swApp, fullname, True, "")
            swmodel = swFile?.Model
        End If
        Try
            Debug.Print(swmodel.GetPathName())
        Catch ex As Exception
        End Try
        If swmodel Is Nothing Then
            respuesta = swApp.SendMsgToUser2(MSG_No_existe_documento_activo, swMessageBoxIcon_e.swMbInformation, swMessageBoxBtn_e.swMbOk)
            Exit Sub
        End If

        Dim sRes As String

        ' sRes is fixed to "V" here, so views starting with "IS" take the select-and-reorient
        ' branch instead of being deleted.
        sRes = "V" ' valor por defecto Vertical


        Dim swDrawing As SolidWorks.Interop.sldworks.IDrawingDoc
        Dim swRetval As Object

        ' The model is stored in the shared drawing field and read back through the IDrawingDoc
        ' interface, so other code sees the same drawing.
        VariablesGlobales.swdraw = swmodel
        swDrawing = VariablesGlobales.swdraw

        ' GetViews returns one array per sheet. Each array starts with the sheet itself, followed
        ' by its drawing views, so the sheet is also visited and tested by name.
        swRetval = swDrawing.GetViews()
        If Not swRetval Is Nothing Then

            Try
                For Each vSheet In CType(swRetval, Object())

                    For Each vView In CType(vSheet, Object())
                        Dim iView As SolidWorks.Interop.sldworks.IView = vView

                        Try
                            Console.WriteLine(iView.Name)
                        Catch ex As Exception
                        End Try

                        Try
                            ' Publishing the view in VariablesGlobales lets all the steps below
                            ' work on that shared reference.
                            VariablesGlobales.CurrentView = iView
                        Catch ex As Exception
                        End Try
                        Try
                            System.Diagnostics.Debug.Print("    " & VariablesGlobales.CurrentView.GetName2 & " [" & VariablesGlobales.CurrentView.Type & "]")

                            Dim vista As String = VariablesGlobales.CurrentView.GetName2()

                            Debug.Print(vista)

                            ' The prefix is compared case-insensitively, so names such as "ISO1"
                            ' and "Isometrica" both match.
                            Dim Prefijo As String = Left(vista, 2)
                            Dim posicion = "UP"

                            If LCase(Prefijo) = LCase("IS") Then
                                If sRes = "H" Then

                                    ' With Append set to False the selection is replaced, so
                                    ' EditDelete removes only this view.
                                    VariablesGlobales.bret = swmodel.Extension.SelectByID2(vista, "DRAWINGVIEW", 0, 0, 0, False, 0, Nothing, 0)

                                    swmodel.EditDelete()

                                Else

                                    Try
                                        VariablesGlobales.bret = swmodel.Extension.SelectByID2(vista, "DRAWINGVIEW", 0, 0, 0, False, 0, Nothing, 0)
                                    Catch ex As Exception
                                    End Try

                                    ' posicion is always "DOWN" at this point, so a successful
                                    ' selection always leads to the "ISO_V2" branch.
                                    posicion = "DOWN"
                                    If VariablesGlobales.bret Then

                                        'Pare realizarlo sobre la seleccion
                                        If posicion = "UP" Then
                                            Try
                                                swmodel.ShowNamedView2("ISO_V", -1)
                                            Catch ex As Exception
                                            End Try
                                        Else
                                            Try
                                                ' Each call has its own Try, so a failure in showing
                                                ' or updating the named view does not prevent the
                                                ' rebuild.
                                                swmodel.ShowNamedView2("ISO_V2", -1)
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                VariablesGlobales.bret = swmodel.Extension.UpdateStandardViews("ISO_V2", -1)
                                            Catch ex As Exception
                                            End Try

                                            Try
                                                ' Passing False rebuilds every level of the
                                                ' document, not only the top level.
                                                swmodel.ForceRebuild3(False)
                                            Catch ex As Exception
                                            End Try

                                        End If

                                    End If

                                End If
                            End If


                            ' This runs for every visited view, not only the "IS" ones. A failure
                            ' here is caught by the enclosing Catch, and the loop moves on to the
                            ' next view.
                            VariablesGlobales.CurrentView.UseDefaultAlignment()

                        Catch ex As Exception
                        End Try

                    Next
                Next
            Catch ex As Exception
            End Try

        End If

        Exit Sub

    End Sub

    ''' <summary>
    ''' Checks that the application instance is usable and then makes sure the shared swmodel holds
    ''' a document, either the active one or one opened from fullname.
    ''' </summary>
    Sub organizar_vistas_de_dibujo(swApp As SolidWorks.Interop.sldworks.SldWorks)
        If swApp Is Nothing Then
            ' Only a null instance throws; every other problem is handled inside the routine.
            Throw New ArgumentNullException("swApp", "La instancia de SolidWorks no puede ser nula.")
        End If


        Try
            ' Setting Visible is used as a test that the instance still responds. If it throws, a
            ' new instance is started and it replaces the parameter for the rest of this method
            ' only.
            swApp.Visible = True
        Catch ex As Exception
            swApp = StartSolidWorks("2023")
        End Try

        ' This assigns the shared class field, so later routines that read swmodel see the chosen
        ' document. A failed open leaves it as Nothing.
        swmodel = swApp.ActiveDoc
        If swmodel Is Nothing Then
            Dim swFile As SolidWorksFile
            swFile = OpenSolidWorksFile(swApp, fullname, True, "")
            swmodel = swFile?.Model
        End If

    End Sub
End Class
