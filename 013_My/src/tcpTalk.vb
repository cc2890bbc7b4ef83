Imports System.Net
Imports System.Net.Sockets
Imports tcpTransBase

''' <summary>
''' A TCP client that keeps one TcpClient between calls. It reconnects only when the endpoint
''' changes, the socket drops or the connection outlives livetime, and talk sends _data and then
''' fills _receive with the reply.
''' </summary>
Public Class tcpTalk

Public Const defaultHoldTime As Int64 = 30000
Public Const defaultWaitTime As Int64 = 100
Protected Friend _host As String
Protected Friend _port As Int32
Protected Friend _holdTime As Int64
Protected Friend _data As netTransData
Protected Friend _tcpClient As TcpClient
Protected Friend _startTime As Int64
Protected Friend _receive As netTransData

Protected Friend _localaddress As String
Public Function localaddress() As String
    Return _localaddress
End Function

Public Function tcpClient() As System.Net.Sockets.TcpClient
    Return _tcpClient
End Function

Public Property host() As String
    Get
        Return _host
    End Get
    Set(ByVal value As String)
        ' Changing host drops the current socket, so the next send connects to the new endpoint.
        ' Setting the same value keeps the connection.
        If _host <> value Then
            _host = value
            resetConnection()
        End If
    End Set
End Property

Public Property port() As Int32
    Get
        Return _port
    End Get
    Set(ByVal value As Int32)
        If _port <> value Then
            _port = value
            resetConnection()
        End If
    End Set
End Property

Public Property holdTime() As Int64
    Get
        Return _holdTime
    End Get
    Set(ByVal value As Int64)
        _holdTime = value
    End Set
End Property

Public Property sendData() As netTransData
    Get
        Return _data
    End Get
    Set(ByVal value As netTransData)
        ' _data itself is never replaced: the value is handed to its clone, and assigning _data to
        ' itself is skipped.
        If Not Object.ReferenceEquals(value, _data) Then
            _data.clone(value)
        End If
    End Set
End Property

Public ReadOnly Property startTime() As Int64
    Get
        Return _startTime
    End Get
End Property

Public ReadOnly Property receiveData() As netTransData
    Get
        ' Each read returns a new netTransData filled through clone from _receive, not _receive
        ' itself.
        receiveData = New netTransData
        receiveData.clone(_receive)
    End Get
End Property

Public Function send(Of valueT As IConvertible)(ByRef host As String, ByVal port As Int32, ByRef value As valueT) As Boolean
    If _data Is Nothing Then
        _data = New netTransData
    Else
        ' Reuses the one _data object, emptied before the single value is inserted.
        _data.clear()
    End If
    _data.insert(value)
    Return send(host, port, _data)
End Function

Public Function send(ByRef host As String, ByVal port As Int32, ByRef data As netTransData) As Boolean
    Me.host = host
    Me.port = port
    sendData = data

    Return send()
End Function

Public Function send() As Boolean
    ' With On Error Resume Next, a failed Connect falls through to the Connected check, which then
    ' returns False.
    On Error Resume Next
    ' Reconnects when the socket is closed, or when more than livetime ms have passed since the
    ' last send started. For example, with livetime 300000, a send 301000 ms after the previous
    ' one opens a new connection.
    If _tcpClient Is Nothing OrElse Not _tcpClient.Client.Connected OrElse ticksToMilliseconds(Now.Ticks) - _startTime > livetime Then
        resetConnection()
        _tcpClient.Connect(_host, _port)
        If Not _tcpClient.Client.Connected Then Return False
    End If

    ' _startTime marks this send, and talk also measures its wait for the reply from it.
    _startTime = ticksToMilliseconds(Now.Ticks)
    Do While Not _tcpClient.Client.Connected AndAlso ticksToMilliseconds(Now.Ticks) - _startTime < _holdTime
        sleep(defaultSleepTime)
    Loop

    _localaddress = CType(_tcpClient.Client.LocalEndPoint, IPEndPoint).Address.ToString
    Return _tcpClient.Client.Connected AndAlso tcpTransBase.send(_tcpClient, _data, _holdTime)
End Function

''' <summary>call send and construct receive</summary>
Public Function talk() As Boolean
    talk = True

    If send() Then
        _receive.clear()
        ' Polls until bytes arrive or holdTime ms from the send start are used up. After that,
        ' receive reads with the same holdTime.
        Do While ticksToMilliseconds(Now.Ticks) - _startTime < _holdTime And _tcpClient.Client.Available <= 0
            sleep(defaultSleepTime)
        Loop
        If tcpTransBase.receive(_tcpClient, _receive, _holdTime) Then
            talk = True
        Else
            Return False
        End If
    Else
        Return False
    End If
End Function

Public Sub resetConnection()
    On Error Resume Next
    If Not _tcpClient Is Nothing Then
        _tcpClient.Client.Shutdown(SocketShutdown.Both)
        _tcpClient.Client.Close()
        _tcpClient.Close()
    End If
    ' A fresh TcpClient is always left here, so send can call Connect on it directly.
    _tcpClient = New TcpClient
End Sub

Public Sub reset()
    _host = Nothing
    _port = 0
    _holdTime = defaultHoldTime
    If Not _data Is Nothing Then
        _data.clear()
    Else
        _data = New netTransData
    End If
    resetConnection()
    _startTime = 0
    If Not _receive Is Nothing Then
        _receive.clear()
    Else
        _receive = New netTransData
    End If
End Sub

Sub New()
    MyBase.New()
    reset()
End Sub

''' <summary>
''' 5 * 60 * 1000 = 300000 ms.
''' </summary>
Public livetime As Int64 = 5 * 60 * 1000
End Class
