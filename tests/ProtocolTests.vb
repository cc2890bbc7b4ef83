Imports System.Windows.Forms
Imports cscommon
Imports std

Public Class ProtocolTests
    ''' <summary>
    ''' The arguments are taken two at a time, a name and then its value.
    ''' </summary>
    Private Shared Function props(ParamArray namesAndValues() As String) As vector(Of pair(Of String, String))
        props = New vector(Of pair(Of String, String))
        For i = 0 To namesAndValues.Length - 1 Step 2
            props.push_back(pair.make_pair(namesAndValues(i), namesAndValues(i + 1)))
        Next
    End Function

    ' Replies "ok" with the received command and its first property's value as properties.
    Private Shared Function echo(ByRef cmd As String, ByRef p As vector(Of pair(Of String, String)), _
                                 ByRef address As protocol.IPAddress, ByVal firstConnect As Boolean) As Boolean
        ' The first property's value, or "" when there is none, is sent back with the command as
        ' two properties under the ok command.
        Dim value = If(p.size() > 0, p.data(0).second, "")
        p = props("cmd", cmd, "value", value)
        cmd = protocol.ok
        Return True
    End Function

    ' L32
    <Fact>
    Public Sub framesInOneReceiveAreAnsweredInOrder()
        Using s As New serverRun(Sub(ByRef h As tcpServer.talkHandle, first As Boolean)
                                     protocol.handleevents(h, AddressOf echo, first)
                                 End Sub)
            Dim t As New tcpTalk
            t.host = "127.0.0.1"
            t.port = s.port
            t.holdTime = 3000
            Dim d As netTransData = Nothing
            ' Three frames are packed into one netTransData, so the server gets them all in one
            ' receive.
            protocol.pack(d, protocol.s2c.setenv, props("envname", "a b c", "envvalue", "1"))
            protocol.pack(d, protocol.s2c.output, props("text", "two words"))
            protocol.pack(d, protocol.s2c.getallenvs, Nothing)
            t.sendData = d
            Check.True(t.talk())
            t.resetConnection()
            Dim reply = t.receiveData
            Dim index = 0, cmd As String = Nothing, p As vector(Of pair(Of String, String)) = Nothing
            ' getallenvs is packed with no properties, so its echoed value is "" and the joined
            ' text ends in a space.
            For Each expected In {"setenv a b c", "output two words", "getallenvs "}
                Check.True(protocol.depack(reply, index, cmd, p))
                Check.Equal(protocol.ok, cmd)
                Check.Equal(expected, p.data(0).second & " " & p.data(1).second)
            Next
            ' depack returns False once index has passed the last frame.
            Check.False(protocol.depack(reply, index, cmd, p))
        End Using
    End Sub

    ' The frame: "size N", the command line, then N - 1 "name value" lines.
    <Fact>
    Public Sub packLayoutAndMissingSizeLine()
        Dim d As netTransData = Nothing
        protocol.pack(d, protocol.c2s.input, props("text", "dir c:"))
        ' size 2 counts the command line and the one property line.
        Check.Equal({"size 2", "input ", "text dir c:"}, Enumerable.Range(0, d.fieldCount).Select(Function(i) d.take(Of String)(i)).ToArray())
        ' Silent mode keeps the error from depack from being shown while the exception is checked.
        errorHandle.errorHandle.mode = errorHandle.displayMode.silent
        Dim noSize As New netTransData
        noSize.insert("input ")
        noSize.insert("text dir")
        Check.Throws(Of FormatException)(Sub() protocol.depack(noSize, 0, Nothing, Nothing))
    End Sub

    ' L33
    <Fact>
    Public Sub specialKeyRoundTrip()
        Dim ctrlQ As New KeyEventArgs(Keys.Control Or Keys.Q)
        Check.True(protocol.isSpecialKey(ctrlQ))
        Dim text = protocol.packSpecialKey(ctrlQ)
        Check.Equal(protocol.specialKeys.prefix & "^CTRL^[Q]", text)
        Dim e As KeyEventArgs = Nothing
        ' The trailing CRLF is accepted when the key is unpacked.
        Check.True(protocol.depackSpecialKey(text & vbCrLf, e))
        Check.Equal(Keys.Control Or Keys.Q, e.KeyData)
        Check.True(protocol.isTerminateKey(e))
        ' An unknown modifier makes the unpack fail and sets e to Nothing.
        Check.False(protocol.depackSpecialKey(protocol.specialKeys.prefix & "^META^[Q]", e))
        Check.Null(e)
        ' Text without the special-key prefix is refused.
        Check.False(protocol.depackSpecialKey("^CTRL^[Q]", e))
    End Sub

    ' L34
    <Fact>
    Public Sub envmgrSetsAndGets()
        Dim env As New envmgr
        env.setenv(defenvname.serverPort, "1")
        ' The second setenv replaces the first under the same name, so only one entry is stored.
        env.setenv(defenvname.serverPort, CStr(port.server))
        Check.Equal("32142", env.getenv(defenvname.serverPort))
        Check.Null(env.getenv("no_such_name"))
        Check.Equal(1, env.envs.size())
    End Sub

    ' handleevents keys each peer by address and port; host names compare without case.
    <Fact>
    Public Sub ipAddressOrder()
        Check.Equal(0, New protocol.IPAddress("LocalHost", 5).CompareTo(New protocol.IPAddress("localhost", 5)))
        ' The addresses are equal here, so the lower port orders first.
        Check.True(New protocol.IPAddress("localhost", 5).CompareTo(New protocol.IPAddress("localhost", 6)) < 0)
    End Sub
End Class
