Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Windows.Forms

''' <summary>
''' The module keeps one shared translations dictionary; LoadTranslations clears and refills it,
''' while TranslateMessage and ApplyMessageTranslations only read it.
''' </summary>
Public Module Traducir
    ' Declaración de las variables privadas
    Private translations As New Dictionary(Of String, String)
    ''' <summary>
    ''' El lenguaje predeterminado es español.
    ''' </summary>
    Public languageCode As String = "es" ' Cambia a "en" para inglés

    ' Cargar traducciones desde el archivo .resx
    Public Sub LoadTranslations(resourceFile As String, languageCode As String)
        ' Vaciar el diccionario antes de volver a cargar
        translations.Clear()
        ' Leer el archivo .resx usando el namespace completo
        Using reader As New System.Resources.ResXResourceReader(resourceFile)
            ' This makes each entry's Value a ResXDataNode, so the CType below holds; without it
            ' Value is the deserialized object and the cast fails.
            reader.UseResXDataNodes = True
            For Each entry As DictionaryEntry In reader
                ' DictionaryEntry tiene dos campos: Key y Value
                ' Para acceder al valor (traducción) usamos Value
                Dim node As System.Resources.ResXDataNode = CType(entry.Value, System.Resources.ResXDataNode)
                ' Only entries for the requested language are kept. With "es", "lblTitle_es"
                ' matches and "lblTitle_en" is skipped.
                If node.Name.EndsWith("_" & languageCode) Then
                    ' This strips "_" plus the code. "lblTitle_es" has 11 characters, and removing
                    ' 2 + 1 leaves "lblTitle".
                    Dim constantName As String = node.Name.Substring(0, node.Name.Length - languageCode.Length - 1) ' Eliminar el idioma del sufijo
                    ' If two entries reduce to the same base name, the later one in the file wins.
                    translations(constantName) = node.GetValue(CType(Nothing, System.ComponentModel.Design.ITypeResolutionService)).ToString
                End If
            Next
        End Using
    End Sub

    ' Función para cargar traducciones de Messages desde un archivo .resx y aplicar las traducciones activas
    Public Sub LoadMessageTranslations(resourceFile As String, newLanguageCode As String, messageType As Type)
        ' Cargar las traducciones del archivo de recursos
        Dim languageTranslations As New Dictionary(Of String, String)
        ' A local dictionary is used, so the shared translations loaded by LoadTranslations are
        ' left untouched.
        Using reader As New System.Resources.ResXResourceReader(resourceFile)
            reader.UseResXDataNodes = True
            For Each entry As DictionaryEntry In reader
                Dim node As System.Resources.ResXDataNode = CType(entry.Value, System.Resources.ResXDataNode)
                If node.Name.EndsWith("_" & newLanguageCode) Then
                    Dim constantName As String = node.Name.Substring(0, node.Name.Length - newLanguageCode.Length - 1)
                    languageTranslations(constantName) = node.GetValue(CType(Nothing, System.ComponentModel.Design.ITypeResolutionService)).ToString
                End If
            Next
        End Using

        ' Obtener todas las constantes públicas en la clase Messages
        Dim constantFields As FieldInfo() = messageType.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy)

        ' Only static String fields that are not ReadOnly are candidates. Fields with no entry for
        ' the language keep their current text, so a partial resource still leaves every message
        ' set.
        For Each field As FieldInfo In constantFields
            If Not field.IsInitOnly Then
                If field.FieldType = GetType(String) Then
                    Dim constantName As String = field.Name

                    ' Matching is by exact field name against the key with its language suffix
                    ' removed.
                    If languageTranslations.ContainsKey(constantName) Then
                        Dim targetField As FieldInfo = messageType.GetField(field.Name, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy)
                        targetField.SetValue(Nothing, languageTranslations(constantName))
                    End If
                End If
            End If
        Next

    End Sub

    ' Función para traducir mensajes dinámicos (describe el nombre de la constante)
    Public Function TranslateMessage(constantName As String) As String
        ' LoadTranslations stores each entry under its name without the language suffix, so the
        ' language is the one last loaded.
        If translations.ContainsKey(constantName) Then
            Return translations(constantName)
        Else
            ' A missing entry returns the name itself rather than failing.
            Return constantName ' Devolver el nombre original si no se encuentra la traducción
        End If
    End Function

    ' Funcion auxiliar para obtener el nombre de la constante por valor
    Private Function GetConstantNameByValue(value As String) As String
        ' Only Const fields of Messages_LicManager are searched. If two constants share the same
        ' text, the first one returned by GetFields wins, and that order is not guaranteed.
        Dim messagesType As Type = GetType(Messages_LicManager)
        Dim constantFields As FieldInfo() = messagesType.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy)

        For Each field As FieldInfo In constantFields
            If field.IsLiteral AndAlso Not field.IsInitOnly Then
                Dim fieldValue As String = CType(field.GetValue(Nothing), String)
                If fieldValue = value Then
                    Return field.Name
                End If
            End If
        Next
        ' Nothing means no constant holds that text.
        Return Nothing
    End Function

    ' Aplicar las traducciones a los controles
    Public Sub ApplyTranslations(container As Control, resourceFile As String, languageCode As String)
        ' Leer el archivo .resx y
        ' almacenar las traducciones en un diccionario
        Dim translations As New Dictionary(Of String, String)

        ' Leer el archivo .resx y llenar el diccionario
        Using reader As New System.Resources.ResXResourceReader(resourceFile)
            reader.UseResXDataNodes = True
            For Each entry As DictionaryEntry In reader
                Dim node As System.Resources.ResXDataNode = CType(entry.Value, System.Resources.ResXDataNode)
                If node.Name.EndsWith("_" & languageCode) Then
                    ' Here keys keep their language suffix, because the lookups below append "_" &
                    ' languageCode to control and form names.
                    translations(node.Name) = node.GetValue(CType(Nothing, System.ComponentModel.Design.ITypeResolutionService)).ToString
                End If
            Next
        End Using

        ' Traducir el título del formulario
        ' Si no existe la traducción, no se cambia el título
        If TypeOf container Is Form Then
            Dim frm As Form = CType(container, Form)
            ' The form title is keyed by the form's Name, for example "frmMain_en". Renaming the
            ' form in the designer breaks the match.
            Dim frmKey As String = frm.Name & "_" & languageCode
            If translations.ContainsKey(frmKey) Then
                frm.Text = translations(frmKey)
            End If
        End If

        ' Traducir controles no Form
        ApplyTranslationsRecursive(container, translations, languageCode)
    End Sub

    ' Cargar traducciones desde el archivo .resx embebido
    Public Sub ApplyTranslationsFromEmbedded(container As Control, resourceNamespace As String, resourceName As String, languageCode As String)
        ' El nombre completo del archivo con namespace
        Dim fullResourceName As String = $"{resourceNamespace}.{resourceName}"

        ' Crear un diccionario para almacenar las traducciones
        Dim translations As New Dictionary(Of String, String)

        ' Usar la assembly del proyecto principal
        Dim asm As Assembly = Assembly.GetExecutingAssembly()

        ' Verificar si el archivo embebido existe con el nombre completo
        Dim resourceStream As Stream = Nothing
        ' The name must be "Namespace.ResourceName" exactly and is case-sensitive. Nothing is
        ' returned when no resource has that name.
        resourceStream = asm.GetManifestResourceStream(fullResourceName)

        Dim names() As String
        Dim msg As String
        ' The exception lists every embedded resource name so the expected spelling can be
        ' compared.
        If resourceStream Is Nothing Then
            ' Listar los recursos embebidos como ayuda para depuración
            names = asm.GetManifestResourceNames()
            msg = String.Join(vbCrLf, names)
            Throw New Exception($"No se encontró el recurso embebido: {fullResourceName}" &
                ControlChars.NewLine & "Recursos disponibles:" & ControlChars.NewLine & msg)
        End If

        ' Leer el archivo embebido
        Using stream As Stream = resourceStream
            ' ResourceReader reads the binary .resources format, so the embedded item must be in
            ' that format, not raw .resx XML.
            Using reader As New ResourceReader(stream)
                ' Leer el archivo .resx y llenar el diccionario
                For Each entry In reader
                    Dim key As String = entry.Key.ToString()
                    If key.EndsWith("_" & languageCode) Then
                        translations(key) = entry.Value.ToString()
                    End If
                Next
            End Using
        End Using

        ' Cambiar el título del formulario (si no existe la traducción en el archivo traducido
        '                                   el titulo del form se deja con el idioma predeterminado)
        If TypeOf container Is Form Then
            Dim frm As Form = CType(container, Form)
            Dim frmKey As String = frm.Name & "_" & languageCode
            If translations.ContainsKey(frmKey) Then
                frm.Text = translations(frmKey)
            End If
        End If

        ' Actualizar los textos de los controles
        ApplyTranslationsRecursive(container, translations, languageCode)
    End Sub

    ' Método recursivo para aplicar las traducciones a los controles
    Private Sub ApplyTranslationsRecursive(container As Control, translations As Dictionary(Of String, String), languageCode As String)
        ' Only objects in Controls collections are reached. Menu items, ToolStrip items and column
        ' headers are not Controls and keep their text.
        For Each ctrl As Control In container.Controls
            ' No se traduce el texto de los NumericUpDown
            If TypeOf ctrl Is NumericUpDown Then
                Continue For
            End If

            Dim key As String = ctrl.Name & "_" & languageCode
            If translations.ContainsKey(key) Then
                ctrl.Text = translations(key)
            End If

            ' Recursion follows the nesting of panels, group boxes and tab pages to any depth.
            If ctrl.HasChildren Then
                ApplyTranslationsRecursive(ctrl, translations, languageCode)
            End If
        Next
    End Sub

    ' Función para aplicar las traducciones de Messages actualmente activas
    Public Sub ApplyMessageTranslations()
        Dim messagesType As Type = GetType(Messages_LicManager)
        Dim constantFields As FieldInfo() = messagesType.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy)

        For Each field As FieldInfo In constantFields
            ' The messages are public String variables, not constants, as in the loaders.
            If Not field.IsInitOnly AndAlso field.FieldType Is GetType(String) Then
                Dim constantName As String = field.Name

                ' The lookup uses the field name, for example "MSG_Licencia_Activada".
                If translations.ContainsKey(constantName) Then
                    ' Recuperar la constante Field de Messages_LicManager
                    Dim targetField As FieldInfo = messagesType.GetField(field.Name, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy)

                    ' Actualizar el valor de la constante
                    targetField.SetValue(Nothing, translations(constantName))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Función para cargar las traducciones desde un archivo embebido.
    ''' </summary>
    Public Sub LoadMessageTranslationsFromEmbedded(resourceNamespace As String, resourceName As String, languageCode As String, messageType As Type)
        ' Construir el nombre completo del recurso
        Dim fullResourceName As String = $"{resourceNamespace}.{resourceName}"

        ' Crear un diccionario para almacenar las traducciones
        Dim translations As New Dictionary(Of String, String)

        ' Usar la assembly del proyecto principal
        Dim asm As Assembly = Assembly.GetExecutingAssembly()

        ' Verificar si el archivo embebido existe con el nombre completo
        Dim resourceStream As Stream = Nothing
        ' The same naming rules and the same exception apply as in ApplyTranslationsFromEmbedded.
        resourceStream = asm.GetManifestResourceStream(fullResourceName)

        Dim names() As String
        Dim msg As String
        If resourceStream Is Nothing Then
            ' Listar los recursos embebidos como ayuda para depuración
            names = asm.GetManifestResourceNames()
            msg = String.Join(vbCrLf, names)
            Throw New Exception($"No se encontró el recurso embebido: {fullResourceName}" &
                ControlChars.NewLine & "Recursos disponibles:" & ControlChars.NewLine & msg)
        End If
        ' Leer el archivo embebido
        Using stream As Stream = resourceStream
            Using reader As New ResourceReader(stream)
                For Each entry In reader
                    Dim key As String = entry.Key.ToString()
                    If key.EndsWith("_" & languageCode) Then
                        ' The suffix is removed the same way: "MSG_OK_en" becomes "MSG_OK".
                        Dim constantName As String = key.Substring(0, key.Length - languageCode.Length - 1) ' Eliminar el idioma del sufijo
                        translations(constantName) = entry.Value.ToString()
                    End If
                Next
            End Using
        End Using

        ' Obtener todas las constantes públicas en la clase Messages
        Dim constantFields As FieldInfo() = messageType.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy)

        ' This uses the same filter as LoadMessageTranslations: static, non-ReadOnly and
        ' String-typed.
        For Each field As FieldInfo In constantFields
            If Not field.IsInitOnly Then
                If field.FieldType = GetType(String) Then
                    Dim constantName As String = field.Name

                    If translations.ContainsKey(constantName) Then
                        Dim targetField As FieldInfo = messageType.GetField(field.Name, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy)
                        targetField.SetValue(Nothing, translations(constantName))
                    End If
                End If
            End If
        Next

    End Sub

End Module
