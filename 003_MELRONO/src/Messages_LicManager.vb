''' <summary>
''' Holds the Spanish user-facing texts for license management: progress notes, status labels, field
''' labels and error messages, each in a public shared string field. The fields are Shared and are
''' neither Const nor ReadOnly, so an assignment anywhere replaces the text for every later reader
''' in the process. Text that was already read or concatenated before the assignment keeps the old
''' wording. Names ending in an underscore hold a label that ends in ": " or a space, meant as a
''' prefix for a value appended after it. The rest hold complete sentences.
''' </summary>
Public Class Messages_LicManager

    ' Textos por defecto. Se pueden sobreescribir desde la aplicación llamante.
    Public Shared MSG_Activaciones_restantes_ As String = "Activaciones restantes: "
    ''' <summary>
    ''' Paired with the next field as the deactivated and activated license status texts; the
    ''' hardware key pair further down follows the same wording pattern.
    ''' </summary>
    Public Shared MSG_Licencia_Desactivada As String = "Licencia Desactivada"
    Public Shared MSG_Licencia_Activada As String = "Licencia Activada"
    ''' <summary>
    ''' Label prefix: concatenating it with 5 yields "Activaciones totales: 5". The
    ''' remaining-activations label above works the same way.
    ''' </summary>
    Public Shared MSG_Activaciones_totales_ As String = "Activaciones totales: "
    ''' <summary>
    ''' Texts ending in "..." are progress notes that stand alone with no value appended, as do the
    ''' other fields whose text ends in an ellipsis.
    ''' </summary>
    Public Shared MSG_Activando_clave_de_licencia As String = "Activando clave de licencia..."
    Public Shared MSG_Apellidos_ As String = "Apellidos: "
    Public Shared MSG_Autor_ As String = "Autor: "
    Public Shared MSG_Clave_de_hardware_Activada As String = "Clave de hardware Activada"
    Public Shared MSG_Clave_de_hardware_no_Activada As String = "Clave de hardware no Activada"
    Public Shared MSG_Clave_de_licencia_ As String = "Clave de licencia: "
    Public Shared MSG_Comprobando_historico_de_activaciones As String = "Comprobando histórico de activaciones..."
    Public Shared MSG_Correo_electronico_ As String = "Correo electrónico: "
    Public Shared MSG_Desactivando_clave_de_licencia As String = "Desactivando clave de licencia..."
    ''' <summary>
    ''' Send counters parallel to the activation counters: a remaining label and a total label, each
    ''' followed by a number.
    ''' </summary>
    Public Shared MSG_Envios_restantes_ As String = "Envíos restantes: "
    Public Shared MSG_Envios_totales_ As String = "Envíos totales: "
    ''' <summary>
    ''' The demo and general activation errors differ in wording, and only the general one ends with
    ''' a space, which separates any text appended to it.
    ''' </summary>
    Public Shared MSG_Error_activando_la_licencia_demo_ponte_en_contacto_con_info_dalrelioes As String = "Error activando la licencia demo, ponte en contacto con info@licensing.example"
    Public Shared MSG_Error_activando_la_licencia_ponte_en_contacto_con_info_dalrelioes_ As String = "Error activando la licencia, ponte en contacto con info@licensing.example "
    Public Shared MSG_Error_activando_licencia As String = "Error activando licencia"
    Public Shared MSG_Error_en_activacion_ As String = "Error en activación: "
    Public Shared MSG_Error_La_clave_de_licencia_no_es_valida As String = "Error: La clave de licencia no es válida"
    ''' <summary>
    ''' The "Error: " prefix is part of the text itself, so these errors need no separate label in
    ''' front.
    ''' </summary>
    Public Shared MSG_Error_Una_licencia_de_tipo_demo_no_se_puede_transferir As String = "Error: Una licencia de tipo demo no se puede transferir"
    Public Shared MSG_Estado_ As String = "Estado: "
    Public Shared MSG_Fecha_de_activacion_ As String = "Fecha de activación: "
    Public Shared MSG_Fecha_de_caducidad_ As String = "Fecha de caducidad: "
    Public Shared MSG_Fecha_de_creacion_ As String = "Fecha de creación: "
    Public Shared MSG_Fecha_de_venta_ As String = "Fecha de venta: "
    Public Shared MSG_ID_de_licencia_ As String = "ID de licencia: "
    Public Shared MSG_ID_de_pedido_ As String = "ID de pedido: "
    Public Shared MSG_ID_de_producto_ As String = "ID de producto: "
    Public Shared MSG_ID_de_variacion_ As String = "ID de variación: "
    Public Shared MSG_ID_hardware_ As String = "ID hardware: "
    Public Shared MSG_ID_software_ As String = "ID software: "
    Public Shared MSG_Informacion_extra_ As String = "Información extra: "
    Public Shared MSG_Licencia_activa As String = "Licencia activa"
    Public Shared MSG_Licencia_disponible As String = "Licencia disponible"
    Public Shared MSG_Licencia_valida As String = "Licencia válida"
    Public Shared MSG_No_se_ha_encontrado_la_licencia_en_el_equipo As String = "No se ha encontrado la licencia en el equipo"
    Public Shared MSG_Nombre_ As String = "Nombre: "
    ''' <summary>
    ''' Ends with a space so that a detail appended after it, such as a status text, reads as a
    ''' separate word.
    ''' </summary>
    Public Shared MSG_OK_ As String = "OK! "
    Public Shared MSG_Recuperando_detalles_de_licencia As String = "Recuperando detalles de licencia..."
    Public Shared MSG_Recuperando_informacion_de_licencia As String = "Recuperando información de licencia..."
    Public Shared MSG_Software_ As String = "Software: "
    Public Shared MSG_Última_actualizacion_ As String = "Última actualización: "
    Public Shared MSG_URL_ As String = "URL: "
    Public Shared MSG_Usando_clave_hardware_ As String = "Usando clave hardware: "
    Public Shared MSG_Verificando_clave_de_licencia As String = "Verificando clave de licencia..."
    Public Shared MSG_Verificando_el_estado_de_la_licencia As String = "Verificando el estado de la licencia..."
    Public Shared MSG_Version_ As String = "Versión: "
    ''' <summary>
    ''' These final two texts refuse a demo activation: one when a full license is already active,
    ''' the other when a demo was already activated on this machine.
    ''' </summary>
    Public Shared MSG_Ya_ha_sido_activada_una_licencia_con_Welnora_no_se_puede_activar_una_licencia_de_tipo_Demo As String = "Ya ha sido activada una licencia con Welnora, no se puede activar una licencia de tipo Demo."
    Public Shared MSG_Ya_ha_sido_activada_una_licencia_Demo_en_este_equipo As String = "Ya ha sido activada una licencia Demo en este equipo"

End Class
