Imports std
Imports std.vector
Imports std.common
Imports std.errorHandle
Imports base
Imports System.Threading
Imports tcpTransBase
Imports System.Net.Sockets
Imports System.Net


''' <summary>
''' Listens on one port and hands each accepted client to its own thread, which reads one message
''' and raises receive with a talkHandle for the reply.
''' </summary>
Public Class tcpServer
    Public Const defaultMaxConnCount As Integer = 1024
    Public Const defaultWaitTime As Integer = 100

    ''' <summary>
    ''' All times here are in milliseconds; holdTime bounds each receive and each send.
    ''' </summary>
    Public Const defaultHoldTime As Integer = 1000 * 60 '1 minute

    Friend _tcpListener As TcpListener

    Friend _connCount As Integer
    Friend _maxConnCount As Integer
    Friend _port As Integer
    ''' <summary>
    ''' Held around the pending check and the accept, so checking the connection limit and accepting
    ''' the client happen as one step.
    ''' </summary>
    Friend _mutex As New Mutex
    Friend _holdTime As Long

    ''' <summary>
    ''' Raised on the client's own thread after a message has been read into handle.receiveData.
    ''' </summary>
    Public Event receive(ByRef handle As talkHandle)

    ''' <summary>
    ''' Stops the listener, then spins until no handler is running before restoring the defaults;
    ''' the port is kept.
    ''' </summary>
    Public Sub reset()
        If _tcpListener IsNot Nothing Then
            _tcpListener.Stop()
            _tcpListener = Nothing
        End If
        Do Until _connCount <= 0
        Loop
        _maxConnCount = defaultMaxConnCount
        _holdTime = defaultHoldTime
    End Sub

    Public Sub New()
        reset()
    End Sub


    Public Property maxConnCount() As Integer
        Get
            Return _maxConnCount
        End Get
        Set(ByVal value As Integer)
            _maxConnCount = value
        End Set
    End Property

    Public ReadOnly Property connCount() As Integer
        Get
            Return _connCount
        End Get
    End Property

    Public ReadOnly Property tcpListener() As TcpListener
        Get
            Return _tcpListener
        End Get
    End Property


    Public Property port() As Integer
        Get
            Return _port
        End Get
        Set(ByVal value As Integer)
            If _tcpListener IsNot Nothing Then
                reset()
            End If
            _port = value
            ' Binds to the first address the host name resolves to, which may be IPv4 or IPv6; the
            ' address property reports the same one.
            _tcpListener = New TcpListener(Dns.GetHostEntry(Dns.GetHostName()).AddressList(0), _port)


        End Set
    End Property

    Public ReadOnly Property address() As String
        Get
            If _tcpListener IsNot Nothing Then
                Return Dns.GetHostEntry(Dns.GetHostName()).AddressList(0).ToString()
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property mutex() As Mutex
        Get
            Return _mutex
        End Get
    End Property


    ''' <summary>
    ''' Carries one client connection, the message read from it, and the server whose holdTime
    ''' applies to both reading and replying.
    ''' </summary>
    Class talkHandle
        Public receiveData As netTransData
        ' protect the talkHandle
        Friend caller As tcpServer
        Friend _client As TcpClient
        Friend _startTime As Long

        Friend Function __receive() As Boolean
            Return tcpTransBase.tcpTransBase.receive(_client, receiveData, caller.holdTime)
        End Function

        ''' <summary>
        ''' Sends data back on the same connection the request came in on.
        ''' </summary>
        Public Function [return](ByRef data As netTransData) As Boolean

            ' send data
            Return send(_client, data, caller.holdTime)

        End Function

        ''' <summary>
        ''' A client that is not connected is ignored, and the current one is kept.
        ''' </summary>
        Public Property client() As TcpClient
            Get
                Return _client
            End Get
            Set(ByVal value As TcpClient)
                ' should we check if connected?
                If value.Client.Connected Then
                    _client = value
                Else
                    'unchanged
                End If

            End Set
        End Property

        Private Sub clear()
            If _client IsNot Nothing Then
                _client.Close()
                _client = Nothing
            End If
        End Sub

        Private Sub reset()
            clear()
            receiveData = New netTransData

        End Sub

        Public Sub New()
            reset()
        End Sub

        Public Sub New(ByVal newClient As TcpClient)
            reset()
            client = newClient
        End Sub
    End Class

    ' this sub is running in new thread
    Friend tcpClient As TcpClient


    ''' <summary>
    ''' Runs on a new thread for each accepted client. _connCount counts only handlers inside the
    ''' receive event, so a client still waiting for its message does not count toward maxConnCount.
    ''' When no message arrives within holdTime, the client is closed without raising the event.
    ''' </summary>
    Friend Sub createHandle(ByVal client As Object)
        Dim handle As New talkHandle
        handle.client = CType(client, TcpClient)
        handle.caller = Me


        If handle.__receive() Then
            Interlocked.Increment(_connCount)
            RaiseEvent receive(handle)
            Interlocked.Decrement(_connCount)
            'detect if any error occours later
        Else
            CType(client, TcpClient).Close()
            handle = Nothing
        End If


    End Sub

   
    ''' <summary>
    ''' Polls every defaultWaitTime ms and accepts while fewer than maxConnCount handlers are
    ''' running; an over-limit connection stays pending for a later poll. The loop has no exit, so
    ''' with a listener this call blocks the calling thread. Without one it returns False at once.
    ''' </summary>
    Public Function start() As Boolean
        On Error Resume Next

        Dim thd As Thread = Nothing
        If _tcpListener IsNot Nothing Then
            _tcpListener.Start()

            While True
                If _tcpListener.Pending Then
                    If _mutex.WaitOne Then
                        If _tcpListener.Pending() And _connCount < _maxConnCount Then

                            thd = New Thread(AddressOf createHandle)
                            ' the client goes to its own thread; a failed accept starts none
                            thd.Start(_tcpListener.AcceptTcpClient)
                        Else
                            'abort
                        End If
                        _mutex.ReleaseMutex()
                    Else
                        'tcpListener busy
                        'ignore this time
                    End If
                Else
                    'no connection available
                    'do nothing
                End If
                sleep(defaultWaitTime)
            End While

            start = True
        Else
            start = False
        End If

    End Function

    Public Property holdTime() As Long
        Get
            Return _holdTime
        End Get
        Set(ByVal value As Long)
            _holdTime = value
        End Set
    End Property


    ''' <summary>
    ''' Setting port builds a new listener, resetting any existing one first.
    ''' </summary>
    Public Function start(ByVal newPort As Integer) As Boolean
        port = newPort
        Return start()
    End Function

End Class
