' Runs SQL Server queries and returns their results as text. One function collects a named column
' from every row of a query supplied by the caller. The other builds a single-column lookup that
' matches one parameterised value and returns the first cell. Each call opens and disposes its own
' connection, and errors are swallowed, so callers get a partial list or Nothing rather than an
' exception.
Imports System.Data.SqlClient

Public Module SQLFUNCTIONS

    Public Function GetFieldValuesFromQuery(connectionString As String, query As String, fieldName As String) As List(Of String)
        Dim values As New List(Of String)()

        Try
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Using command As New SqlCommand(query, connection)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        While reader.Read()
                            If Not IsDBNull(reader(fieldName)) Then
                                ' NULL cells are skipped, so the list can be shorter than the row
                                ' count. If reading fails partway, the values read so far are
                                ' still returned.
                                values.Add(reader(fieldName).ToString())
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Manejar cualquier excepción
            Debug.Print("Error: " & ex.Message)
        End Try

        Return values
    End Function

    Public Function Buscar_unico_valor_sql(ByVal sCnn As String, ByVal nombre_tabla As String, ByVal columna_a_devolver As String, ByVal columna_a_buscar As String, ByVal valor_a_buscar As String) As String
        Dim devolverVar As String
        Try
            Using sqlConnection = New SqlClient.SqlConnection(sCnn)
                sqlConnection.Open()
                ' Table and column names are inserted into the text as given, and only the match
                ' value is passed as a parameter.
                Dim s_solo As String = "Select " & columna_a_devolver &
                                " From " & nombre_tabla &
                                " WHERE (" & columna_a_buscar &
                                    "= @valor_a_buscar)"
                Dim sqlCmd As SqlCommand = New SqlClient.SqlCommand(s_solo, sqlConnection)
                ' A Nothing search value is sent as an empty string.
                sqlCmd.Parameters.AddWithValue("@valor_a_buscar", If(valor_a_buscar, ""))
                devolverVar = sqlCmd.ExecuteScalar
            End Using
        Catch ex As Exception
            ' Nothing, as when no row matches, so an error or a NULL is not taken for a value.
            devolverVar = Nothing
        End Try
        Return devolverVar
    End Function
End Module
