' Wraps one SqlConnection and one reusable SqlCommand behind dataInter, so callers pass only
' command text and get back a DataTable or a row count. Public query and execute calls check the
' connection, take the mutex, load text and parameters into the nested executor, run it, and
' release the mutex; the executor clears the command after every run. A timer checks the
' connection every two seconds and reopens it when Broken. Both constructors reset and start the
' timer first, and commands run only after a connect has attached the open connection to the
' executor.
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Timers

Public Class sqlServerInter
Implements dataInter

    ''' <summary>
    ''' Maximum number of command-text characters copied into log messages; shorter text is logged
    ''' whole through min.
    ''' </summary>
    Public Const displayRange As Integer = 3000&

    ''' <summary>
    ''' Interval, in milliseconds, of the connection watch timer.
    ''' </summary>
    Public Const defaultWatchTime As Integer = 2000&
    ''' <summary>
    ''' Milliseconds paused between state checks while the outer class waits for a connection to
    ''' settle.
    ''' </summary>
    Public Const defaultWaitTime As Integer = 200&

    ''' <summary>
    ''' Owns the single SqlCommand that all queries and executions share; callers set connection and
    ''' text, run one query or execute, and that run clears text and parameters afterwards.
    ''' </summary>
    Class commandExecutor
        ''' <summary>
        ''' Longest time, in milliseconds, that available waits for a Broken or Connecting
        ''' connection to recover.
        ''' </summary>
        Public Const defaultWaitTime As Integer = 20000&
        ''' <summary>
        ''' Pause between those checks; with the 20000 ms limit, a connection that stays down is
        ''' checked about ten times.
        ''' </summary>
        Public Const defaultSleepTime As Integer = 2000&

        Friend _command As SqlCommand

        Sub New()
            _command = New SqlCommand
        End Sub

        Sub cancel()
            _command.Cancel()
        End Sub

        ''' <summary>
        ''' Keeps the connection attached so the next command can reuse it; only the per-run text
        ''' and parameters go.
        ''' </summary>
        Sub clear()
            _command.CommandText = Nothing
            _command.Parameters.Clear()
        End Sub

        ''' <summary>
        ''' Cancel, clear, then detach: afterwards nothing runs until connection is set again, which
        ''' the outer connect does on success.
        ''' </summary>
        Sub reset()
            cancel()
            clear()
            _command.Connection = Nothing
        End Sub

        Property connection As SqlConnection
            Get
                Return _command.Connection
            End Get
            Set(ByVal value As SqlConnection)
                _command.Connection = value
            End Set
        End Property

        Property command As String
            Get
                Return _command.CommandText
            End Get
            Set(ByVal value As String)
                _command.CommandText = value
            End Set
        End Property

        ''' <summary>
        ''' True only when command text is set, a connection is attached, and that connection ends
        ''' up Open. It first waits out Executing or Fetching with no limit, then waits out Broken
        ''' or Connecting for at most defaultWaitTime; any other final state, such as Closed, gives
        ''' False.
        ''' </summary>
        Private Function available() As Boolean
            available = False
            If isemptystring(_command.CommandText) = False Then
                Dim timePoint As ULong
                If _command.Connection IsNot Nothing Then
                    While _command.Connection.State = ConnectionState.Executing Or _
                        _command.Connection.State = ConnectionState.Fetching
                        sleep(defaultSleepTime)
                    End While
                    timePoint = ticksToMilliseconds(Now.Ticks)
                    ' The wait below is logged once, before it starts.
                    If _command.Connection.State = ConnectionState.Broken Or _command.Connection.State = ConnectionState.Connecting Then
                        raiseError("waiting data connection to be restored")
                    End If
                    While (_command.Connection.State = ConnectionState.Broken Or _command.Connection.State = ConnectionState.Connecting) _
                        And ticksToMilliseconds(Now.Ticks) - timePoint < defaultWaitTime
                        sleep(defaultSleepTime)
                    End While
                    If _command.Connection.State <> ConnectionState.Open Then
                        available = False
                    Else
                        available = True
                    End If
                Else
                    available = False
                End If
            Else
                available = False
            End If
        End Function

        ''' <summary>
        ''' Runs the command as a non-query and returns the affected row count through affectRow,
        ''' which stays 0 when the command was not available.
        ''' </summary>
        Function execute(ByRef affectRow As Integer) As Boolean

            On Error Resume Next

            execute = False
            affectRow = 0
            If available() Then
                affectRow = _command.ExecuteNonQuery()
                ' Under On Error Resume Next a failed statement only sets Err.
                execute = (Err.Number = 0)
                ' Logged as information whether or not the statement succeeded, with the text cut
                ' to displayRange characters.
                raiseError("run command on SQLServer, cmd = """ & _command.CommandText.Substring(0, min(_command.CommandText.Length, displayRange)) & _
                           """, affectRow = " & affectRow.ToString, errorHandle.errorType.information)
            Else
                execute = False
            End If

            ' Runs on every path, so parameters filled for this call never carry into the next
            ' one.
            clear()

        End Function

        ''' <summary>
        ''' A NULL cell becomes the empty value of its column's type: "" for text, the zero value for
        ''' a value type. Other cells, and NULLs of other reference types, stay as they are.
        ''' </summary>
        Shared Sub checkDBNull(ByRef value As Object, ByVal fieldType As Type)
            If Convert.IsDBNull(value) Then
                If fieldType Is GetType(String) Then
                    value = emptyString
                ElseIf fieldType.IsValueType Then
                    ' Default instance of the type: for example 0 for Integer, False for Boolean,
                    ' DateTime.MinValue for DateTime.
                    value = Activator.CreateInstance(fieldType)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Refills table from the result set: an existing table loses its rows and columns and a
        ''' missing one is created, so the caller always gets a table, empty on failure. Columns
        ''' take the reader's names and .NET field types, and NULL cells are replaced through
        ''' checkDBNull.
        ''' </summary>
        Function query(ByRef table As DataTable) As Boolean

            On Error Resume Next

            query = True

            Dim i As Integer
            Dim reader As SqlDataReader = Nothing
            Dim newRow As DataRow = Nothing

            If table Is Nothing Then
                table = New DataTable
            Else
                table.Clear()
                table.Columns.Clear()
            End If

            If available() Then
                reader = _command.ExecuteReader()
                If reader IsNot Nothing Then
                    For i = 0 To reader.FieldCount - 1
                        table.Columns.Add(New DataColumn(reader.GetName(i), reader.GetFieldType(i)))
                    Next
                    If reader.HasRows Then
                        ' Under On Error Resume Next a failing Read would enter the body again and
                        ' again, so the loop ends at the first error.
                        While Err.Number = 0 AndAlso reader.Read
                            newRow = table.NewRow
                            For i = 0 To reader.FieldCount - 1
                                newRow.Item(i) = reader.Item(i)
                                checkDBNull(newRow.Item(i), reader.GetFieldType(i))
                            Next
                            table.Rows.Add(newRow)
                        End While
                        ' Marks the loaded rows Unchanged, so the caller sees no pending
                        ' additions.
                        table.AcceptChanges()
                    End If
                    reader.Close()
                    ' A column or row that failed to load leaves Err set: the table is incomplete.
                    query = (Err.Number = 0)
                    raiseError("run query on SQLServer, cmd = """ & _command.CommandText.Substring(0, min(_command.CommandText.Length, displayRange)) & _
                                         """, returnRow = " & table.Rows.Count.ToString, errorHandle.errorType.information)
                Else
                    raiseError("run query on SQLServer failed, cmd = """ & _command.CommandText.Substring(0, min(_command.CommandText.Length, displayRange)) & """", errorHandle.errorType.warning)
                    query = False
                End If
            Else
                raiseError("SQLServer connection is not available now, command failed, cmd = """ & _command.CommandText.Substring(0, min(_command.CommandText.Length, displayRange)) & """", errorHandle.errorType.warning)
                query = False
            End If

            clear()

        End Function

    End Class

    ''' <summary>
    ''' Serializes use of the one shared executor; exposed through the mutex property.
    ''' </summary>
    Friend _mutex As Threading.Mutex
    Friend _conn As SqlConnection
    Friend _executor As commandExecutor
    ''' <summary>
    ''' WithEvents lets _connWatch_Elapsed handle this timer's Elapsed event.
    ''' </summary>
    Friend WithEvents _connWatch As Timers.Timer

    ''' <summary>
    ''' A connectionString entry under dataServer is used as it stands; otherwise the string is
    ''' built from separate entries with defaults. A dataFileName entry attaches that file, and
    ''' without it initialCatalog names the database. User name and password are set only when
    ''' userName is present, and userInstance is on only for the exact text true. Returns False for
    ''' a missing config, otherwise the result of opening.
    ''' </summary>
    Function connect(ByRef config As configParser) As Boolean Implements dataInter.connect

        On Error Resume Next

        Dim setting As String = Nothing

        connect = True

        If config Is Nothing Then
            connect = False
        Else
            If config.getparameter(Of String)("dataServer", "connectionString", setting) = True Then
                _conn.ConnectionString = setting
            Else
                Dim builder As New SqlConnectionStringBuilder
                setting = config.parameter("dataServer", "dataSource", ".\SQLEXPRESS")
                builder.DataSource = setting
                If config.getparameter("dataServer", "dataFileName", setting, ".\editorialDB") = True Then
                    builder.AttachDBFilename = setting
                Else
                    setting = config.parameter("dataServer", "initialCatalog", "editorialDB")
                    builder.InitialCatalog = setting
                End If
                If config.getparameter(Of String)("dataServer", "userName", setting) = True Then
                    builder.UserID = setting
                    setting = config.parameter("dataServer", "password", "")
                    builder.Password = setting
                End If
                setting = config.parameter("dataServer", "userInstance", "true")
                If setting = "true" Then
                    builder.UserInstance = True
                Else
                    builder.UserInstance = False
                End If
                _conn.ConnectionString = builder.ConnectionString
            End If

            ' Calls the parameterless overload, which opens with the string just set.
            connect = connect()
        End If

    End Function

    ReadOnly Property mutex As System.Threading.Mutex
        Get
            mutex = _mutex
        End Get
    End Property

    ''' <summary>
    ''' Leaves the connection closed; connect must be called before commands run.
    ''' </summary>
    Sub New()
        _mutex = New Threading.Mutex
        _conn = New SqlConnection
        _executor = New commandExecutor
        _connWatch = New Timers.Timer
        start()
    End Sub

    Sub New(ByRef config As configParser)
        _mutex = New Threading.Mutex
        _conn = New SqlConnection
        _executor = New commandExecutor
        _connWatch = New Timers.Timer
        start()
        connect(config)
    End Sub

    Friend Sub startWatch()
        _connWatch.Interval = defaultWatchTime
        _connWatch.Start()
    End Sub

    ''' <summary>
    ''' Raised on a thread-pool thread without taking the mutex, and acts only when the connection
    ''' is Broken.
    ''' </summary>
    Friend Sub _connWatch_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _connWatch.Elapsed
        If _conn.State = ConnectionState.Broken Then
            ' Open refuses a connection that is not Closed.
            _conn.Close()
            connect()
        End If
    End Sub

    ''' <summary>
    ''' Empty text returns False and keeps the current connection string.
    ''' </summary>
    Function connect(ByRef connectionString As String) As Boolean Implements dataInter.connect

        On Error Resume Next

        If isemptystring(connectionString) = False Then
            _conn.ConnectionString = connectionString
            connect = connect()
        Else
            connect = False
        End If

    End Function

    ''' <summary>
    ''' Opens with the current connection string and polls while Connecting, pausing defaultWaitTime
    ''' between checks. Only an Open result attaches the connection to the executor; an error from
    ''' Open is absorbed by On Error Resume Next and ends as False.
    ''' </summary>
    Function connect() As Boolean Implements dataInter.connect

        On Error Resume Next

        connect = False

        _conn.Open()
        While _conn.State = ConnectionState.Connecting
            sleep(defaultWaitTime)
        End While
        If _conn.State = ConnectionState.Open Then
            _executor.connection = _conn
            connect = True
        Else
            connect = False
        End If

    End Function

    ''' <summary>
    ''' Checks only that the connection is not Closed, then runs under the mutex, leaving any
    ''' waiting to the executor's own check. A Closed connection gives False and leaves table
    ''' untouched.
    ''' </summary>
    Function query(ByRef cmd As String, ByRef table As DataTable) As Boolean Implements dataInter.query
        query = True
        If available() Then
            If _mutex.WaitOne() Then
                _executor.command = cmd
                query = _executor.query(table)
                _mutex.ReleaseMutex()
            Else
                raiseError("failed to waitMutex, when doing database query")
            End If
        Else
            query = False
        End If
    End Function

    ''' <summary>
    ''' fillDataParameters, when given, adds parameters to the shared command while the mutex is
    ''' held, so they pair with this text only.
    ''' </summary>
    Function execute(ByRef cmd As String, ByRef affectedRow As Integer, ByRef fillDataParameters As dataInter.fillDataParameters) As Boolean Implements dataInter.execute
        execute = True
        If available() Then
            If _mutex.WaitOne Then
                _executor.command = cmd
                If fillDataParameters IsNot Nothing Then
                    fillDataParameters(_executor._command.Parameters)
                End If
                execute = _executor.execute(affectedRow)
                _mutex.ReleaseMutex()
            Else
                raiseError("failed to waitMutex, when doing database execution")
            End If
        Else
            execute = False
        End If
    End Function

    Function execute(ByRef cmd As String, ByRef affectedRow As Integer) As Boolean Implements dataInter.execute
        execute = Me.execute(cmd, affectedRow, Nothing)
    End Function

    Function execute(ByRef cmd As String, ByRef fillDataParameters As dataInter.fillDataParameters) As Boolean Implements dataInter.execute
        Dim rowAffect As Integer
        execute = execute(cmd, rowAffect, fillDataParameters)
    End Function

    ''' <summary>
    ''' Discards the row count; this overload and the one above both end in the three-argument form.
    ''' </summary>
    Function execute(ByRef cmd As String) As Boolean Implements dataInter.execute
        Dim rowAffect As Integer
        execute = execute(cmd, rowAffect)
    End Function

    ''' <summary>
    ''' Waits out any running command, closes any connection that is not already Closed, then
    ''' cancels, clears and detaches the executor.
    ''' </summary>
    Sub reset() Implements dataInter.reset

        On Error Resume Next

        While _conn.State = ConnectionState.Executing Or _
            _conn.State = ConnectionState.Fetching
            sleep(defaultWaitTime)
        End While
        If _conn.State <> ConnectionState.Closed Then
            _conn.Close()
        End If
        _executor.reset()

    End Sub

    ''' <summary>
    ''' Any state but Closed counts as available, including Broken and Connecting; a Closed
    ''' connection is also logged.
    ''' </summary>
    Function available() As Boolean Implements dataInter.available

        available = False

        If _conn.State <> ConnectionState.Closed Then
            available = True
        Else
            raiseError("database connection is not available now")
            available = False
        End If

    End Function

    ''' <summary>
    ''' Resets before starting the timer, so the timer first sees a closed connection.
    ''' </summary>
    Sub start()
        reset()
        startWatch()
    End Sub

End Class
