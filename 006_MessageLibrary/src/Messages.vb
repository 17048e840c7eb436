''' <summary>
''' Holds the Spanish user-facing message texts as public string fields, plus an integer-keyed
''' dictionary that numbers most of them. Callers can fetch a text by id, or find the id of a text
''' they already hold. The field initializers run first, in declaration order. The dictionary
''' initializer then reads the values the fields hold at that moment, so at startup both share the
''' same string instances. GetMessageById and GetIdByMessage search only the dictionary, so a field
''' with no entry there is reachable only by its name. Some texts are whole sentences; others are
''' fragments with a leading or trailing space, meant to be joined to a name, path or error detail.
''' </summary>
Public Module Messages

#Region "MESSAGE FIELDS"

    ''' <summary>
    ''' This text opens with an inverted exclamation mark but has no closing one, and it ends in a
    ''' space, so it reads as the first half of a sentence. The trailing space separates whatever
    ''' text is appended after it. As the first field it is id 1 in MessageDictionary. Ids follow
    ''' declaration order from here: id n is the nth field from the top, up to id 172.
    ''' </summary>
    Public MSG_El_plano_ya_existe_en_la_ubicacion_ As String = "¡El plano ya existe en la ubicación "
    ''' <summary>
    ''' The fields from here through MSG_Quieres_exportarlas_en_archivos_indendientes are complete
    ''' yes/no questions written with Spanish opening question marks. They carry no leading or
    ''' trailing space, so nothing is meant to be joined to them. Their ids are 2 to 9.
    ''' </summary>
    Public MSG_Desea_eliminar_las_cotas_colgantes_en_todas_las_hojas As String = "¿Desea eliminar las cotas colgantes en todas las hojas?"
    Public MSG_Deseas_Fijar_el_componente As String = "¿Deseas Fijar el componente?"
    Public MSG_Desplegar_todas_las_configuraciones As String = "¿Desplegar todas las configuraciones?"
    ''' <summary>
    ''' Any edit to a field's text, even a single character, changes what GetIdByMessage returns for
    ''' a caller that still holds the old text. That old text then maps to -1, because the lookup
    ''' compares whole strings.
    ''' </summary>
    Public MSG_Esta_seguro_de_que_desea_eliminar_las_propiedades_marcadas As String = "¿Está seguro de que desea eliminar las propiedades marcadas?"
    Public MSG_Exportar_todas_las_configuraciones As String = "¿Exportar todas las configuraciones?"
    Public MSG_Quieres_dibujar_un_croquis_3D_que_represente_el_cuadro_delimitador As String = "¿Quieres dibujar un croquis 3D que represente el cuadro delimitador?"
    Public MSG_Quieres_exportar_todas_las_hojas_del_plano As String = "¿Quieres exportar todas las hojas del plano?"
    Public MSG_Quieres_exportarlas_en_archivos_indendientes As String = "¿Quieres exportarlas en archivos indendientes?"
    Public MSG_Archivo_de_version_futura As String = "Archivo de versión futura"
    Public MSG_Chapa_desplegada As String = "Chapa desplegada!"
    Public MSG_Conexion_FTP_guardada As String = "Conexión FTP guardada"
    ''' <summary>
    ''' This one-word fragment ends in a space, so a name appended directly after it is separated by
    ''' exactly one space. For example, MSG_Creada_ &amp; "X" gives "Creada X". Its id is 13.
    ''' </summary>
    Public MSG_Creada_ As String = "Creada "
    ''' <summary>
    ''' The Debe and Debes fields from here on are validation texts for a selection or input left
    ''' empty. Some end with a period and some do not, so any caller that appends text to them must
    ''' supply its own separator.
    ''' </summary>
    Public MSG_Debe_marcar_al_menos_un_archivo_para_proceder As String = "Debe marcar al menos un archivo para proceder."
    Public MSG_Debe_marcar_al_menos_una_propiedad_para_proceder As String = "Debe marcar al menos una propiedad para proceder."
    Public MSG_Debe_seleccionar_al_menos_un_tipo_de_accion_para_la_propiedad As String = "Debe seleccionar al menos un tipo de acción para la propiedad."
    Public MSG_Debe_seleccionar_al_menos_un_tipo_de_archivo As String = "Debe seleccionar al menos un tipo de archivo."
    Public MSG_Debe_seleccionar_al_menos_una_opcion_donde_aplicar_la_propieda_en_General_o_Configuracion_personalizada As String = "Debe seleccionar al menos una opción donde aplicar la propieda en General o Configuración personalizada."
    Public MSG_Debes_activar_la_licencia_para_usar_esta_funcion As String = "Debes activar la licencia para usar esta función."
    Public MSG_Debes_guardar_el_documento_antes_de_ejecutar_la_funcion As String = "Debes guardar el documento antes de ejecutar la función"
    Public MSG_Debes_Guardar_la_imagen_antes_de_continuar As String = "Debes Guardar la imagen antes de continuar."
    Public MSG_Debes_indicar_un_nombre_de_archivo_de_salida_valido As String = "Debes indicar un nombre de archivo de salida válido"
    Public MSG_Debes_marcar_al_menos_un_componente As String = "Debes marcar al menos un componente"
    ''' <summary>
    ''' This text and MSG_Debes_seleccionar_al_menos_un_componente (id 29) differ only in the verb,
    ''' marcar versus seleccionar. Each has its own id, and GetIdByMessage tells them apart only by
    ''' exact text.
    ''' </summary>
    Public MSG_Debes_marcar_al_menos_un_plano As String = "Debes marcar al menos un plano"
    Public MSG_Debes_marcar_al_menos_un_plano_de_referencia As String = "Debes marcar al menos un plano de referencia"
    Public MSG_Debes_marcar_al_menos_un_plano_de_referencia_sobre_el_que_hacer_los_nuevos_planos As String = "Debes marcar al menos un plano de referencia sobre el que hacer los nuevos planos"
    Public MSG_Debes_marcar_al_menos_una_configuracion As String = "Debes marcar al menos una configuración"
    Public MSG_Debes_marcar_una_configuracion_de_referencia_distinta_a_la_de_separacion As String = "Debes marcar una configuración de referencia distinta a la de separación"
    Public MSG_Debes_seleccionar_al_menos_un_componente As String = "Debes seleccionar al menos un componente"
    Public MSG_Debes_seleccionar_al_menos_una_opcion As String = "Debes seleccionar al menos una opción"
    Public MSG_Debes_seleccionar_al_menos_una_opcion_de_configuracion_personalizada As String = "Debes seleccionar al menos una opción de configuración personalizada."
    Public MSG_Debes_seleccionar_un_componente_de_primer_nivel As String = "Debes seleccionar un componente de primer nivel"
    ''' <summary>
    ''' This text (id 33) is the leading part of the next field's text (id 34), which adds a clause
    ''' after a comma. A lookup of the shorter text never matches the longer one, because the
    ''' comparison is on the whole string.
    ''' </summary>
    Public MSG_Debes_seleccionar_una_ruta_de_guardado_valida As String = "Debes seleccionar una ruta de guardado válida"
    Public MSG_Debes_seleccionar_una_ruta_de_guardado_valida_error_en_el_directorio_seleccionado As String = "Debes seleccionar una ruta de guardado válida, error en el directorio seleccionado"
    Public MSG_Debes_Seleccionar_una_ruta_FTP_valida As String = "Debes Seleccionar una ruta FTP válida"
    Public MSG_Debes_seleccionar_una_ruta_valida As String = "Debes seleccionar una ruta válida"
    Public MSG_Descarga_finalizada As String = "Descarga finalizada"
    ''' <summary>
    ''' This text is in English, unlike its neighbours. Like every entry it is returned verbatim,
    ''' since the module has no translation step. Its id is 38.
    ''' </summary>
    Public MSG_docmgrapp_is_nothing As String = "docmgrapp is nothing"
    Public MSG_El_archivo_tiene_que_tener_mas_de_una_configuracion As String = "El archivo tiene que tener mas de una configuración"
    ''' <summary>
    ''' This fragment ends with a colon and a space, so a file name appended directly reads as label
    ''' and value. For example, MSG_El_archivo_ &amp; "a.txt" gives "El archivo: a.txt".
    ''' MSG_El_plano_ and several Error prefixes below follow the same pattern.
    ''' </summary>
    Public MSG_El_archivo_ As String = "El archivo: "
    Public MSG_El_directorio_no_existe As String = "El directorio no existe."
    Public MSG_El_documento_activo_no_se_ha_guardado_todavia As String = "El documento activo no se ha guardado todavía"
    Public MSG_El_documento_se_encuentra_en_modo_lectura_Quieres_cerrar_sin_guardar As String = "El documento se encuentra en modo lectura, ¿Quieres cerrar sin guardar?"
    Public MSG_El_fichero_ya_existe_desea_reemplazarlo As String = "El fichero ya existe, desea reemplazarlo?"
    Public MSG_El_modelo_activo_es_distinto_del_inicial_vuelva_a_ejecutar_la_funcion As String = "El modelo activo es distinto del inicial, vuelva a ejecutar la función!"
    Public MSG_El_nombre_de_la_propiedad_no_puede_estar_vacio_o_contener_solo_espacios_en_blanco As String = "El nombre de la propiedad no puede estar vacío o contener solo espacios en blanco."
    Public MSG_El_nuevo_valor_para_la_propiedad_esta_vacio_deseas_agregar_la_propiedad As String = "El nuevo valor para la propiedad esta vacío, ¿deseas agregar la propiedad?"
    ''' <summary>
    ''' This prefix ends with a space, and the suffix fields that begin with a space close the
    ''' sentence, so a name placed between the two gets one space on each side. For example,
    ''' MSG_El_Pdf_ &amp; "a.pdf" &amp; MSG__existe_quieres_reemplazarlo gives "El Pdf a.pdf existe,
    ''' ¿quieres reemplazarlo?".
    ''' </summary>
    Public MSG_El_Pdf_ As String = "El Pdf "
    Public MSG_El_Pdf_Existe_quieres_reemplazarlo As String = "El Pdf Existe, quieres reemplazarlo?"
    ''' <summary>
    ''' This text is entirely uppercase. Under the default binary Option Compare, GetIdByMessage
    ''' matches only this exact casing, so the same words in lowercase return -1. Its id is 50.
    ''' </summary>
    Public MSG_EL_PLANO_NO_EXISTE_O_NO_SE_ENCUENTRA As String = "EL PLANO NO EXISTE O NO SE ENCUENTRA"
    ''' <summary>
    ''' This prefix has id 51 and ends with ": ". For example, MSG_El_plano_ &amp; "A-01" gives "El
    ''' plano: A-01".
    ''' </summary>
    Public MSG_El_plano_ As String = "El plano: "
    Public MSG_El_valor_a_reemplazar_para_la_propiedad_esta_vacio_deseas_agregar_la_propiedad As String = "El valor a reemplazar para la propiedad esta vacío, ¿deseas agregar la propiedad?"
    Public MSG_El_valor_de_configuracion_especifica_no_puede_estar_vacio_o_contener_solo_espacios_en_blanco As String = "El valor de configuración especifica no puede estar vacío o contener solo espacios en blanco."
    Public MSG_El_valor_evaluado_para_la_propiedad_no_puede_estar_vacio_o_contener_solo_espacios_en_blanco As String = "El valor evaluado para la propiedad no puede estar vacío o contener solo espacios en blanco."
    Public MSG_El_valor_para_la_propiedad_esta_vacio_deseas_agregar_la_propiedad As String = "El valor para la propiedad esta vacío, ¿deseas agregar la propiedad?"
    Public MSG_Elementos_eliminados As String = "Elementos eliminados"
    ''' <summary>
    ''' This prefix has id 57 and ends with a space for the name that follows. It is a separate
    ''' entry from MSG_Elementos_eliminados (id 56), which is a complete phrase.
    ''' </summary>
    Public MSG_Eliminado_ As String = "Eliminado "
    Public MSG_Error_abriendo_el_archivo As String = "Error abriendo el archivo"
    Public MSG_Error_abriendo_el_plano As String = "Error abriendo el plano"
    Public MSG_Error_abriendo_la_carpeta As String = "Error abriendo la carpeta"
    ''' <summary>
    ''' The server name is written literally inside this text, so changing the host shown to users
    ''' means editing this string. The text ends with ": " so a connection error detail can follow.
    ''' Its id is 61.
    ''' </summary>
    Public MSG_Error_al_conectar_con_el_servidor_ardalrelioes_ As String = "Error al conectar con el servidor ar.vendor.example: "
    ''' <summary>
    ''' This prefix ends with a colon and no trailing space, unlike most prefixes here, so any
    ''' appended text starts directly after the colon.
    ''' </summary>
    Public MSG_Error_al_eliminar_el_archivo As String = "Error al eliminar el archivo:"
    Public MSG_Error_al_importar_el_archivo_ As String = "Error al importar el archivo: "
    Public MSG_Error_al_procesar_una_fila_ As String = "Error al procesar una fila: "
    Public MSG_Error_cambiando_los_formatos As String = "Error cambiando los formatos"
    Public MSG_Error_cargando_formulario As String = "Error cargando formulario!"
    ''' <summary>
    ''' This text ends with "en: " so the folder path can follow it with one space. Its id is 67.
    ''' </summary>
    Public MSG_Error_creando_la_carpeta_de_destino_del_informe_revisa_tus_permisos_en_ As String = "Error creando la carpeta de destino del informe, revisa tus permisos en: "
    Public MSG_Error_creando_la_carpeta_ As String = "Error creando la carpeta: "
    Public MSG_Error_creando_plano_con_la_plantilla_ As String = "Error creando plano con la plantilla: "
    Public MSG_Error_descargando_en_la_ruta_seleccionada_pruebe_otra As String = "Error descargando en la ruta seleccionada, pruebe otra"
    Public MSG_Error_en_la_funcion_ As String = "Error en la función: "
    Public MSG_Error_exportando_los_archivos As String = "Error exportando los archivos"
    ''' <summary>
    ''' This is one of three generic error prefixes: MSG_Error_Generico_ (id 73), MSG_Error_ (id 77)
    ''' and, lower down and unmapped, MSG_Ocurrio_un_error_. Each has distinct text, so
    ''' GetIdByMessage tells them apart.
    ''' </summary>
    Public MSG_Error_Generico_ As String = "Error Genérico: "
    Public MSG_Error_guardando_la_imagen As String = "Error guardando la imagen"
    Public MSG_Error_obteniendo_el_componente_seleccionado As String = "Error obteniendo el componente seleccionado"
    Public MSG_Error_obteniendo_el_proceso_SolidWorks As String = "Error obteniendo el proceso SolidWorks."
    ''' <summary>
    ''' GetMessageById(77) returns this "Error: " string, because 77 is this field's position in
    ''' declaration order. A lookup of "Error:" without the trailing space returns -1.
    ''' </summary>
    Public MSG_Error_ As String = "Error: "
    ''' <summary>
    ''' These five document-type guards differ only in the kind of document named. They have ids 78
    ''' to 82.
    ''' </summary>
    Public MSG_Esta_funcion_solo_es_aplicable_a_Ensamblajes As String = "Esta función solo es aplicable a Ensamblajes."
    Public MSG_Esta_funcion_solo_es_aplicable_a_Piezas_de_chapa As String = "Esta función solo es aplicable a Piezas de chapa"
    Public MSG_Esta_funcion_solo_es_aplicable_a_piezas_y_ensamblajes As String = "Esta función solo es aplicable a piezas y ensamblajes."
    Public MSG_Esta_funcion_solo_es_aplicable_a_Piezas As String = "Esta función solo es aplicable a Piezas."
    Public MSG_Esta_funcion_solo_es_aplicable_a_planos As String = "Esta función solo es aplicable a planos."
    ''' <summary>
    ''' This text ends with a space after the version number, leaving room for appended text. Its id
    ''' is 83.
    ''' </summary>
    Public MSG_Esta_funcion_solo_es_compatible_a_partir_de_SolidWorks_2024_ As String = "Esta función solo es compatible a partir de SolidWorks 2024 "
    Public MSG_Existen_mas_documentos_abiertos_cierralos_antes_de_continuar As String = "Existen más documentos abiertos, cierralos antes de continuar."
    Public MSG_Existen_planos_abiertos_cierrelos_antes_de_continuar As String = "Existen planos abiertos, cierrelos antes de continuar"
    Public MSG_Existen_vistas_con_referencias_a_archivos_distintos As String = "Existen vistas con referencias a archivos distintos"
    Public MSG_Fallo_cargando_el_addin_de_AR As String = "Fallo cargando el addin de AR"
    Public MSG_Ha_cambiado_el_modelo_activo_se_actualizaran_los_datos As String = "Ha cambiado el modelo activo, se actualizarán los datos"
    Public MSG_Ha_superado_su_cuota_maxima_de_almacenamiento_en_FileBoxQr As String = "Ha superado su cuota máxima de almacenamiento en FileBoxQr"
    Public MSG_Html_creado_quieres_abrir_la_ubicacion As String = "Html creado, quieres abrir la ubicación?"
    Public MSG_Imagen_guardada As String = "Imagen guardada!"
    ''' <summary>
    ''' The "!." ending is part of the stored text, so GetIdByMessage matches only with both
    ''' characters present. Its id is 92.
    ''' </summary>
    Public MSG_Impresion_terminada As String = "Impresión terminada!."
    Public MSG_Introduce_un_nombre_para_la_carpeta As String = "Introduce un nombre para la carpeta"
    Public MSG_La_carpeta_no_existe As String = "La carpeta no existe"
    Public MSG_La_pieza_tiene_asignado_un_material_quieres_eliminarlo_para_poder_aplicar_la_funcion As String = "La pieza tiene asignado un material, ¿quieres eliminarlo para poder aplicar la función?"
    Public MSG_La_ruta_no_existe As String = "La ruta no existe."
    Public MSG_Las_propiedades_marcadas_han_sido_eliminadas_con_exito As String = "Las propiedades marcadas han sido eliminadas con éxito."
    Public MSG_Listado_de_Propiedades_Guardado As String = "Listado de Propiedades Guardado."
    Public MSG_Marca_al_menos_una_accion_a_realizar As String = "Marca al menos una acción a realizar."
    Public MSG_Marca_almenos_un_tipo_de_archivo_para_anadir_al_listado As String = "Marca almenos un tipo de archivo para añadir al listado."
    Public MSG_Necesita_tener_predefinida_una_plantilla_de_dibujo_por_defecto As String = "Necesita tener predefinida, una plantilla de dibujo por defecto"
    ''' <summary>
    ''' Ids 102 to 104 hold a site address literally inside the text. Two of them share the same
    ''' opening, and id 103 extends the text of id 102, so each must be matched in full.
    ''' </summary>
    Public MSG_Necesitas_conexion_al_sitio_https__ardalrelioes_ As String = "Necesitas conexión al sitio https://ar.vendor.example/"
    Public MSG_Necesitas_conexion_al_sitio_https__ardalrelioes__para_usar_esta_funcion As String = "Necesitas conexión al sitio https://ar.vendor.example/ para usar esta función"
    Public MSG_Necesitas_conexion_al_sitio_https__dalrelioes__para_la_activacion_de_la_licencia As String = "Necesitas conexión al sitio https://vendor.example/ para la activación de la licencia"
    ''' <summary>
    ''' These two fields state the same template requirement for two export options. They are kept
    ''' as separate entries with ids 105 and 106.
    ''' </summary>
    Public MSG_Necesitas_tener_predefinida_una_plantilla_de_dibujo_por_defecto_para_poder_exportar_las_3_vistas As String = "Necesitas tener predefinida una plantilla de dibujo por defecto para poder exportar las 3 vistas"
    Public MSG_Necesitas_tener_predefinida_una_plantilla_de_dibujo_por_defecto_para_poder_usar_la_opcion_Exportar_3_vistas_escala_11_dxf_dwg As String = "Necesitas tener predefinida una plantilla de dibujo por defecto para poder usar la opción: Exportar 3 vistas escala 1:1 dxf/dwg"
    Public MSG_No_esta_conectado_a_red As String = "No esta conectado a red"
    Public MSG_No_estas_conectado_al_ftp As String = "No estás conectado al ftp"
    ''' <summary>
    ''' Several near-identical texts report a missing active document: ids 109, 110, 113 and 114.
    ''' They differ in capitalization and wording. Because GetIdByMessage compares exact text, the
    ''' id it finds depends on which variant the caller holds.
    ''' </summary>
    Public MSG_No_existe_documento_activo_vuelva_a_ejecutar_la_funcion As String = "No existe documento activo, vuelva a ejecutar la función!"
    Public MSG_No_existe_documento_activo As String = "No existe documento activo."
    Public MSG_No_existe_documentos_abiertos_que_se_hayan_guardado As String = "No existe documentos abiertos que se hayan guardado."
    Public MSG_No_existe_ningun_componente_seleccionado As String = "No existe ningún componente seleccionado"
    Public MSG_No_existe_ningun_documento_abierto As String = "No existe ningún documento abierto"
    Public MSG_No_Existe_ningun_documento_activo As String = "No Existe ningún documento activo"
    Public MSG_No_Existe_ningun_documento_activo_solo_podra_subir_archivos_desde_el_explorador As String = "No Existe ningún documento activo, solo podrá subir archivos desde el explorador"
    Public MSG_No_existe_una_ruta_valida_ As String = "No existe una ruta válida "
    Public MSG_No_hay_conexion_al_dominio_dalrelioes_ As String = "No hay conexión al dominio vendor.example "
    Public MSG_No_hay_ningun_elemento_seleccionado As String = "No hay ningún elemento seleccionado"
    Public MSG_No_hay_ninguna_propiedad_marcada_para_eliminar As String = "No hay ninguna propiedad marcada para eliminar."
    Public MSG_No_hay_un_modelo_activo As String = "No hay un modelo activo"
    Public MSG_No_se_encuentra_el_archivo_de_imagen As String = "No se encuentra el archivo de imagen.."
    Public MSG_No_se_encuentra_o_no_se_puede_cargar_el_modelo_seleccionado As String = "No se encuentra, o no se puede cargar el modelo seleccionado"
    ''' <summary>
    ''' This prefix ends with ": " so the conflicting drawing name can follow. Its id is 123.
    ''' </summary>
    Public MSG_No_se_guardara_el_plano_ya_existe_un_plano_con_el_nombre_ As String = "No se guardará el plano, ya existe un plano con el nombre: "
    Public MSG_No_se_ha_cargado_ningun_codigo_QR As String = "No se ha cargado ningún codigo QR."
    ''' <summary>
    ''' The QR fields pair fragments with full sentences. Ids 125, 127 and 129 stop after "Antes de
    ''' insertar " or "Antes de guardar ", and ids 126, 128, 130 and 131 are the complete sentences.
    ''' </summary>
    Public MSG_No_se_ha_cargado_ningun_Codigo_QR_Antes_de_insertar_ As String = "No se ha cargado ningún Código QR. Antes de insertar "
    Public MSG_No_se_ha_cargado_ningun_Codigo_QR_Antes_de_insertar_debe_cargar_un_codigo_QR As String = "No se ha cargado ningún Código QR. Antes de insertar debe cargar un código QR."
    Public MSG_No_se_ha_generado_el_Codigo_QR_Antes_de_guardar_ As String = "No se ha generado el Código QR. Antes de guardar "
    Public MSG_No_se_ha_generado_el_Codigo_QR_Antes_de_guardar_debe_generar_un_codigo_QR As String = "No se ha generado el Código QR. Antes de guardar debe generar un código QR."
    ''' <summary>
    ''' Joining this fragment (id 129) with "debe generar un código QR." reproduces the text of id
    ''' 130 exactly. So GetIdByMessage on the joined string returns 130, not 129.
    ''' </summary>
    Public MSG_No_se_ha_generado_el_Codigo_QR_Antes_de_insertar_ As String = "No se ha generado el Código QR. Antes de insertar "
    Public MSG_No_se_ha_generado_el_Codigo_QR_Antes_de_insertar_debe_generar_un_codigo_QR As String = "No se ha generado el Código QR. Antes de insertar debe generar un código QR."
    ''' <summary>
    ''' This text differs from id 130 only by "insertarlo" versus "insertar", so the two map to
    ''' different ids. Its id is 131.
    ''' </summary>
    Public MSG_No_se_ha_generado_el_Codigo_QR_Antes_de_insertarlo_debe_generar_un_codigo_QR As String = "No se ha generado el Código QR. Antes de insertarlo debe generar un código QR."
    Public MSG_No_se_puede_abrir_el_archivo_de_ayuda_ As String = "No se puede abrir el archivo de ayuda "
    ''' <summary>
    ''' This prefix ends with ": " for the file name. The plain help-file prefix just above ends
    ''' with a space instead.
    ''' </summary>
    Public MSG_No_se_puede_abrir_el_archivo_de_Terminos_de_Licencia_ As String = "No se puede abrir el archivo de Términos de Licencia: "
    Public MSG_No_se_puede_abrir_el_archivo_version_futura As String = "No se puede abrir el archivo, versión futura"
    Public MSG_No_se_puede_abrir_el_archivo_ As String = "No se puede abrir el archivo: "
    Public MSG_No_se_puede_anadir_planos_al_listado As String = "No se puede añadir planos al listado"
    Public MSG_No_se_puede_descargar_el_archivo_en_la_ruta_local_seleccionada As String = "No se puede descargar el archivo en la ruta local seleccionada"
    ''' <summary>
    ''' This prefix ends with a space so the folder name follows directly. Its id is 138.
    ''' </summary>
    Public MSG_No_se_puede_eliminar_la_carpeta_FTP_ As String = "No se puede eliminar la carpeta FTP "
    Public MSG_No_se_puede_eliminar_la_carpeta_raiz_del_FTP As String = "No se puede eliminar la carpeta raíz del FTP"
    Public MSG_No_se_pueden_crear_carpetas_en_el_directorio_raiz_de_FileBoxQR As String = "No se pueden crear carpetas en el directorio raíz de FileBoxQR"
    Public MSG_No_se_pueden_subir_archivos_al_directorio_raiz_de_FileBoxQR As String = "No se pueden subir archivos al directorio raíz de FileBoxQR"
    Public MSG_No_se_pueden_subir_Carpetas_al_directorio_FTP As String = "No se pueden subir Carpetas al directorio FTP"
    Public MSG_No_se_pueden_subir_elementos_en_el_directorio_raiz_de_FileBoxQR As String = "No se pueden subir elementos en el directorio raíz de FileBoxQR"
    Public MSG_No_tienes_conexion_a_internet_necesaria_para_el_uso_de_la_apliacion As String = "No tienes conexión a internet, necesaria para el uso de la apliación"
    Public MSG_Nombre_de_guardado_PDF_Report_no_valido As String = "Nombre de guardado PDF Report no válido"
    ''' <summary>
    ''' This text ends with "Error: " so an exception message can be appended. Its id is 146.
    ''' </summary>
    Public MSG_Ocurrio_un_error_al_eliminar_las_propiedades_Error_ As String = "Ocurrió un error al eliminar las propiedades. Error: "
    ''' <summary>
    ''' This text (id 147) is a complete instruction, with nothing meant to be joined to it.
    ''' </summary>
    Public MSG_Para_que_los_cambios_surjan_efecto_cierre_y_vuelva_a_iniciar_la_funcion As String = "Para que los cambios surjan efecto, cierre y vuelva a iniciar la función"
    Public MSG_Pdf_creado_quieres_abrir_la_ubicacion As String = "Pdf creado, quieres abrir la ubicación?"
    Public MSG_Plano_no_encontrado As String = "Plano no encontrado"
    Public MSG_Proceso_Cancelado As String = "Proceso Cancelado"
    Public MSG_Proceso_Terminado As String = "Proceso Terminado"
    ''' <summary>
    ''' This prefix ends with ": " so the property name can follow. Its id is 152.
    ''' </summary>
    Public MSG_Propiedad_guardada_o_actualizada_ As String = "Propiedad guardada o actualizada: "
    Public MSG_Propiedades_importadas As String = "Propiedades importadas."
    Public MSG_Se_eliminaran_del_servidor_los_elementos_marcados As String = "Se eliminarán del servidor los elementos marcados"
    Public MSG_Se_va_a_proceder_a_calcular_el_espacio_utilizado_en_el_servidor_para_la_realidad_aumentada_Este_proceso_puede_tardar_unos_segundos As String = "Se va a proceder a calcular el espacio utilizado en el servidor para la realidad aumentada. Este proceso puede tardar unos segundos."
    Public MSG_Selecciona_al_menos_un_formato_de_salida As String = "Selecciona al menos un formato de salida!"
    ''' <summary>
    ''' The ellipsis here is three separate periods, so a match needs all three. Its id is 157.
    ''' </summary>
    Public MSG_Selecciona_un_nodo As String = "Selecciona un nodo..."
    Public MSG_Selecciona_una_plantilla_del_listado As String = "Selecciona una plantilla del listado"
    Public MSG_Seleccione_Active_Model_en_el_tipo_de_archivo_a_subir As String = "Seleccione Active Model en el tipo de archivo a subir"
    Public MSG_Seleccione_Pc_File_en_el_tipo_de_archivo_a_subir As String = "Seleccione Pc File en el tipo de archivo a subir"
    Public MSG_Si_deseas_mas_espacio_contactacta_con_info_weldatec_solutionscom As String = "Si deseas más espacio contactacta con: info@vendor.example"
    Public MSG_Subida_finalizada As String = "Subida finalizada"
    ''' <summary>
    ''' The doubled apostrophes are literal characters in a Visual Basic string, not an escape, so
    ''' the text shows two apostrophes on each side of the option name. GetIdByMessage needs them in
    ''' that same form. Its id is 163.
    ''' </summary>
    Public MSG_Teniendo_seleccionada_la_opcion_guardado_Hojas_en_mismo_archivo_los_planos_con_mas_de_una_hoja_se_guardaran_con_el_nombre_de_archivo_por_defecto As String = "Teniendo seleccionada la opción guardado ''Hojas en mismo archivo'' los planos con más de una hoja se guardarán con el nombre de archivo por defecto"
    ''' <summary>
    ''' These three English texts have ids 164 to 166.
    ''' </summary>
    Public MSG_The_first_option_was_clicked As String = "The first option was clicked"
    Public MSG_The_second_option_was_clicked As String = "The second option was clicked"
    Public MSG_The_third_option_was_clicked As String = "The third option was clicked"
    ''' <summary>
    ''' This text and MSG_Debes_guardar_el_documento_antes_de_ejecutar_la_funcion (id 20) carry a
    ''' similar request in different wording. They are distinct entries, with this one at id 167.
    ''' </summary>
    Public MSG_Tienes_que_guardar_el_documento_antes_de_continuar As String = "Tienes que guardar el documento antes de continuar"
    Public MSG_Tienes_que_guardar_el_plano_antes_de_continuar As String = "Tienes que guardar el plano antes de continuar"
    Public MSG_Tu_carpeta_de_archivos_en_el_servidor_de_AR_esta_llena_contacta_con_soporte_para_ampliarla As String = "Tu carpeta de archivos en el servidor de AR está llena, contacta con soporte para ampliarla."
    Public MSG_Un_plano_con_el_mismo_nombre_esta_abierto As String = "Un plano con el mismo nombre está abierto"
    Public MSG_Url_copiada_en_el_portapapeles As String = "Url copiada en el portapapeles"
    ''' <summary>
    ''' This is the last field whose id equals its declaration position: id 172.
    ''' </summary>
    Public MSG_Ya_existe_la_carpeta As String = "Ya existe la carpeta!"
    ''' <summary>
    ''' This field has no entry in MessageDictionary. Id 172 is the field above and id 173 is the
    ''' field below, so from here on each id equals the declaration position minus one.
    ''' GetIdByMessage returns -1 for this text, and GetMessageById cannot return it.
    ''' </summary>
    Public MSG_Calculando_el_espacio_utilizado_en_el_servidor As String = "Calculando el espacio utilizado en el servidor....."
    ''' <summary>
    ''' Fields whose names begin with a double underscore hold suffixes that start with a space, so
    ''' they attach to a name without an added separator. For example, MSG_El_archivo_ &amp; "a.txt"
    ''' &amp; MSG__y_esta_en_modo_lectura gives "El archivo: a.txt y está en modo lectura". These
    ''' suffixes take ids 173 to 177.
    ''' </summary>
    Public MSG__existe_quieres_reemplazarlo As String = " existe, ¿quieres reemplazarlo?"
    Public MSG__y_has_seleccionado_Sobreescribir_archivos_existentes As String = " y has seleccionado Sobreescribir archivos existentes!"
    Public MSG__existe_y_esta_en_modo_lectura_no_se_puede_separar_la_configuracion_y_crear_su_plano As String = " existe y está en modo lectura ,no se puede separar la configuración y crear su plano!"
    Public MSG__revisa_si_se_trata_de_una_version_futura As String = " revisa si se trata de una versión futura"
    ''' <summary>
    ''' This is the last mapped field, with id 177, the highest key in MessageDictionary.
    ''' </summary>
    Public MSG__y_esta_en_modo_lectura As String = " y está en modo lectura"

    ''' <summary>
    ''' None of the fields from here to the end of the region is a key in MessageDictionary.
    ''' GetMessageById cannot return them, and GetIdByMessage returns -1 for their text, even though
    ''' they are public like the rest. To give one an id, a new pair has to be added to the
    ''' dictionary initializer.
    ''' </summary>
    Public MSG_Copiar_todos_los_niveles_de_componentes_del_ensamblaje_seleccionado As String = "¿Copiar todos los niveles de componentes del ensamblaje seleccionado?"
    Public MSG_Desea_copiar_las_rutas_de_todos_los_componentes_del_ensamblaje As String = "¿Desea copiar las rutas de todos los componentes del ensamblaje?"
    Public MSG_Desea_eliminar_los_componentes_seleccionados As String = "¿Desea eliminar los componentes seleccionados?"
    Public MSG_Desea_guardar_el_archivo_de_configuracion As String = "¿Desea guardar el archivo de configuración?"
    Public MSG_Quieres_guardar_el_listado_de_propiedades As String = "¿Quieres guardar el listado de propiedades?"

    ''' <summary>
    ''' These result and status texts are complete sentences. Like the rest of this lower block,
    ''' they are used only by field name.
    ''' </summary>
    Public MSG_Archivo_exportado_con_exito As String = "Archivo exportado con éxito."
    Public MSG_Configuracion_importada_con_exito_guarda_al_salir_para_mantener_los_cambios As String = "Configuración importada con éxito, guarda al salir para mantener los cambios"
    Public MSG_El_archivo_no_existe As String = "El archivo no existe."
    Public MSG_El_componente_seleccionado_es_un_ensamblaje_Desea_copiar_las_rutas_de_todos_los_componentes_del_ensamblaje_seleccionado As String = "El componente seleccionado es un ensamblaje. ¿Desea copiar las rutas de todos los componentes del ensamblaje seleccionado?"
    Public MSG_El_componente_seleccionado_esta_suprimido As String = "El componente seleccionado está suprimido."
    Public MSG_El_ensamblaje_se_encuentra_en_estado_aligerado_Desea_resolver_los_componentes_aligerados_para_poder_continuar_con_la_funcion As String = "El ensamblaje se encuentra en estado aligerado. ¿Desea resolver los componentes aligerados para poder continuar con la función?"
    ''' <summary>
    ''' This text ends with a colon and no space, so whatever is appended starts immediately after
    ''' the colon.
    ''' </summary>
    Public MSG_Los_siguientes_archivos_no_existen_en_el_equipo As String = "Los siguientes archivos no existen en el equipo:"
    ''' <summary>
    ''' This prefix ends with ": " so the missing drawing path can follow.
    ''' </summary>
    Public MSG_No_existe_la_ruta_del_plano_ As String = "No existe la ruta del plano: "
    Public MSG_No_has_seleccionado_ninguna_ruta_de_formato As String = "No has seleccionado ninguna ruta de formato"
    Public MSG_No_se_encontraron_componentes_para_copiar As String = "No se encontraron componentes para copiar."
    Public MSG_No_se_ha_seleccionado_ningun_archivo_para_procesar As String = "No se ha seleccionado ningún archivo para procesar."

    ''' <summary>
    ''' These texts end with ": " or "Error: " so file or exception text can be appended. The
    ''' exception is the configuration-save text, which ends with a period.
    ''' </summary>
    Public MSG_No_se_pudo_cargar_la_imagen_previa_ As String = "No se pudo cargar la imagen previa: "
    Public MSG_Ocurrio_un_error_al_cargar_los_datos_Error_ As String = "Ocurrió un error al cargar los datos. Error: "
    Public MSG_Ocurrio_un_error_al_exportar_el_archivo_ As String = "Ocurrió un error al exportar el archivo: "
    Public MSG_Ocurrio_un_error_al_guardar_la_configuracion As String = "Ocurrió un error al guardar la configuración."
    Public MSG_Ocurrio_un_error_al_importar_el_archivo_ As String = "Ocurrió un error al importar el archivo: "

    ''' <summary>
    ''' This generic prefix is distinct from MSG_Error_ and MSG_Error_Generico_, and unlike them it
    ''' has no id.
    ''' </summary>
    Public MSG_Ocurrio_un_error_ As String = "Ocurrió un error: "
    Public MSG_Por_favor_seleccione_una_fila_para_editar As String = "Por favor seleccione una fila para editar."
    Public MSG_Ruta_del_componente_copiada_al_portapapeles As String = "Ruta del componente copiada al portapapeles."
    Public MSG_Ruta_del_documento_copiada_al_portapapeles As String = "Ruta del documento copiada al portapapeles."
    Public MSG_Rutas_de_los_componentes_copiadas_al_portapapeles As String = "Rutas de los componentes copiadas al portapapeles."

    ''' <summary>
    ''' These two suffixes start with a space, following the same pattern as ids 173 to 177, but
    ''' they are not in the dictionary.
    ''' </summary>
    Public MSG__existe_y_esta_en_modo_lectura_se_desmarcara_del_listado_de_configuraciones_a_separar As String = " existe y está en modo lectura, se desmarcará del listado de configuraciones a separar."
    Public MSG__existe_y_esta_en_modo_lectura_no_se_guardara_el_plano As String = " existe y está en modo lectura, no se guardará el plano."

    Public MSG_Copiar_todos_los_niveles_de_componentes As String = "¿Copiar todos los niveles de componentes?"
    ''' <summary>
    ''' The text reports that the format-paths file has not been configured, whatever the field name
    ''' suggests. It differs from the text of MSG_No_has_seleccionado_ninguna_ruta_de_formato, which
    ''' speaks of a selection.
    ''' </summary>
    Public MSG_No_se_ha_seleccionado_ninguna_ruta_de_formato As String = "No se ha configurado el archivo de rutas de formato."

    ''' <summary>
    ''' This complete sentence says the drawing formats could not load because the file has no data.
    ''' It is reachable only by field name.
    ''' </summary>
    Public MSG_Error_Cargar_Formato_Planos As String = "No se pudieron cargar los formatos de planos porque el archivo no contiene datos."

#End Region

#Region "MESSAGE DICTIONARY"

    ''' <summary>
    ''' This dictionary is built after the field initializers above it have run in textual order, so
    ''' each entry stores the string its field held at that moment. Moving this declaration above
    ''' the fields would store Nothing. Later assignments to a field do not change its entry.
    ''' ReadOnly fixes only this reference, so Add or Remove calls made elsewhere would still change
    ''' what both lookup functions see. Keys run from 1 to 177 with no gaps.
    ''' </summary>
    Public ReadOnly MessageDictionary As New Dictionary(Of Integer, String) From {
        {1, MSG_El_plano_ya_existe_en_la_ubicacion_},
        {2, MSG_Desea_eliminar_las_cotas_colgantes_en_todas_las_hojas},
        {3, MSG_Deseas_Fijar_el_componente},
        {4, MSG_Desplegar_todas_las_configuraciones},
        {5, MSG_Esta_seguro_de_que_desea_eliminar_las_propiedades_marcadas},
        {6, MSG_Exportar_todas_las_configuraciones},
        {7, MSG_Quieres_dibujar_un_croquis_3D_que_represente_el_cuadro_delimitador},
        {8, MSG_Quieres_exportar_todas_las_hojas_del_plano},
        {9, MSG_Quieres_exportarlas_en_archivos_indendientes},
        {10, MSG_Archivo_de_version_futura},
        {11, MSG_Chapa_desplegada},
        {12, MSG_Conexion_FTP_guardada},
        {13, MSG_Creada_},
        {14, MSG_Debe_marcar_al_menos_un_archivo_para_proceder},
        {15, MSG_Debe_marcar_al_menos_una_propiedad_para_proceder},
        {16, MSG_Debe_seleccionar_al_menos_un_tipo_de_accion_para_la_propiedad},
        {17, MSG_Debe_seleccionar_al_menos_un_tipo_de_archivo},
        {18, MSG_Debe_seleccionar_al_menos_una_opcion_donde_aplicar_la_propieda_en_General_o_Configuracion_personalizada},
        {19, MSG_Debes_activar_la_licencia_para_usar_esta_funcion},
        {20, MSG_Debes_guardar_el_documento_antes_de_ejecutar_la_funcion},
        {21, MSG_Debes_Guardar_la_imagen_antes_de_continuar},
        {22, MSG_Debes_indicar_un_nombre_de_archivo_de_salida_valido},
        {23, MSG_Debes_marcar_al_menos_un_componente},
        {24, MSG_Debes_marcar_al_menos_un_plano},
        {25, MSG_Debes_marcar_al_menos_un_plano_de_referencia},
        {26, MSG_Debes_marcar_al_menos_un_plano_de_referencia_sobre_el_que_hacer_los_nuevos_planos},
        {27, MSG_Debes_marcar_al_menos_una_configuracion},
        {28, MSG_Debes_marcar_una_configuracion_de_referencia_distinta_a_la_de_separacion},
        {29, MSG_Debes_seleccionar_al_menos_un_componente},
        {30, MSG_Debes_seleccionar_al_menos_una_opcion},
        {31, MSG_Debes_seleccionar_al_menos_una_opcion_de_configuracion_personalizada},
        {32, MSG_Debes_seleccionar_un_componente_de_primer_nivel},
        {33, MSG_Debes_seleccionar_una_ruta_de_guardado_valida},
        {34, MSG_Debes_seleccionar_una_ruta_de_guardado_valida_error_en_el_directorio_seleccionado},
        {35, MSG_Debes_Seleccionar_una_ruta_FTP_valida},
        {36, MSG_Debes_seleccionar_una_ruta_valida},
        {37, MSG_Descarga_finalizada},
        {38, MSG_docmgrapp_is_nothing},
        {39, MSG_El_archivo_tiene_que_tener_mas_de_una_configuracion},
        {40, MSG_El_archivo_},
        {41, MSG_El_directorio_no_existe},
        {42, MSG_El_documento_activo_no_se_ha_guardado_todavia},
        {43, MSG_El_documento_se_encuentra_en_modo_lectura_Quieres_cerrar_sin_guardar},
        {44, MSG_El_fichero_ya_existe_desea_reemplazarlo},
        {45, MSG_El_modelo_activo_es_distinto_del_inicial_vuelva_a_ejecutar_la_funcion},
        {46, MSG_El_nombre_de_la_propiedad_no_puede_estar_vacio_o_contener_solo_espacios_en_blanco},
        {47, MSG_El_nuevo_valor_para_la_propiedad_esta_vacio_deseas_agregar_la_propiedad},
        {48, MSG_El_Pdf_},
        {49, MSG_El_Pdf_Existe_quieres_reemplazarlo},
        {50, MSG_EL_PLANO_NO_EXISTE_O_NO_SE_ENCUENTRA},
        {51, MSG_El_plano_},
        {52, MSG_El_valor_a_reemplazar_para_la_propiedad_esta_vacio_deseas_agregar_la_propiedad},
        {53, MSG_El_valor_de_configuracion_especifica_no_puede_estar_vacio_o_contener_solo_espacios_en_blanco},
        {54, MSG_El_valor_evaluado_para_la_propiedad_no_puede_estar_vacio_o_contener_solo_espacios_en_blanco},
        {55, MSG_El_valor_para_la_propiedad_esta_vacio_deseas_agregar_la_propiedad},
        {56, MSG_Elementos_eliminados},
        {57, MSG_Eliminado_},
        {58, MSG_Error_abriendo_el_archivo},
        {59, MSG_Error_abriendo_el_plano},
        {60, MSG_Error_abriendo_la_carpeta},
        {61, MSG_Error_al_conectar_con_el_servidor_ardalrelioes_},
        {62, MSG_Error_al_eliminar_el_archivo},
        {63, MSG_Error_al_importar_el_archivo_},
        {64, MSG_Error_al_procesar_una_fila_},
        {65, MSG_Error_cambiando_los_formatos},
        {66, MSG_Error_cargando_formulario},
        {67, MSG_Error_creando_la_carpeta_de_destino_del_informe_revisa_tus_permisos_en_},
        {68, MSG_Error_creando_la_carpeta_},
        {69, MSG_Error_creando_plano_con_la_plantilla_},
        {70, MSG_Error_descargando_en_la_ruta_seleccionada_pruebe_otra},
        {71, MSG_Error_en_la_funcion_},
        {72, MSG_Error_exportando_los_archivos},
        {73, MSG_Error_Generico_},
        {74, MSG_Error_guardando_la_imagen},
        {75, MSG_Error_obteniendo_el_componente_seleccionado},
        {76, MSG_Error_obteniendo_el_proceso_SolidWorks},
        {77, MSG_Error_},
        {78, MSG_Esta_funcion_solo_es_aplicable_a_Ensamblajes},
        {79, MSG_Esta_funcion_solo_es_aplicable_a_Piezas_de_chapa},
        {80, MSG_Esta_funcion_solo_es_aplicable_a_piezas_y_ensamblajes},
        {81, MSG_Esta_funcion_solo_es_aplicable_a_Piezas},
        {82, MSG_Esta_funcion_solo_es_aplicable_a_planos},
        {83, MSG_Esta_funcion_solo_es_compatible_a_partir_de_SolidWorks_2024_},
        {84, MSG_Existen_mas_documentos_abiertos_cierralos_antes_de_continuar},
        {85, MSG_Existen_planos_abiertos_cierrelos_antes_de_continuar},
        {86, MSG_Existen_vistas_con_referencias_a_archivos_distintos},
        {87, MSG_Fallo_cargando_el_addin_de_AR},
        {88, MSG_Ha_cambiado_el_modelo_activo_se_actualizaran_los_datos},
        {89, MSG_Ha_superado_su_cuota_maxima_de_almacenamiento_en_FileBoxQr},
        {90, MSG_Html_creado_quieres_abrir_la_ubicacion},
        {91, MSG_Imagen_guardada},
        {92, MSG_Impresion_terminada},
        {93, MSG_Introduce_un_nombre_para_la_carpeta},
        {94, MSG_La_carpeta_no_existe},
        {95, MSG_La_pieza_tiene_asignado_un_material_quieres_eliminarlo_para_poder_aplicar_la_funcion},
        {96, MSG_La_ruta_no_existe},
        {97, MSG_Las_propiedades_marcadas_han_sido_eliminadas_con_exito},
        {98, MSG_Listado_de_Propiedades_Guardado},
        {99, MSG_Marca_al_menos_una_accion_a_realizar},
        {100, MSG_Marca_almenos_un_tipo_de_archivo_para_anadir_al_listado},
        {101, MSG_Necesita_tener_predefinida_una_plantilla_de_dibujo_por_defecto},
        {102, MSG_Necesitas_conexion_al_sitio_https__ardalrelioes_},
        {103, MSG_Necesitas_conexion_al_sitio_https__ardalrelioes__para_usar_esta_funcion},
        {104, MSG_Necesitas_conexion_al_sitio_https__dalrelioes__para_la_activacion_de_la_licencia},
        {105, MSG_Necesitas_tener_predefinida_una_plantilla_de_dibujo_por_defecto_para_poder_exportar_las_3_vistas},
        {106, MSG_Necesitas_tener_predefinida_una_plantilla_de_dibujo_por_defecto_para_poder_usar_la_opcion_Exportar_3_vistas_escala_11_dxf_dwg},
        {107, MSG_No_esta_conectado_a_red},
        {108, MSG_No_estas_conectado_al_ftp},
        {109, MSG_No_existe_documento_activo_vuelva_a_ejecutar_la_funcion},
        {110, MSG_No_existe_documento_activo},
        {111, MSG_No_existe_documentos_abiertos_que_se_hayan_guardado},
        {112, MSG_No_existe_ningun_componente_seleccionado},
        {113, MSG_No_existe_ningun_documento_abierto},
        {114, MSG_No_Existe_ningun_documento_activo},
        {115, MSG_No_Existe_ningun_documento_activo_solo_podra_subir_archivos_desde_el_explorador},
        {116, MSG_No_existe_una_ruta_valida_},
        {117, MSG_No_hay_conexion_al_dominio_dalrelioes_},
        {118, MSG_No_hay_ningun_elemento_seleccionado},
        {119, MSG_No_hay_ninguna_propiedad_marcada_para_eliminar},
        {120, MSG_No_hay_un_modelo_activo},
        {121, MSG_No_se_encuentra_el_archivo_de_imagen},
        {122, MSG_No_se_encuentra_o_no_se_puede_cargar_el_modelo_seleccionado},
        {123, MSG_No_se_guardara_el_plano_ya_existe_un_plano_con_el_nombre_},
        {124, MSG_No_se_ha_cargado_ningun_codigo_QR},
        {125, MSG_No_se_ha_cargado_ningun_Codigo_QR_Antes_de_insertar_},
        {126, MSG_No_se_ha_cargado_ningun_Codigo_QR_Antes_de_insertar_debe_cargar_un_codigo_QR},
        {127, MSG_No_se_ha_generado_el_Codigo_QR_Antes_de_guardar_},
        {128, MSG_No_se_ha_generado_el_Codigo_QR_Antes_de_guardar_debe_generar_un_codigo_QR},
        {129, MSG_No_se_ha_generado_el_Codigo_QR_Antes_de_insertar_},
        {130, MSG_No_se_ha_generado_el_Codigo_QR_Antes_de_insertar_debe_generar_un_codigo_QR},
        {131, MSG_No_se_ha_generado_el_Codigo_QR_Antes_de_insertarlo_debe_generar_un_codigo_QR},
        {132, MSG_No_se_puede_abrir_el_archivo_de_ayuda_},
        {133, MSG_No_se_puede_abrir_el_archivo_de_Terminos_de_Licencia_},
        {134, MSG_No_se_puede_abrir_el_archivo_version_futura},
        {135, MSG_No_se_puede_abrir_el_archivo_},
        {136, MSG_No_se_puede_anadir_planos_al_listado},
        {137, MSG_No_se_puede_descargar_el_archivo_en_la_ruta_local_seleccionada},
        {138, MSG_No_se_puede_eliminar_la_carpeta_FTP_},
        {139, MSG_No_se_puede_eliminar_la_carpeta_raiz_del_FTP},
        {140, MSG_No_se_pueden_crear_carpetas_en_el_directorio_raiz_de_FileBoxQR},
        {141, MSG_No_se_pueden_subir_archivos_al_directorio_raiz_de_FileBoxQR},
        {142, MSG_No_se_pueden_subir_Carpetas_al_directorio_FTP},
        {143, MSG_No_se_pueden_subir_elementos_en_el_directorio_raiz_de_FileBoxQR},
        {144, MSG_No_tienes_conexion_a_internet_necesaria_para_el_uso_de_la_apliacion},
        {145, MSG_Nombre_de_guardado_PDF_Report_no_valido},
        {146, MSG_Ocurrio_un_error_al_eliminar_las_propiedades_Error_},
        {147, MSG_Para_que_los_cambios_surjan_efecto_cierre_y_vuelva_a_iniciar_la_funcion},
        {148, MSG_Pdf_creado_quieres_abrir_la_ubicacion},
        {149, MSG_Plano_no_encontrado},
        {150, MSG_Proceso_Cancelado},
        {151, MSG_Proceso_Terminado},
        {152, MSG_Propiedad_guardada_o_actualizada_},
        {153, MSG_Propiedades_importadas},
        {154, MSG_Se_eliminaran_del_servidor_los_elementos_marcados},
        {155, MSG_Se_va_a_proceder_a_calcular_el_espacio_utilizado_en_el_servidor_para_la_realidad_aumentada_Este_proceso_puede_tardar_unos_segundos},
        {156, MSG_Selecciona_al_menos_un_formato_de_salida},
        {157, MSG_Selecciona_un_nodo},
        {158, MSG_Selecciona_una_plantilla_del_listado},
        {159, MSG_Seleccione_Active_Model_en_el_tipo_de_archivo_a_subir},
        {160, MSG_Seleccione_Pc_File_en_el_tipo_de_archivo_a_subir},
        {161, MSG_Si_deseas_mas_espacio_contactacta_con_info_weldatec_solutionscom},
        {162, MSG_Subida_finalizada},
        {163, MSG_Teniendo_seleccionada_la_opcion_guardado_Hojas_en_mismo_archivo_los_planos_con_mas_de_una_hoja_se_guardaran_con_el_nombre_de_archivo_por_defecto},
        {164, MSG_The_first_option_was_clicked},
        {165, MSG_The_second_option_was_clicked},
        {166, MSG_The_third_option_was_clicked},
        {167, MSG_Tienes_que_guardar_el_documento_antes_de_continuar},
        {168, MSG_Tienes_que_guardar_el_plano_antes_de_continuar},
        {169, MSG_Tu_carpeta_de_archivos_en_el_servidor_de_AR_esta_llena_contacta_con_soporte_para_ampliarla},
        {170, MSG_Un_plano_con_el_mismo_nombre_esta_abierto},
        {171, MSG_Url_copiada_en_el_portapapeles},
        {172, MSG_Ya_existe_la_carpeta},
        {173, MSG__existe_quieres_reemplazarlo},
        {174, MSG__y_has_seleccionado_Sobreescribir_archivos_existentes},
        {175, MSG__existe_y_esta_en_modo_lectura_no_se_puede_separar_la_configuracion_y_crear_su_plano},
        {176, MSG__revisa_si_se_trata_de_una_version_futura},
        {177, MSG__y_esta_en_modo_lectura}
    }

#End Region

#Region "FUNCTIONS"
    ''' <summary>
    ''' This function checks the id with ContainsKey before indexing, so an unknown id never throws
    ''' KeyNotFoundException. Ids outside 1 to 177, such as 0, -1 or 178, return the fallback text
    ''' instead. The fallback is not itself an entry, so passing it to GetIdByMessage yields -1. A
    ''' caller can tell a missing id from a real message only by comparing the result with that
    ''' fallback text.
    ''' </summary>
    Public Function GetMessageById(id As Integer) As String
        If MessageDictionary.ContainsKey(id) Then
            Return MessageDictionary(id)
        Else
            ' The fallback is returned as an ordinary non-empty string rather than Nothing, so a
            ' caller that displays the result shows this text instead of failing on a null
            ' reference.
            Return "Mensaje no encontrado"
        End If
    End Function

    ''' <summary>
    ''' This reverse lookup scans every entry, because the dictionary is indexed by id and not by
    ''' text. Its cost grows with the entry count, reaching 177 comparisons when nothing matches.
    ''' While no two entries share text, GetIdByMessage(GetMessageById(n)) returns n for every n
    ''' from 1 to 177.
    ''' </summary>
    Public Function GetIdByMessage(message As String) As Integer
        For Each kvp As KeyValuePair(Of Integer, String) In MessageDictionary
            ' The Visual Basic = operator follows the project's Option Compare setting, which is
            ' binary and case-sensitive unless set to Text. It treats Nothing as an empty string.
            ' Since no entry is empty, both Nothing and "" run through the whole loop without a
            ' match and fall through to -1.
            If kvp.Value = message Then
                ' The loop returns on the first match. If two ids ever held the same text, which
                ' id comes back would depend on the dictionary's enumeration order, and Dictionary
                ' makes no promise about that order.
                Return kvp.Key
            End If
        Next
        ' -1 lies outside the 1 to 177 key range, so callers can test for it without confusing it
        ' with a real id.
        Return -1 ' Devuelve -1 si no se encuentra el mensaje
    End Function

#End Region

End Module
