Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports netUtils

''' <summary>A tcpServer listening on a free port on its own thread; Dispose stops it.</summary>
Friend Class serverRun
    Implements IDisposable
    Public ReadOnly server As New tcpServer
    Public ReadOnly port As Integer
    Private ReadOnly thr As Thread

    Public Sub New(ByVal handler As tcpServer.receiveExEventHandler)
        ' The 500 hold time is given to the server before it starts, so every connection made in
        ' these tests uses it.
        server.holdTime = 500
        AddHandler server.receiveEx, handler
        ' Port 0 lets the system choose the port; the chosen one is read back from the listener
        ' once it is active.
        server.port = 0
        thr = New Thread(Sub() server.start())
        thr.IsBackground = True
        thr.Start()
        Dim listener = server.tcpListener
        ' The constructor returns only after start, on the other thread, has made the listener
        ' active, so a test can connect as soon as it holds a serverRun.
        Do Until listener.Active()
            Thread.Sleep(10)
        Loop
        port = CType(listener.LocalEndpoint, IPEndPoint).Port
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' stop comes before Join because Join only waits; the thread ends when start returns. The
        ' 3000 ms bound makes Dispose return even if it does not.
        server.stop()
        thr.Join(3000)
    End Sub
End Class

''' <summary>An HTTP listener on 127.0.0.1 serving body at /page and 404 elsewhere.</summary>
Friend Class httpRun
    Implements IDisposable
    Public Const body As String = "<html><body>served page</body></html>"
    Public ReadOnly url As String
    Private ReadOnly listener As New HttpListener

    Public Sub New()
        ' freePort gives a port that was free a moment ago, and the HttpListener takes it right
        ' away.
        url = "http://127.0.0.1:" & NetTests.freePort() & "/"
        listener.Prefixes.Add(url)
        listener.Start()
        Dim thr As New Thread(AddressOf serve)
        thr.IsBackground = True
        thr.Start()
    End Sub

    Private Sub serve()
        Try
            Do
                ' GetContext blocks until a request arrives; once Dispose closes the listener it
                ' throws, and the empty Catch ends the thread quietly.
                Dim c = listener.GetContext()
                Dim b = Text.Encoding.UTF8.GetBytes(body)
                If c.Request.Url.AbsolutePath = "/page" Then
                    c.Response.ContentType = "text/html; charset=utf-8"
                    c.Response.OutputStream.Write(b, 0, b.Length)
                Else
                    ' Any path other than /page gets a 404 with an empty body.
                    c.Response.StatusCode = 404
                End If
                ' Closing the response sends it and frees the context before the loop waits for
                ' the next request.
                c.Response.Close()
            Loop
        Catch
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class

Public Class NetTests
    Friend Shared Function freePort() As Integer
        ' Binding port 0 on loopback makes the system pick a free port; stopping the listener
        ' right after releases it for the caller.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        freePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>
    ''' The pair is connected over loopback: a is the connecting side and b the accepted side. A
    ''' bufferSize above 0 shrinks the listener's receive buffer and a's send buffer, so a send to a
    ''' peer that reads nothing fills up quickly.
    ''' </summary>
    Private Shared Sub socketPair(ByRef a As TcpClient, ByRef b As TcpClient, Optional ByVal bufferSize As Integer = 0)
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        If bufferSize > 0 Then l.Server.ReceiveBufferSize = bufferSize
        l.Start()
        a = New TcpClient
        If bufferSize > 0 Then a.SendBufferSize = bufferSize
        a.Connect(IPAddress.Loopback, CType(l.LocalEndpoint, IPEndPoint).Port)
        b = l.AcceptTcpClient()
        ' Stopping the listener after the accept leaves a and b connected.
        l.Stop()
    End Sub

    ' L27
    <Fact>
    Public Sub transDataRoundTrip()
        Dim d As New netTransData
        ' This field holds both bytes the encoding must escape, 0 and 255, and is followed by an
        ' empty field and a string, so the round trip covers escapes, an empty field and text.
        d.insert(New bytes(New Byte() {0, 255, 7, 0, 255}))
        d.insert(New bytes())
        d.insert("ab")
        Dim buff() As Byte = Nothing, size As Integer
        Check.True(d.export(buff, size))
        Dim back As New netTransData
        Check.True(back.import(buff, 0, size))
        Check.Equal(3, back.fieldCount)
        Check.Equal(New Byte() {0, 255, 7, 0, 255}, back.take(0).data)
        Check.Equal(0, back.take(1).size)
        Check.Equal("ab", back.take(Of String)(2))
        ' display starts with the field count and gives each field as its size in braces and then
        ' its content, with byte 0 shown as \0 and byte 255 as U+FFFD.
        Check.Equal("{fieldCount}3...|{5}\0" & ChrW(&HFFFD) & ChrW(7) & "\0" & ChrW(&HFFFD) & "...|{0}...|{2}ab", d.display())
    End Sub

    ' The encoding other programs must write: 255 escapes 0 and 255, an unescaped 0 ends a field.
    <Fact>
    Public Sub transDataEscapesAndSeparates()
        Dim d As New netTransData
        d.insert("A")
        d.insert(New bytes(New Byte() {0, 255}))
        Dim buff() As Byte = Nothing, size As Integer
        d.export(buff, size)
        ' Traced: "A" is 65 then an ending 0; the field {0, 255} becomes 255 0 255 255 then an
        ' ending 0, which is 7 bytes in all.
        Check.Equal(New Byte() {65, 0, 255, 0, 255, 255, 0}, buff)
        Check.Equal(7, size)
    End Sub

    ' L28
    <Fact>
    Public Sub serverRepliesToTalk()
        Dim firsts As New List(Of Boolean)
        Using s As New serverRun(Sub(ByRef h As tcpServer.talkHandle, first As Boolean)
                                     ' The handler runs on the server's thread; first is recorded
                                     ' so the test can tell a new connection from a reused one.
                                     firsts.Add(first)
                                     Dim reply As New netTransData
                                     reply.insert("got " & h.receiveData.take(Of String)(0))
                                     h.return(reply)
                                 End Sub)
            Dim t As New tcpTalk
            t.host = "127.0.0.1"
            t.port = s.port
            t.holdTime = 3000
            For Each word In {"one", "two"}
                ' Clearing before each insert keeps each message to a single field.
                t.sendData.clear()
                t.sendData.insert(word)
                Check.True(t.talk())
                Check.Equal("got " & word, t.receiveData.take(Of String)(0))
            Next
            ' The connection is reset before the check, after both talks have been answered.
            t.resetConnection()
            ' The second message comes over the same connection.
            Check.Equal({True, False}, firsts.ToArray())
        End Using
    End Sub

    ' tcpTransBase's frame: 16 ASCII characters of the body length, right-aligned, then the body.
    <Fact>
    Public Sub frameOnTheWire()
        Dim a As TcpClient = Nothing, b As TcpClient = Nothing
        socketPair(a, b)
        Dim d As New netTransData
        d.insert("hi")
        Check.True(tcpTransBase.send(a, d, 1000))
        ' 19 bytes are read: the 16 header characters, then "h", "i" and the 0 that ends the
        ' field, so the header reads 3.
        Dim raw(18) As Byte
        Dim got = 0
        ' One Read can return fewer bytes than asked, so the loop reads until all 19 have arrived.
        Do While got < raw.Length
            got += b.GetStream().Read(raw, got, raw.Length - got)
        Loop
        Check.Equal("               3hi" & ChrW(0), Text.Encoding.ASCII.GetString(raw))
        ' The header value 6 counts "ab", its 0, "cd" and its 0, which gives two fields.
        Dim frame = Text.Encoding.ASCII.GetBytes("               6ab" & ChrW(0) & "cd" & ChrW(0))
        b.GetStream().Write(frame, 0, frame.Length)
        Dim back As netTransData = Nothing
        ' receive on a reads the frame that b wrote by hand, so the decoder is checked against
        ' bytes written without the library.
        Check.True(tcpTransBase.receive(a, back, 1000))
        Check.Equal(2, back.fieldCount)
        Check.Equal("cd", back.take(Of String)(1))
        ' An empty message is a 0 header with no body.
        Check.True(tcpTransBase.send(a, New netTransData, 1000))
        Check.True(tcpTransBase.receive(b, back, 1000))
        Check.Equal(0, back.fieldCount)
        a.Close()
        b.Close()
    End Sub

    <Fact>
    Public Sub receiveTimesOutAndRefusesNegativeLength()
        Dim a As TcpClient = Nothing, b As TcpClient = Nothing
        socketPair(a, b)
        Dim back As netTransData = Nothing
        Dim sw = Diagnostics.Stopwatch.StartNew()
        ' Nothing has been sent, so this receive can only end on its 300 ms limit; the 250 to 1500
        ' range leaves room for timer and scheduling slack.
        Check.False(tcpTransBase.receive(a, back, 300, False))
        Check.InRange(sw.ElapsedMilliseconds, 250L, 1500L)
        ' A full 16-character header whose value is -1.
        Dim frame = Text.Encoding.ASCII.GetBytes("              -1")
        b.GetStream().Write(frame, 0, frame.Length)
        Check.False(tcpTransBase.receive(a, back, 1000))
        ' The connection is closed: the peer reads the end of the stream.
        b.GetStream().ReadTimeout = 1000
        ' A Read that returns 0 bytes is the end of the stream, which shows the other side closed
        ' the connection.
        Check.Equal(0, b.GetStream().Read(frame, 0, 1))
        b.Close()
    End Sub

    ' A peer that stops or leaves partway through a message: receive gives up after holdTime.
    <Fact>
    Public Sub receiveGivesUpOnAPartialMessage()
        Dim a As TcpClient = Nothing, b As TcpClient = Nothing
        socketPair(a, b)
        Dim back As netTransData = Nothing
        ' The first part is only 4 of the 16 header characters and the peer stays connected. The
        ' second is a full header that promises 5 bytes, but only "ab" is sent before the peer
        ' closes.
        For Each part In {"   5", "               5ab"}
            Dim frame = Text.Encoding.ASCII.GetBytes(part)
            b.GetStream().Write(frame, 0, frame.Length)
            ' Only the second part is longer than 4 characters, so only the second case closes the
            ' peer.
            If part.Length > 4 Then b.Close()
            ' receive runs on a task so that a hang makes Wait fail after 3 s instead of blocking
            ' the test run.
            Dim r = Threading.Tasks.Task.Run(Function() tcpTransBase.receive(a, back, 500, False))
            Check.True(r.Wait(3000))
            Check.False(r.Result)
        Next
        a.Close()
    End Sub

    ' To a peer that reads nothing, a message larger than the socket buffers fails within about
    ' holdTime, however long the message.
    <Fact>
    Public Sub sendToAStalledPeerEndsWithinHoldTime()
        Dim a As TcpClient = Nothing, b As TcpClient = Nothing
        ' Buffers of 1 byte on both sides mean that almost none of the 20000-byte message fits
        ' before b, which never reads, stops taking data.
        socketPair(a, b, 1)
        Dim d As New netTransData
        d.insert(New String("x"c, 20000))
        Dim r = Threading.Tasks.Task.Run(Function() tcpTransBase.send(a, d, 500))
        Check.True(r.Wait(4000))
        Check.False(r.Result)
        a.Close()
        b.Close()
    End Sub

    ' A length header that is not a number, or is negative: the server closes that connection,
    ' frees its slot and serves on.
    <Fact>
    Public Sub serverDropsABadHeaderAndServesOn()
        Using s As New serverRun(Sub(ByRef h As tcpServer.talkHandle, first As Boolean) h.return(h.receiveData))
            ' Both headers are 16 characters long: one is not a number and one is negative.
            For Each head In {"             abc", "              -1"}
                Using c As New TcpClient("127.0.0.1", s.port)
                    Dim frame = Text.Encoding.ASCII.GetBytes(head)
                    c.GetStream().Write(frame, 0, frame.Length)
                    c.GetStream().ReadTimeout = 3000
                    ' Reading 0 bytes shows that the server closed this connection after the bad
                    ' header.
                    Check.Equal(0, c.GetStream().Read(frame, 0, 1))
                End Using
            Next
            Dim sw = Diagnostics.Stopwatch.StartNew()
            ' The server frees the slot on its own thread, so the count is polled for up to 3 s
            ' before it is checked.
            Do While s.server.connCount > 0 AndAlso sw.ElapsedMilliseconds < 3000
                Thread.Sleep(50)
            Loop
            Check.Equal(0, s.server.connCount)
            ' A normal talk on a new connection shows the server is still accepting after dropping
            ' both bad ones.
            Dim t As New tcpTalk
            t.holdTime = 3000
            t.sendData.insert("still")
            t.host = "127.0.0.1"
            t.port = s.port
            Check.True(t.talk())
            Check.Equal("still", t.receiveData.take(Of String)(0))
            t.resetConnection()
        End Using
    End Sub

    ' When accepting fails, no connection is counted, so stop returns.
    <Fact>
    Public Sub stopReturnsAfterAcceptFails()
        ' No handler is given because no message is ever sent to this server.
        Dim s As New serverRun(Nothing)
        ' Closing the listening socket under the running server makes its pending accept fail.
        s.server.tcpListener.Server.Close()
        ' The pause gives the server thread time to see the failed accept.
        Thread.Sleep(300)
        Check.Equal(0, s.server.connCount)
        ' Dispose runs on a task so that a stop that never returns fails the test after 3 s
        ' instead of hanging it.
        Check.True(Threading.Tasks.Task.Run(AddressOf s.Dispose).Wait(3000))
    End Sub

    ' L29
    <Fact>
    Public Sub httpHelpers()
        Using h As New httpRun
            Dim result As String = Nothing
            Check.True(readHttpWeb(h.url & "page", result))
            Check.Equal(httpRun.body, result)
            Dim response As HttpWebResponse = Nothing
            ' The scheme is added when the address lacks it.
            Dim bare = h.url.Substring(httpAddressHeader.Length) & "page"
            Check.True(requestHttpWeb(bare, response))
            Check.Equal(h.url & "page", bare)
            Check.Equal(HttpStatusCode.OK, response.StatusCode)
            response.Close()
            Check.False(checkHttpDeadlink(h.url & "page"))
            ' checkHttpDeadlink reports true both for a 404 page and for a port where nothing
            ' listens; freePort gives a port that was just released.
            Check.True(checkHttpDeadlink(h.url & "missing", checkTimes:=2))
            Check.True(checkHttpDeadlink("http://127.0.0.1:" & freePort() & "/", checkTimes:=2))
            Check.False(readHttpWeb(h.url & "missing", result, requestTimes:=1))
            ' A failed read leaves result as the empty string, not Nothing.
            Check.Equal("", result)
        End Using
        Dim cutResult As String = Nothing
        ' The server leaves before the last chunk of the body: a failure.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim cut = Threading.Tasks.Task.Run(Sub()
                                               Using c = l.AcceptTcpClient()
                                                   Dim buff(4095) As Byte, got = 0
                                                   ' The request is read until the blank line that ends
                                                   ' its headers, so the reply is sent only after the
                                                   ' whole request has arrived.
                                                   Do Until Text.Encoding.ASCII.GetString(buff, 0, got).Contains(vbCrLf & vbCrLf)
                                                       got += c.GetStream().Read(buff, got, buff.Length - got)
                                                   Loop
                                                   ' The reply sends one chunk, "abc", and no final
                                                   ' zero-length chunk before the connection closes, so
                                                   ' the body is never complete.
                                                   Dim r = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Transfer-Encoding: chunked" & vbCrLf & vbCrLf & "3" & vbCrLf & "abc" & vbCrLf)
                                                   c.GetStream().Write(r, 0, r.Length)
                                               End Using
                                           End Sub)
        Check.False(readHttpWeb("http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & "/", cutResult, requestTimes:=1))
        Check.Equal("", cutResult)
        l.Stop()
        ' Per these checks, an https address is accepted by default but refused when the second
        ' argument is False, and ftp is always refused.
        Check.True(availableHttpAddress("https://x"))
        Check.False(availableHttpAddress("https://x", False))
        Check.False(availableHttpAddress("ftp://x"))
        Dim enc = urlencode("a b&é")
        ' A space becomes +, & becomes %26, and é becomes its UTF-8 bytes C3 A9, written in
        ' lowercase hex.
        Check.Equal("a+b%26%c3%a9", enc)
        Check.Equal("a b&é", urldecode(enc))
    End Sub

    ' L30
    <Fact>
    Public Sub saveWebToMhtWritesThePage()
        Dim file = IO.Path.GetTempFileName()
        ' The file is first filled with 5000 x's; the later DoesNotContain check shows that the
        ' save replaces the content and does not append to it.
        IO.File.WriteAllText(file, New String("x"c, 5000))
        Try
            Using h As New httpRun
                Check.True(saveWebToMHT(h.url & "page", file))
                Check.False(saveWebToMHT(h.url & "missing", IO.Path.GetTempPath() & "none.mht"))
                ' The folder has a new random name, so it does not exist and the save must fail.
                Check.False(saveWebToMHT(h.url & "page", IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "x.mht")))
            End Using
            Dim saved = IO.File.ReadAllText(file)
            Check.Contains("multipart/related", saved)
            Check.DoesNotContain("xxx", saved)
            Dim b64 = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(httpRun.body))
            ' The body is looked for in base64 with line breaks removed, because the saved base64
            ' text may be split across lines.
            Check.Contains(b64, saved.Replace(vbCrLf, ""))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ' L31
    <Fact>
    Public Sub webBrowserDrawerSavesWithinWaitTime()
        ' A random file name in the temp folder keeps test runs from colliding.
        Dim file = IO.Path.GetTempPath() & Guid.NewGuid().ToString("N") & ".jpg"
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Try
            Using h As New httpRun
                ' The page is drawn at 200 by 150 with a 1500 wait; the 4000 ms bound checked
                ' below covers the whole save, including starting the browser.
                Call New webBrowserDrawer().save(h.url & "page", file, New Drawing.Size(200, 150), 1500)
            End Using
            Check.InRange(sw.ElapsedMilliseconds, 0L, 4000L)
            Check.True(IO.File.Exists(file))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
