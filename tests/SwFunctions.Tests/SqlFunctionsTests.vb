Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports SwFunctions
Imports Xunit

''' <summary>Starts the SQL Server stand-in on a free port over a new SQLite file and seeds a table.</summary>
Public Class SqlServerFixture
    Implements IDisposable

    Public ReadOnly ConnectionString As String
    Private ReadOnly server As Process
    ''' <summary>
    ''' Each fixture gets its own temporary database file name, and Dispose deletes it.
    ''' </summary>
    Private ReadOnly databaseFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")

    Public Sub New()
        ' The server executable is found five directories above the test output folder, and
        ' backslashes become the platform separator so the same relative path resolves when run
        ' through mono.
        Dim exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                                                "..\..\..\..\..\stubs\SqlServer\bin\Debug\net48\SqlServer.exe").Replace("\"c, Path.DirectorySeparatorChar))
        Dim port = FreePort()
        ' The executable path and database file are quoted because temp paths may contain spaces,
        ' and standard output is redirected so the constructor can wait on it.
        server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & port & " """ & databaseFile & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' This blocks until the server prints its first line, so the connection below is not
        ' opened before it listens; the line's text is ignored.
        server.StandardOutput.ReadLine()   ' listening
        ConnectionString = "Data Source=127.0.0.1," & port & ";Initial Catalog=pruebas;User ID=sa;Password=x"

        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            Using command As New SqlCommand("CREATE TABLE piezas (codigo TEXT, descripcion TEXT)", connection)
                command.ExecuteNonQuery()
            End Using
            ' The seed rows feed the tests below: P-2 has a NULL description, P-3 appears twice
            ' ("Eje" first), and one row has an empty code.
            For Each row In {({"P-1", "Brida"}), ({"P-2", Nothing}), ({"P-3", "Eje"}), ({"P-3", "Eje largo"}), ({"", "Sin codigo"})}
                Using command As New SqlCommand("INSERT INTO piezas (codigo, descripcion) VALUES (@codigo, @descripcion)", connection)
                    command.Parameters.AddWithValue("@codigo", row(0))
                    ' Nothing is mapped to DBNull.Value because a parameter whose value is Nothing
                    ' is not sent at all.
                    command.Parameters.AddWithValue("@descripcion", If(row(1), DBNull.Value))
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The OS assigns a port when binding to port 0; reading it and then stopping frees it for the
    ''' server to bind.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled connections are cleared before the kill, and WaitForExit comes before the delete
        ' so the process no longer holds the file.
        SqlConnection.ClearAllPools()
        server.Kill()
        server.WaitForExit()
        File.Delete(databaseFile)
    End Sub
End Class

''' <summary>
''' xUnit builds one SqlServerFixture for the whole class, so every test shares the same server and
''' seed rows.
''' </summary>
Public Class SqlFunctionsTests
    Implements IClassFixture(Of SqlServerFixture)

    Private ReadOnly db As SqlServerFixture

    Public Sub New(db As SqlServerFixture)
        Me.db = db
    End Sub

    <Fact>
    Public Sub GetFieldValuesFromQuery_ReturnsFieldValuesSkippingNulls()
        ' Descriptions come back in insertion order from the named column only; P-2's NULL is
        ' dropped, giving four values out of five rows.
        Assert.Equal({"Brida", "Eje", "Eje largo", "Sin codigo"},
                     GetFieldValuesFromQuery(db.ConnectionString, "SELECT codigo, descripcion FROM piezas", "descripcion"))
    End Sub

    <Fact>
    Public Sub GetFieldValuesFromQuery_OnErrorReturnsWhatWasRead()
        ' The missing table makes the query fail before any row is read, so the result is empty
        ' rather than an exception.
        Assert.Empty(GetFieldValuesFromQuery(db.ConnectionString, "SELECT descripcion FROM no_existe", "descripcion"))
    End Sub

    <Fact>
    Public Sub Buscar_unico_valor_sql_ReturnsFirstMatch()
        ' P-3 matches two rows and the first inserted, "Eje", is returned; a Nothing key finds the
        ' empty-code row, and P-9 finds nothing.
        Assert.Equal("Eje", Buscar_unico_valor_sql(db.ConnectionString, "piezas", "descripcion", "codigo", "P-3"))
        Assert.Equal("Sin codigo", Buscar_unico_valor_sql(db.ConnectionString, "piezas", "descripcion", "codigo", Nothing))
        Assert.Null(Buscar_unico_valor_sql(db.ConnectionString, "piezas", "descripcion", "codigo", "P-9"))
    End Sub

    <Fact>
    Public Sub Buscar_unico_valor_sql_OnErrorOrNullReturnsNothing()
        Assert.Null(Buscar_unico_valor_sql(db.ConnectionString, "no_existe", "descripcion", "codigo", "P-1"))
        ' A matching row whose field is NULL yields Nothing, the same result as a query on a
        ' missing table.
        Assert.Null(Buscar_unico_valor_sql(db.ConnectionString, "piezas", "descripcion", "codigo", "P-2"))
    End Sub

End Class
