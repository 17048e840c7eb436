' Manages a persisted list of excluded paths, shown in ListBox2 and stored one per line in "Rutas
' excluidas.ini" under tmpPath. On load the file is read through leer_rutas, which fills the
' shared datos_RUTAS, and that array is copied into datos_RUTAS_excluidas and the list box. Adding
' and removing both rebuild an array from the list box items, rewrite the whole file from it, and
' hand the array back so datos_RUTAS_excluidas stays in step with the list box.
Imports System.IO

Public Class F_RUTAS

    Sub Form_RUTAS_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
        Catch ex As Exception

        End Try


        Try
            Me.AutoScaleMode = AutoScaleMode.Dpi
        Catch ex As Exception

        End Try


        Try
            ' Fixes the current size as the minimum, so the user can enlarge the form but never
            ' shrink it below its size at load.
            Me.MinimumSize = New System.Drawing.Size(Me.Size.Width, Me.Size.Height)
        Catch ex As Exception

        End Try

        Try
            Try
                MessageLibrary.Traducir.ApplyTranslations(Me, global_archivo_resources_idioma_AR_F_RUTAS, LCase(IDIOMA_INSTALACION))
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try


        ' The same path is reused by the add and delete handlers, so it must be set here before
        ' either button is clicked.
        rutas_excluidas = tmpPath & "\Rutas excluidas.ini"

        'listamos las rutas en el archivo de excluidos
        Try
            leer_rutas(rutas_excluidas)
            ' leer_rutas reports its result through the shared datos_RUTAS rather than a return
            ' value, so the copy has to follow the call.
            datos_RUTAS_excluidas = datos_RUTAS
        Catch ex As Exception

        End Try

        'añadimos al listbox
        Try
            ListBox2.Items.AddRange(datos_RUTAS_excluidas)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub B_añadir_list2_Click(sender As Object, e As EventArgs) Handles B_añadir_list2.Click
        'rutas que excluiremos
        datos_RUTAS_excluidas = AÑADIR_DATO_RUTA(datos_RUTAS_excluidas, rutas_excluidas, ListBox2, t_ruta_excluir)


    End Sub

    ''' <summary>
    ''' Does nothing when the text box is empty and returns vector unchanged; otherwise returns the
    ''' sorted, rewritten array.
    ''' </summary>
    Function AÑADIR_DATO_RUTA(vector As Object, ruta As String, listbox As ListBox, textbox As TextBox)
        Dim i As Integer
        Dim tmpVector() As String = Nothing

        'si es diferente de vacio
        If textbox.Text <> "" Then
            For i = 0 To listbox.Items.Count - 1

                ReDim Preserve tmpVector(i)
                ' After this loop i equals the item count, which is the slot used below for
                ' appending the new path.
                tmpVector(i) = listbox.Items.Item(i)
            Next


            'insertamos
            Try
                'en caso de que sea la primera ruta
                If listbox.Items.Count = 0 Then
                    ReDim Preserve tmpVector(0)
                    ' With an empty list the text is already stored here, so the duplicate check
                    ' below finds it at index 0 and does not append it twice.
                    tmpVector(0) = textbox.Text
                End If
            Catch ex As Exception
            End Try
            listbox.Items.Clear()

            'si la ruta ya está introducida no lo metemos de nuevo
            If PosicionEnArray(tmpVector, textbox.Text) = -1 Then
                ReDim Preserve tmpVector(i)
                tmpVector(i) = textbox.Text
            Else
            End If

            'ordenamos
            Try
                'Ordenamos los datos en el combobox
                Array.Sort(tmpVector)

            Catch ex As Exception
            End Try

            'volvemos a añadirlos
            Try
                For i = 0 To UBound(tmpVector)
                    listbox.Items.Add(tmpVector(i))
                Next
            Catch
            End Try


            'borramos el anterior de rutas
            Try
                ' The file is deleted and then fully rewritten from the sorted array, not appended
                ' to.
                If File.Exists(ruta) Then
                    File.Delete(ruta)
                End If
            Catch ex As Exception
            End Try


            'grabamos los datos
            Try
                Dim sw As StreamWriter = New StreamWriter(ruta)

                With My.Computer.FileSystem
                    Try

                        For i = 0 To UBound(tmpVector)
                            sw.WriteLine(tmpVector(i))
                        Next
                        sw.Close()
                    Catch ex As Exception
                        sw.Close()
                    End Try
                End With

            Catch ex As Exception
            End Try

            vector = tmpVector
        End If

        Return vector

    End Function

    ''' <summary>
    ''' Returns the first index whose text matches ignoring case, or -1 when the array is Nothing or
    ''' holds no match.
    ''' </summary>
    Private Function PosicionEnArray(ByVal Matriz As String(), ByVal Buscamos As String) As Single


        'SALIDA RUTINA
        '-1:  NO ESTA EL VALOR EN EL ARRAY
        'N:   POSICIÓN DEL VALOR EN EL ARRAY

        'CARGAMOS DEVUELVE EN FUNCIÓN DE ENCUENTRE O NO EL PRODUCTO EN LA LISTA

        If Matriz Is Nothing Then Return -1

        Try


            For Posicion As Integer = LBound(Matriz) To UBound(Matriz)

                If String.Equals(Matriz(Posicion), Buscamos, StringComparison.OrdinalIgnoreCase) Then

                    Return Posicion

                End If

            Next

        Catch ex As Exception

            Debug.Print("No se pudo buscar la ruta en el listado: " & ex.Message)

            Return -1

        End Try

        Return -1


    End Function

    Private Sub B_eliminar_list2_Click(sender As Object, e As EventArgs) Handles B_eliminar_list2.Click
        ' The shared array is reset to one empty slot first. If removal leaves the list empty,
        ' ELIMINAR_RUTA returns this reset array instead of a rebuilt one.
        ReDim datos_RUTAS_excluidas(0)
        datos_RUTAS_excluidas = ELIMINAR_RUTA(ListBox2, rutas_excluidas, datos_RUTAS_excluidas)
    End Sub

    Function ELIMINAR_RUTA(ByVal LISTBOX As ListBox, ByVal RUTA As String, ByVal VECTOR As Object)

        Dim INDICE As Integer
        ' SelectedIndex is -1 when nothing is selected, in which case no item is removed but the
        ' file is still rewritten.
        INDICE = LISTBOX.SelectedIndex

        'eliminar de la lista
        If INDICE >= 0 Then
            LISTBOX.Items.RemoveAt(INDICE)
        End If

        'definir partes
        Dim itemArchivo As String
        itemArchivo = RUTA
        ' Creating the writer creates or truncates the file, so the existence check below passes
        ' and the remaining items are written.
        Dim s As New StreamWriter(itemArchivo)

        If My.Computer.FileSystem.FileExists(itemArchivo) Then

            For INDICE = 0 To LISTBOX.Items.Count - 1
                s.WriteLine(LISTBOX.Items(INDICE))
            Next
            s.Close()
        End If

        'ACTUALIZAMOS NUEVA LISTA
        Dim nuevaLista() As String = Nothing
        Dim I As Integer = 0
        For I = 0 To LISTBOX.Items.Count - 1
            ReDim Preserve nuevaLista(I)
            nuevaLista(I) = LISTBOX.Items.Item(I)

        Next
        ' nuevaLista stays Nothing when no items remain, so the caller's array is returned
        ' instead.
        If nuevaLista IsNot Nothing Then VECTOR = nuevaLista
        Return VECTOR

    End Function

End Class
