Imports System.Threading
Imports System.Windows.Forms
Imports cscommon
Imports pairs = std.vector(Of std.pair(Of String, String))

''' <summary>The console program, started by its own Sub Main, once for these tests.</summary>
Public Class ConsoleProgram
    Implements IDisposable
    ''' <summary>
    ''' Thread that runs the console program's Sub Main; Dispose waits on it.
    ''' </summary>
    Public ReadOnly ui As Thread

    Public Sub New()
        ' Windows Forms needs an STA thread, and the apartment must be set before Start.
        ui = New Thread(AddressOf Global.console.main.Main)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Dim t0 = Now
        ' Polls every 100 ms for up to 20 seconds until the form, its server and the window handle
        ' exist and a getenv request gets a reply. After 20 seconds the constructor returns
        ' anyway.
        While Now - t0 < TimeSpan.FromSeconds(20)
            If form() IsNot Nothing AndAlso form.server.server IsNot Nothing AndAlso form.IsHandleCreated Then
                ' Connections wait this long for data, and so does stopping the server at the end.
                form.server.server.holdTime = 1000
                ' This request is the readiness check: a reply means the console port is already
                ' listening.
                If request("getenv", "envname", "retry_times") IsNot Nothing Then Exit While
            End If
            Thread.Sleep(100)
        End While
    End Sub

    Public Function form() As Global.console.console
        Return Global.console.main.form
    End Function

    ''' <summary>Sends one frame to the console's port and returns the reply frame's command and properties.</summary>
    Public Shared Function request(ByVal cmd As String, ParamArray ByVal nameValues() As String) As pairs
        Dim props As New pairs
        ' Names and values alternate. With an odd count the last name has no value and is skipped,
        ' so three strings give one pair.
        For i = 0 To nameValues.Length - 2 Step 2
            props.push_back(std.pair.make_pair(nameValues(i), nameValues(i + 1)))
        Next
        Dim data As netTransData = Nothing
        protocol.pack(data, cmd, props)
        ' Each request uses a new talker to the console's fixed port on the local machine and
        ' waits up to 3000 ms for data.
        Dim talker As New tcpTalk With {.host = "127.0.0.1", .port = port.console, .holdTime = 3000}
        talker.sendData = data
        Dim ok = talker.talk()
        ' The connection is reset before the result is looked at, on success and failure alike.
        talker.resetConnection()
        If Not ok Then Return Nothing
        Dim reply As New pairs
        Dim index = 0
        Dim replyCmd As String = Nothing
        ' A failed talk or a reply that does not unpack gives Nothing. Otherwise the reply's
        ' command is added at the end as a "cmd" pair.
        If Not protocol.depack(talker.receiveData, index, replyCmd, reply) Then Return Nothing
        reply.push_back(std.pair.make_pair("cmd", replyCmd))
        Return reply
    End Function

    Public Function outputText() As String
        ' The controls belong to the ui thread, so the text is read through Invoke.
        Return CStr(form.Invoke(Function() form.output.Text))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' unload runs on the form's thread, and Join then gives the thread up to 20 seconds to
        ' finish.
        form.Invoke(Sub() Global.console.main.unload())
        ui.Join(20000)
    End Sub
End Class

''' <summary>
''' As an xUnit class fixture, one ConsoleProgram is made for all tests in this class and shared, so
''' settings changed by one test remain for the next.
''' </summary>
Public Class ConsoleTests
    Implements IClassFixture(Of ConsoleProgram)
    Private ReadOnly program As ConsoleProgram

    Public Sub New(ByVal program As ConsoleProgram)
        Me.program = program
    End Sub

    ''' <summary>
    ''' Returns the second value of the first pair with the given name, or Nothing.
    ''' </summary>
    Private Shared Function value(ByVal reply As pairs, ByVal name As String) As String
        For i = 0 To reply.size() - 1
            If reply(i).first = name Then Return reply(i).second
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Tries up to 50 times with 100 ms pauses, about five seconds in all, because the console
    ''' reacts to frames on its own thread.
    ''' </summary>
    Private Shared Function waitFor(ByVal cond As Func(Of Boolean)) As Boolean
        For i = 1 To 50
            If cond() Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    <Fact>
    Public Sub P1_outputFramesShowInTheWindowAndAreCut()
        Check.Equal("ok", value(ConsoleProgram.request("output", "text", "hello console"), "cmd"))
        Check.True(waitFor(Function() program.outputText().Contains("hello console")))
        ' With a buffer of 8 characters, only the last 8 of "0123456789" stay, and the earlier
        ' text is gone too. The size is put back afterwards for the other tests.
        ConsoleProgram.request("setenv", "envname", "output_buff_length", "envvalue", "8")
        ConsoleProgram.request("output", "text", "0123456789")
        Check.True(waitFor(Function() program.outputText() = "23456789"))
        ConsoleProgram.request("setenv", "envname", "output_buff_length", "envvalue", "65536")
    End Sub

    <Fact>
    Public Sub P2_settingsFramesReadAndChangeTheSettings()
        Dim all = ConsoleProgram.request("getallenvs")
        Check.Equal("ok", value(all, "cmd"))
        ' Eleven pairs: ten from the reply plus the "cmd" pair that request appends.
        Check.Equal(11, all.size())
        Check.Equal("32142", value(all, "server_port"))
        Check.Equal("ok", value(ConsoleProgram.request("setenv", "envname", "forecolor", "envvalue", "-65536"), "cmd"))
        Check.Equal("-65536", value(ConsoleProgram.request("getenv", "envname", "forecolor"), "envvalue"))
        ' setallenvs takes setting names and values as plain pairs, not through envname and
        ' envvalue.
        ConsoleProgram.request("setallenvs", "backcolor", "-16776961", "font_size", "12")
        Check.Equal("12", value(ConsoleProgram.request("getenv", "envname", "font_size"), "envvalue"))
        ConsoleProgram.request("output", "text", "x")
        Check.True(waitFor(Function() CInt(program.form.Invoke(Function() program.form.output.ForeColor.ToArgb())) = -65536))
        ' After the font changes, the output area still fills the window above the input line.
        Check.Equal(program.form.ClientSize.Height - program.form.input.Height, CInt(program.form.Invoke(Function() program.form.output.Height)))
        ' An unknown setting gives "fail", and an unknown command gives "unknown".
        Check.Equal("fail", value(ConsoleProgram.request("getenv", "envname", "no_such_setting"), "cmd"))
        Check.Equal("unknown", value(ConsoleProgram.request("no_such_command"), "cmd"))
    End Sub

    <Fact>
    Public Sub P3_typedLinesAndSpecialKeysReachTheServer()
        Dim received As New Concurrent.ConcurrentQueue(Of String)
        Dim server As New tcpServer With {.holdTime = 1000}
        ' Port 0 lets the system pick a free port, which is read back from the listener once it is
        ' active.
        server.port = 0
        AddHandler server.receiveEx, Sub(ByRef handle As tcpServer.talkHandle, firstConnect As Boolean)
                                         ' Records each frame as "cmd:name=value" of its first
                                         ' property and answers "ok" with no properties.
                                         protocol.handleevents(handle, Function(ByRef cmd As String, ByRef props As pairs, ByRef address As protocol.IPAddress, first As Boolean)
                                                                           received.Enqueue(cmd & ":" & props(0).first & "=" & props(0).second)
                                                                           cmd = "ok"
                                                                           props.clear()
                                                                           Return True
                                                                       End Function, firstConnect)
                                     End Sub
        Dim serverThread As New Thread(Sub() server.start())
        serverThread.Start()
        Try
            Check.True(waitFor(Function() server.tcpListener.Active()))
            Dim serverPort = CType(server.tcpListener.LocalEndpoint, Net.IPEndPoint).Port
            ' Points the console at this server and sets the prefix placed before typed lines.
            ConsoleProgram.request("setallenvs", "server_address", "127.0.0.1", "server_port", CStr(serverPort), "cmd_prefix", "> ")
            Dim form = program.form
            ' input_KeyDown is called directly on the form's thread to act as a press of Enter.
            form.Invoke(Sub()
                            form.input.Text = "ls -l"
                            form.input_KeyDown(form.input, New KeyEventArgs(Keys.Enter))
                        End Sub)
            Dim line As String = Nothing
            Check.True(waitFor(Function() received.TryDequeue(line)))
            ' The line arrives with the "> " prefix, and the input box is then emptied.
            Check.Equal("input:text=> ls -l", line)
            Check.Equal("", CStr(form.Invoke(Function() form.input.Text)))
            ' Ctrl+Q is sent as text made of specialKeys.prefix followed by a key name.
            form.Invoke(Sub() form.input_KeyDown(form.input, New KeyEventArgs(Keys.Control Or Keys.Q)))
            Check.True(waitFor(Function() received.TryDequeue(line)))
            Check.Equal("input:text=" & protocol.specialKeys.prefix & "^CTRL^[Q]", line)
        Finally
            ' Stopping the server in Finally frees the port even when a check fails; the join
            ' waits up to 5 seconds.
            server.stop()
            serverThread.Join(5000)
        End Try
    End Sub
End Class
