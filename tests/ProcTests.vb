Imports System.IO
Imports System.Text
Imports System.Threading
Imports std

' 003_language: procIOHandle and procEnvHandle around a real /bin/sh child.
Public Class ProcTests
    Implements IDisposable

    ''' <summary>
    ''' A single script file is rewritten by each run and deleted in Dispose.
    ''' </summary>
    Private ReadOnly script As String = Path.GetTempFileName()
    Private p As Process
    Private ReadOnly h As New procIOHandle()
    Private ReadOnly outText As New StringBuilder(), errText As New StringBuilder()
    ''' <summary>
    ''' Each event is set by the last callback of its stream, the one whose exited flag is true, so
    ''' waiting on both means the child has finished writing.
    ''' </summary>
    Private ReadOnly outDone As New ManualResetEvent(False), errDone As New ManualResetEvent(False)

    Public Sub New()
        AddHandler h.outputReceive, Sub(ByRef s As String, exited As Boolean) take(outText, s, exited, outDone)
        AddHandler h.errorReceive, Sub(ByRef s As String, exited As Boolean) take(errText, s, exited, errDone)
    End Sub

    ''' <summary>
    ''' Callbacks can arrive on other threads while the test reads the text, so appends and reads
    ''' both lock the builder.
    ''' </summary>
    Private Shared Sub take(ByVal sb As StringBuilder, ByVal s As String, ByVal exited As Boolean, ByVal done As ManualResetEvent)
        SyncLock sb
            sb.Append(s)
        End SyncLock
        If exited Then done.Set()
    End Sub

    Private Function text(ByVal sb As StringBuilder) As String
        SyncLock sb
            Return sb.ToString()
        End SyncLock
    End Function

    Private Sub run(ByVal lines As String)
        ' Windows line ends become LF so that /bin/sh does not read a stray carriage return at the
        ' end of each command.
        File.WriteAllText(script, lines.Replace(vbCrLf, vbLf))
        p = New Process()
        p.StartInfo = New ProcessStartInfo("/bin/sh", script) With {.UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        p.Start()
        ' The process is given to the handle after it starts and before the handle's start, which
        ' begins pumping its streams.
        h.process = p
        h.start()
    End Sub

    ''' <summary>
    ''' Polls every 20 ms for up to 10 s and returns the condition as it stands at the end, so a
    ''' timeout shows up as False.
    ''' </summary>
    Private Shared Function waitFor(ByVal done As Func(Of Boolean)) As Boolean
        Dim until As Date = Now.AddSeconds(10)
        Do Until done() OrElse Now > until
            Thread.Sleep(20)
        Loop
        Return done()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If p IsNot Nothing Then
            ' A child that is still running is killed, and both streams' final callbacks are
            ' awaited before the script is deleted.
            If Not p.HasExited Then p.Kill()
            p.WaitForExit(5000)
            outDone.WaitOne(5000)
            errDone.WaitOne(5000)
        End If
        File.Delete(script)
    End Sub

    ' L24
    <Fact>
    Public Sub procIOHandlePumpsOutputErrorAndInput()
        ' With no process, start reports the error and stops there.
        Call New procIOHandle().start()
        ' The prompt has no newline, and the script then blocks on read until input arrives.
        run("printf 'name? '" & vbLf & "read x" & vbLf & "echo ""out:$x""" & vbLf & "echo ""err:$x"" >&2")
        ' Input is sent only after the prompt has appeared, which shows output is pumped before a
        ' line ends.
        Check.True(waitFor(Function() text(outText) = "name? "))
        h.input("sam" & vbLf)
        Check.True(outDone.WaitOne(10000))
        Check.True(errDone.WaitOne(10000))
        Check.Equal("name? out:sam" & vbLf, text(outText))
        Check.Equal("err:sam", text(errText).TrimEnd(vbCr, vbLf))
        ' stop after the exit has cleared process returns at once.
        h.stop()
    End Sub

    ' L25
    <Fact>
    Public Sub procEnvHandleReadsSetenvAndAnswersGetallenvs()
        Dim env As New procEnvHandle()
        Dim changed As New List(Of String)
        AddHandler env.environmentChanged, Sub(ByRef e As pair(Of String, String))
                                                changed.Add(e.first & "=" & e.second)
                                            End Sub
        AddHandler env.environmentRequired, Sub(ByRef envs As map(Of String, String))
                                                 envs = New map(Of String, String)
                                                 envs("k1") = "v1"
                                                 envs("k2") = "v2"
                                             End Sub
        env.iohandle = h
        env.start()
        ' The setenv lines go to stderr, where procEnvHandle reads them. The quoted "a b" becomes
        ' one value, and the test expects no change from the three-word line.
        Dim sete As String = "printf '%s\n' '" & procEnvHandle.setenvPrefix
        run(sete & " name ""a b""' >&2" & vbLf & sete & " three bare words' >&2" & vbLf &
            "printf '%s\n' '" & procEnvHandle.getallenvsPrefix & "' >&2" & vbLf &
            "read a" & vbLf & "read b" & vbLf & "echo ""got:$a|$b"" | tr -d '\r'" & vbLf &
            "printf '%s' '" & procEnvHandle.setenvPrefix & " last 1' >&2")
        Check.True(errDone.WaitOne(10000))
        Check.True(outDone.WaitOne(10000))
        Check.Equal("got:k1 v1|k2 v2" & vbLf, text(outText))
        ' The result is not checked here; the Equal that follows compares the full list.
        waitFor(Function() changed.Count = 2)
        Check.Equal(New String() {"name=a b", "last=1"}, changed.ToArray())
    End Sub

    <Fact>
    Public Sub procEnvHandleGoesOnWithoutEnvironmentRequiredHandler()
        Dim env As New procEnvHandle()
        Dim changed As New List(Of String)
        AddHandler env.environmentChanged, Sub(ByRef e As pair(Of String, String)) changed.Add(e.first & "=" & e.second)
        env.iohandle = h
        env.start()
        ' A getallenvs request with no environmentRequired handler is passed over, and the setenv
        ' that follows it is still handled.
        run("printf '%s\n' '" & procEnvHandle.getallenvsPrefix & "' '" & procEnvHandle.setenvPrefix & " k v' >&2")
        Check.True(errDone.WaitOne(10000))
        Check.True(waitFor(Function() changed.Count = 1))
        Check.Equal("k=v", changed(0))
    End Sub

    <Fact>
    Public Sub setenvsAndGetenvsRoundTrip()
        Dim proc As New Process()
        Dim envs As New map(Of String, String)
        envs("t003_var") = "one two"
        ' The workingpath name goes to StartInfo.WorkingDirectory instead of the variables, and
        ' getenvs reads it back from there.
        envs(procEnvHandle.extraEnvName.workingpath) = Path.GetTempPath()
        procEnvHandle.setenvs(proc, envs)
        Check.Equal(Path.GetTempPath(), proc.StartInfo.WorkingDirectory)
        Dim back As map(Of String, String) = Nothing
        procEnvHandle.getenvs(proc, back)
        Check.Equal("one two", back("t003_var"))
        Check.Equal(Path.GetTempPath(), back(procEnvHandle.extraEnvName.workingpath))
    End Sub
End Class
