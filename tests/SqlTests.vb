Imports System.Data
Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' sqlServerInter (005_part) against the SQL Server stand-in (stubs/SqlServer), started on a free
''' loopback port with its own SQLite file and killed at the end of each test.
''' </summary>
Public Class SqlTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temp folder, named with a hyphen-free GUID, so the database
    ''' file and config from parallel or repeated runs never collide; Dispose deletes the folder
    ''' recursively.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "sqltests-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Set only by startServer and left Nothing in tests that never start one, which is why Dispose
    ''' checks it before killing.
    ''' </summary>
    Private server As Process

    ''' <summary>
    ''' The folder must exist before writeConfig writes into it or the server creates its database
    ''' file there.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    ''' <summary>
    ''' Starts the stand-in on port 0 and returns the port it names on its first line.
    ''' </summary>
    Private Function startServer() As Integer
        ' Resolved three directories above the test binary directory, so the server must have been
        ' built in its Debug configuration beforehand.
        Dim exe As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../stubs/SqlServer/bin/Debug/SqlServer.exe"))
        ' Port 0 and the database path are passed as quoted arguments so temp paths with spaces
        ' survive; UseShellExecute must be False for stdout redirection to work.
        server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ 0 """ & Path.Combine(folder, "test.db") & """") With
                               {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server prints its first line, then takes the text after the last colon,
        ' so a line ending ":54321" yields 54321; if the process exits silently, ReadLine returns
        ' Nothing and this throws.
        Return Integer.Parse(server.StandardOutput.ReadLine().Split(":"c).Last())
    End Function

    ''' <summary>
    ''' Every call overwrites the same data.ini, so the returned parser sees exactly the lines given
    ''' in this call.
    ''' </summary>
    Private Function writeConfig(ByVal ParamArray lines() As String) As configParser
        Dim file As String = Path.Combine(folder, "data.ini")
        IO.File.WriteAllLines(file, lines)
        Return New configParser(file)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If server IsNot Nothing Then
            ' WaitForExit after Kill lets the process release the database file before
            ' Directory.Delete runs.
            server.Kill()
            server.WaitForExit()
        End If
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub storesAndQueriesRows()
        ' The port follows a comma in Data Source, SqlClient's host,port form; Pooling=false keeps
        ' closed connections out of the pool.
        Dim config As configParser = writeConfig("[dataServer]", "connectionString=Data Source=127.0.0.1," & startServer() &
                                                 ";Initial Catalog=proofs;User ID=tester;Password=secret;Pooling=false")
        Dim db As New sqlServerInter(config)
        Check.True(db.available())
        Check.True(db.execute("create table person(id int, name nvarchar(40), score float, big bigint, active bit)"))
        ' The second row is NULL in every column except id, to check how NULLs round-trip through
        ' each column type.
        For Each row As Object() In {New Object() {1, "Ann", 2.5, 1L << 40, True}, New Object() {2, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value}}
            Dim affected As Integer
            ' Parameters are supplied through the callback and affected receives the row count, so
            ' each single-row insert must report 1.
            Check.True(db.execute("insert into person values(@id, @name, @score, @big, @active)", affected,
                                  Sub(ByRef parameters As IDataParameterCollection)
                                      parameters.Add(New SqlParameter("@id", row(0)))
                                      parameters.Add(New SqlParameter("@name", row(1)))
                                      parameters.Add(New SqlParameter("@score", row(2)))
                                      parameters.Add(New SqlParameter("@big", row(3)))
                                      parameters.Add(New SqlParameter("@active", row(4)))
                                  End Sub))
            Check.Equal(1, affected)
        Next

        Dim table As DataTable = Nothing
        Check.True(db.query("select id, name, score, big, active from person order by id", table))
        ' Column names and their order follow the select list exactly.
        Check.Equal({"id", "name", "score", "big", "active"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Check.Equal({GetType(Integer), GetType(String), GetType(Double), GetType(Long), GetType(Boolean)},
                    table.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))
        Check.Equal(New Object() {1, "Ann", 2.5, 1L << 40, True}, table.Rows(0).ItemArray)
        ' NULL cells come back as their column type's empty value.
        Check.Equal(New Object() {2, "", 0.0, 0L, False}, table.Rows(1).ItemArray)
        ' Two columns named id: the table cannot hold the second, so the result is incomplete.
        Check.False(db.query("select a.id, b.id from person a join person b on a.id = b.id", table))

        ' An unknown table makes execute return False instead of throwing.
        Check.False(db.execute("insert into nowhere values(1)"))
        ' After reset the object stays disconnected: available is False and later statements fail
        ' rather than reconnect.
        db.reset()
        Check.False(db.available())
        Check.False(db.execute("insert into person(id) values(3)"))
    End Sub

    <Fact>
    Public Sub connectRefusesMissingConfig()
        ' The parameterless constructor leaves the object unconnected until connect succeeds.
        Dim db As New sqlServerInter()
        Dim config As configParser = Nothing
        ' Both a Nothing config and an empty connection string are refused without throwing, and
        ' neither leaves a connection behind.
        Check.False(db.connect(config))
        Check.False(db.connect(""))
        Check.False(db.available())
    End Sub

    <Fact>
    Public Sub connectBuildsStringFromSettings()
        ' Separate keys are given instead of connectionString, so connect has to build the
        ' connection string from them.
        Dim config As configParser = writeConfig("[dataServer]", "dataSource=127.0.0.1," & startServer(), "initialCatalog=proofs",
                                                 "userName=tester", "password=secret", "userInstance=false")
        Dim db As New sqlServerInter(config)
        Check.True(db.available())
        Dim table As DataTable = Nothing
        Check.True(db.query("select 7 as seven", table))
        ' The literal 7 comes back as a Long here, not an Integer.
        Check.Equal(7L, table.Rows(0)(0))
        db.reset()
    End Sub
End Class
