' Runs a multi-connection TCP server that exchanges netTransData messages. Setting port builds a
' listener on all local addresses. start then blocks the calling thread, polling for queued
' connections and giving each accepted client its own thread running createHandle, until stop sets
' the shared stop flag. Each connection thread receives messages through a talkHandle and raises
' receiveEx and receive for each one, so handlers can reply with handle.return. The connection
' count is shared by these threads and changed only under _mutex: start raises it and
' talkHandle.reset lowers it.
Imports System.Net.Sockets
Imports System.Threading


'''''' <summary>
'''''' for tcp/ip
'''''' </summary>
Public Class tcpServer
    ''' <summary>
    ''' All times are in milliseconds. defaultWaitTime is 100 between polls, and defaultHoldTime is
    ''' 30000, passed as holdTime to each send and receive. defaultLiveTime is 1000 * 60 * 5 =
    ''' 300000, five minutes of idleness before a connection is dropped.
    ''' </summary>
    Public Const defaultMaxConnCount As Integer = 1024
    Public Const defaultWaitTime As Long = 100
    Public Const defaultHoldTime As Long = 30000
    Public Const defaultLiveTime As Long = 1000 * 60 * 5
    ''' <summary>
    ''' Idle limit read by each connection thread at every check, so a change also reaches open
    ''' connections.
    ''' </summary>
    Public livetime As Long

    ''' <summary>
    ''' Exposes the listener's protected Active property so that start can poll it.
    ''' </summary>
    Public Class tcpListener2 : Inherits TcpListener
        Public Sub New(ByVal localEP As System.Net.IPEndPoint)
            MyBase.New(localEP)
        End Sub

        Public Sub New(ByVal port As Integer)
            MyBase.New(Net.IPAddress.Any, port)
        End Sub

        Public Sub New(ByVal localaddr As System.Net.IPAddress, ByVal port As Integer)
            MyBase.New(localaddr, port)
        End Sub

        Public Function Active() As Boolean
            Return MyBase.Active
        End Function
    End Class

    ''' <summary>
    ''' Per-connection state handed to event handlers: the client socket, the last message received
    ''' and the owning server, whose holdTime and mutex it uses.
    ''' </summary>
    Public Class talkHandle
        Public receiveData As netTransData
        Protected Friend _caller As tcpServer
        Protected Friend _client As TcpClient
        Protected Friend _startTime As Long

        Public Function remoteAddress() As String
            Return remoteIPEndPoint.Address.ToString
        End Function

        Public Function remotePort() As Integer
            Return remoteIPEndPoint.Port
        End Function

        ''' <summary>
        ''' Needs a connected client; the other remote members all go through this cast.
        ''' </summary>
        Public Function remoteIPEndPoint() As System.Net.IPEndPoint
            Return CType(_client.Client.RemoteEndPoint, System.Net.IPEndPoint)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' receive a complete data
        ''' </summary>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Protected Friend Function __receive(Optional ByVal needOvertimeInfo As Boolean = True) As Boolean
            ' needOvertimeInfo is passed through unchanged; createHandle passes False.
            Return tcpTransBase.tcpTransBase.receive(_client, receiveData, _caller.holdTime, needOvertimeInfo)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' transfer data according to netTransData's lentgh  
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Function [return](ByRef data As netTransData) As Boolean
            Return tcpTransBase.tcpTransBase.send(_client, data, _caller.holdTime)
        End Function

        Public Property client() As TcpClient
            Get
                Return _client
            End Get
            Set(ByVal value As TcpClient)
                ' A client that is not connected is ignored, and the current one is kept.
                If value.Client.Connected Then _client = value
            End Set
        End Property

        Public ReadOnly Property caller() As tcpServer
            Get
                Return _caller
            End Get
        End Property

        ''' <summary>
        ''' Closes the socket, then lowers the owner's count under its mutex. A close error is
        ''' skipped, so the count still drops. Each reset after _caller is set lowers the count
        ''' once.
        ''' </summary>
        Public Sub reset()
            On Error Resume Next
            If Not _client Is Nothing Then
                _client.Client.Shutdown(SocketShutdown.Both)
                _client.Client.Close()
                _client.Close()
                _client = Nothing
            End If
            If Not _caller Is Nothing Then
                If _caller._mutex.WaitOne Then
                    _caller._connCount -= 1
                    _caller._mutex.ReleaseMutex()
                End If
            End If
            ' A fresh message buffer, so no fields carry over to the next use.
            receiveData = New netTransData
        End Sub

        Public Sub New()
            reset()
        End Sub

        ''' <summary>
        ''' Leaves _caller as Nothing, so resetting this handle changes no server's count.
        ''' </summary>
        Public Sub New(ByVal newClient As TcpClient)
            reset()
            _client = newClient
        End Sub
    End Class

    Protected Friend _tcpListener As tcpListener2
    Protected Friend _connCount, _maxConnCount, _port As Integer
    Protected Friend _mutex As Mutex

    ''' <summary>
    ''' Passed as the timeout of every send and receive on every connection.
    ''' </summary>
    Protected Friend _holdTime As Long
    ''' <summary>
    ''' Stop flag read by the accept loop and by every connection loop.
    ''' </summary>
    Protected Friend _extsignal As Boolean

    ''' <summary>
    ''' firstConnect is True only for the first message on a connection.
    ''' </summary>
    Public Delegate Sub receiveExEventHandler(ByRef handle As talkHandle, ByVal firstConnect As Boolean)
    Public Delegate Sub receiveEventHandler(ByRef handle As talkHandle)
    Public Event receiveEx As receiveExEventHandler
    Public Event receive As receiveEventHandler

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' terminate the target server
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub [stop]()
        On Error Resume Next
        ' The flag stays set until reset or a new port clears it.
        _extsignal = True
        If Not _tcpListener Is Nothing Then
            _tcpListener.Server.Shutdown(SocketShutdown.Both)
            _tcpListener.Server.Close()
            _tcpListener.Stop()
            _tcpListener = Nothing
        End If
        ' Blocks until every connection thread has reset its handle, checking every 100 ms.
        While _connCount > 0
            sleep(defaultWaitTime)
        End While
    End Sub

    ''' <summary>
    ''' Stops any running server first. The listener is not rebuilt, so port must be set again
    ''' before start can succeed. The port number itself is kept.
    ''' </summary>
    Public Sub reset()
        [stop]()
        _maxConnCount = defaultMaxConnCount
        _holdTime = defaultHoldTime
        livetime = defaultLiveTime
        _extsignal = False
    End Sub

    Public ReadOnly Property extSignal() As Boolean
        Get
            Return _extsignal
        End Get
    End Property

    Public Sub New()
        '''''' <summary>
        '''''' mutex for channels
        '''''' </summary>
        '''''' <remarks></remarks>
        _mutex = New Mutex
        reset()
    End Sub

    ''' <summary>
    ''' The limit is checked only when accepting, so lowering it closes no open connection.
    ''' </summary>
    Public Property maxConnCount() As Integer
        Get
            Return _maxConnCount
        End Get
        Set(ByVal value As Integer)
            _maxConnCount = value
        End Set
    End Property

    ''' <summary>
    ''' Read without the mutex, so the value is only a snapshot.
    ''' </summary>
    Public ReadOnly Property connCount() As Integer
        Get
            Return _connCount
        End Get
    End Property

    Public ReadOnly Property tcpListener() As tcpListener2
        Get
            Return _tcpListener
        End Get
    End Property

    Public Property port() As Integer
        Get
            Return _port
        End Get
        Set(ByVal value As Integer)
            ' Changing the port while a listener exists stops the server and waits for its
            ' connections first; holdTime, maxConnCount and livetime are kept. The new listener
            ' binds every local address and does not listen until start.
            If Not _tcpListener Is Nothing Then
                [stop]()
                _extsignal = False
            End If
            _port = value
            _tcpListener = New tcpListener2(Net.IPAddress.Any, _port)
        End Set
    End Property

    Public ReadOnly Property address() As String
        Get
            If Not _tcpListener Is Nothing Then
                ' A listener built by port always binds IPAddress.Any, so its text is reported.
                Return Net.IPAddress.Any.ToString
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property mutex() As Mutex
        Get
            Return _mutex
        End Get
    End Property

    ''' <summary>
    ''' Thread body for one connection. The idle timer restarts on each message. The loop ends on
    ''' the stop signal, after livetime ms without a message, or once the connection is closed
    ''' (receive closes it on a bad length header), and then reset frees the slot.
    ''' </summary>
    Protected Friend Sub createHandle(ByVal acceptedClient As Object)
        ' Arrives as Object because the thread is started with a parameter.
        Dim client As TcpClient = CType(acceptedClient, TcpClient)
        Dim idleSince As Long = ticksToMilliseconds(Now.Ticks)
        Dim firstconnect As Boolean = True
        ' The handle is built with no caller, so its constructor's reset changes no count. The
        ' reset at the end is the one that lowers it.
        Dim handle As New talkHandle
        handle._client = client
        handle._caller = Me
        While Not _extsignal
            ' Events run on this connection's thread, receiveEx before receive.
            If handle.__receive(False) Then
                idleSince = ticksToMilliseconds(Now.Ticks)
                RaiseEvent receiveEx(handle, firstconnect)
                RaiseEvent receive(handle)
                firstconnect = False
            Else
                sleep(defaultWaitTime)
                If Not handle._client.Client.Connected OrElse ticksToMilliseconds(Now.Ticks) - idleSince > livetime Then Exit While
            End If
        End While
        handle.reset()
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' after starting-up, wait for accept new connection and create new thread for new connection
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Function start() As Boolean
        ' Start errors are skipped. A failed bind leaves the listener inactive, and start returns
        ' False.
        On Error Resume Next
        Dim thr As Threading.Thread = Nothing
        If Not _tcpListener Is Nothing Then
            _tcpListener.Start()
            If _tcpListener.Active Then
                While Not _extsignal AndAlso _tcpListener.Active
                    If _tcpListener.Pending Then
                        If _mutex.WaitOne Then
                            ' Pending is checked again under the mutex, and connCount rises, once
                            ' the thread has started, while the mutex is still held. The new
                            ' thread's reset needs the same mutex, so its decrement cannot come
                            ' before this increment. At the limit the connection stays queued
                            ' until a slot frees.
                            If _tcpListener.Pending And _connCount < _maxConnCount Then
                                thr = New Threading.Thread(AddressOf createHandle)
                                ' The client is accepted on this thread, under the mutex, before
                                ' the new thread takes it over.
                                thr.Start(_tcpListener.AcceptTcpClient)
                                If thr.IsAlive Then _connCount += 1
                            End If
                            _mutex.ReleaseMutex()
                        End If
                    End If
                    ' The loop sleeps after each pass, so at most one connection is accepted per
                    ' 100 ms, about ten a second.
                    sleep(defaultWaitTime)
                End While
                _tcpListener.Stop()
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Read by each handle on every send and receive, so a change also applies to open connections.
    ''' </summary>
    Public Property holdTime() As Long
        Get
            Return _holdTime
        End Get
        Set(ByVal value As Long)
            _holdTime = value
        End Set
    End Property

    Public Function start(ByVal newPort As Integer) As Boolean
        ' Setting port stops any running server and builds a new listener. This call then blocks
        ' like start.
        port = newPort
        Return [start]()
    End Function
End Class
