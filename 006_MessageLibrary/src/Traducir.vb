Imports System.ComponentModel.Design
Imports System.Reflection
Imports System.Resources
Imports System.Windows.Forms

Public Module Traducir
    Private translations As New Dictionary(Of String, String)
    ''' <summary>
    ''' The languageCode parameter of the loading methods shadows this field, so loading never
    ''' changes it.
    ''' </summary>
    Public languageCode As String = "es" ' Código de idioma por defecto (español)

    ' Método para cargar traducciones
    Public Sub LoadTranslations(resourceFile As String, languageCode As String)

        ' Entries from a previously loaded language are cleared first so they cannot linger after
        ' a switch.
        translations.Clear() ' Limpiar el diccionario antes de cargar nuevas traducciones

        Using reader As New ResXResourceReader(resourceFile)
            ' With UseResXDataNodes set, each entry.Value is a ResXDataNode rather than the
            ' resolved value, which the cast below relies on.
            reader.UseResXDataNodes = True ' Leer los nodos del archivo de recursos

            For Each entry As DictionaryEntry In reader
                Dim node As ResXDataNode = CType(entry.Value, ResXDataNode)

                ' Verificar que la clave del recurso termina con el argumento languageCode
                ' Ejemplo: "btnTraducir_es".EndsWith("_es")

                If node.Name.EndsWith("_" & languageCode) Then
                    ' The language suffix is stripped: "btnTraducir_es" (14 chars) with "es" keeps
                    ' 14 - 2 - 1 = 11 chars, giving "btnTraducir".
                    Dim constantName As String = node.Name.Substring(0, node.Name.Length - languageCode.Length - 1)

                    ' A repeated resource name overwrites the earlier value, and non-string values
                    ' are stored through ToString.
                    translations(constantName) = node.GetValue(CType(Nothing, ITypeResolutionService)).ToString()
                End If
            Next

        End Using

    End Sub

    Public Sub LoadMessageTranslations(resourceFile As String, newLanguageCode As String, messageType As Type)
        ' This local dictionary leaves the module-level translations untouched.
        Dim messageTranslations As New Dictionary(Of String, String)

        ' Cargar traducciones desde el archivo resx del nuevo idioma
        Using reader As New ResXResourceReader(resourceFile)
            reader.UseResXDataNodes = True ' Leer los nodos del archivo de recursos

            For Each entry As DictionaryEntry In reader
                Dim node As ResXDataNode = CType(entry.Value, ResXDataNode)

                If node.Name.EndsWith("_" & newLanguageCode) Then
                    Dim constantName As String = node.Name.Substring(0, node.Name.Length - newLanguageCode.Length - 1)
                    messageTranslations(constantName) = node.GetValue(CType(Nothing, ITypeResolutionService)).ToString()
                End If
            Next
        End Using


        ' Aplicar traducciones a los campos de la clase indicada

        Dim messageFields = messageType.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy)

        For Each field In messageFields
            ' ReadOnly fields and non-string fields are skipped.
            If Not field.IsInitOnly AndAlso field.FieldType Is GetType(String) Then
                Dim fieldName = field.Name
                ' Fields with no entry keep their current value, so a partial file leaves those
                ' messages unchanged.
                If messageTranslations.ContainsKey(fieldName) Then
                    field.SetValue(Nothing, messageTranslations(fieldName))
                End If
            End If
        Next

    End Sub

    ' Obtener la traducción de un mensaje en el idioma actual
    Public Function TranslateMessage(constantName As String) As String
        ' LoadTranslations stores each entry under its name without the language suffix.
        Dim key As String = constantName

        If translations.ContainsKey(key) Then
            Return translations(key)
        Else
            Return constantName ' Si no se encuentra una traducción, devuelve la clave original
        End If
    End Function

    ' Obtener el nombre de la constante en base a su valor asignado
    Private Function GetConstantNameByValue(value As String) As String
        Dim msgType As Type = GetType(Messages)
        Dim fields As FieldInfo() = msgType.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy)

        For Each field In fields
            ' Only constants are compared, and the first field with a matching value wins.
            If field.IsLiteral AndAlso Not field.IsInitOnly Then
                Dim constValue As String = CStr(field.GetValue(Nothing))
                If constValue = value Then
                    Return field.Name
                End If
            End If
        Next

        Return Nothing ' Retorna Nothing si no se encuentra el valor en las constantes
    End Function

    ' Aplica la traducción a los componentes de la UI
    Public Sub ApplyTranslations(container As Control, resourceFile As String, languageCode As String)
        ' This local dictionary shadows the module one, and its keys keep the "_code" suffix,
        ' unlike LoadTranslations.
        Dim translations As New Dictionary(Of String, String)

        ' Cargar el archivo .resx
        Using resourceReader As New ResXResourceReader(resourceFile)

            resourceReader.UseResXDataNodes = True ' Utilizar nodos de recursos

            For Each entry As DictionaryEntry In resourceReader
                Dim resourceItem As ResXDataNode = CType(entry.Value, ResXDataNode)

                If resourceItem.Name.EndsWith("_" & languageCode) Then ' Verificar si el nombre del recurso termina con el código de idioma
                    translations(resourceItem.Name) = resourceItem.GetValue(CType(Nothing, ITypeResolutionService)).ToString() ' Almacenar la traducción con el nombre original del recurso

                End If
            Next
        End Using

        ' Establecer el título del formulario
        If TypeOf container Is Form Then
            Dim frm As Form = DirectCast(container, Form)
            Dim formNameKey As String = frm.Name & "_" & languageCode
            If translations.ContainsKey(formNameKey) Then
                frm.Text = translations(formNameKey)
            End If
        End If

        ' The form itself is not in its own Controls collection, so its title is set separately
        ' above.
        ApplyTranslationsRecursive(container, translations, languageCode)
    End Sub


    ' Traducir los elementos de la UI de forma recursiva
    Private Sub ApplyTranslationsRecursive(container As Control, translations As Dictionary(Of String, String), languageCode As String)
        For Each ctrl As Control In container.Controls

            ' A NumericUpDown's Text shows its value, so a caption would overwrite the number; its
            ' children are also never visited.
            If TypeOf ctrl Is NumericUpDown Then
                Continue For
            End If

            Dim key As String = ctrl.Name & "_" & languageCode
            If translations.ContainsKey(key) Then
                ctrl.Text = translations(key)
            End If

            ' Only the Controls tree is walked, so items that are not controls are not reached.
            If ctrl.HasChildren Then
                ApplyTranslationsRecursive(ctrl, translations, languageCode)
            End If
        Next
    End Sub

    Public Sub ApplyMessageTranslations()
        Dim messageType As Type = GetType(Messages)
        Dim fields As FieldInfo() = messageType.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy)

        For Each field In fields
            ' The messages are public String variables, not constants.
            If Not field.IsInitOnly AndAlso field.FieldType Is GetType(String) Then
                Dim fieldName As String = field.Name

                ' Verificar si existe una traducción para el valor actual de la constante
                If translations.ContainsKey(fieldName) Then
                    ' Establecer nuevo valor para la constante
                    field.SetValue(Nothing, translations(fieldName))
                End If
            End If
        Next
    End Sub

End Module
