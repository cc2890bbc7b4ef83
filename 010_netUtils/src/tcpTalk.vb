Imports std
Imports std.vector
Imports std.common
Imports std.errorHandle
Imports base
Imports tcpTransBase
Imports System.Net.Sockets
Imports System.Threading


Public Class tcpTalk
    ' sending contain two part
    'connection -> data transfare

    ' this class contain connection and data, simply syn style
    ' sending data means waiting for finish 
    Public Const defaultHoldTime As Integer = 1000 * 60
    Public Const defaultWaitTime As Integer = 100

    ' information
    Friend _host As String
    Friend _port As Integer
    Friend _holdTime As Long

    ' send information
    Friend _data As netTransData
    Friend _tcpClient As TcpClient
    Friend _thread As Thread
    Friend _startTime As Long

    ' receive information
    Friend _receive As netTransData

    Public Property host() As String
        Get
            Return _host
        End Get
        Set(ByVal value As String)
            _host = value
        End Set
    End Property

    Public Property port() As Integer
        Get
            Return _port
        End Get
        Set(ByVal value As Integer)
            _port = value
        End Set
    End Property


    Public Property holdTime() As Long
        Get
            Return _holdTime
        End Get
        Set(ByVal value As Long)
            _holdTime = value
        End Set
    End Property


    Public Property sendData() As netTransData
        Get
            Return _data
        End Get
        Set(ByVal value As netTransData)
            _data.clone(value)

        End Set
    End Property

    Public ReadOnly Property startTime() As Long
        Get
            Return _startTime
        End Get
    End Property

    Public ReadOnly Property receiveData() As netTransData
        Get
            receiveData = New netTransData()
            receiveData.clone(_receive)
        End Get
    End Property
    ' one a time

    
    Public Function send(Of valueT As System.IConvertible)(ByRef host As String, ByVal port As Integer, _
                                        ByRef value As valueT) As Boolean
        Me._host = host
        Me._port = port
        Me._data = New netTransData
        Me._data.insert(Of valueT)(value)
        Return send()
    End Function

    Public Function send(ByRef host As String, ByVal port As Integer, ByRef data As netTransData) As Boolean
        Me._host = host
        Me._port = port
        Me._data = data
        Return send()
    End Function


    Public Function send() As Boolean
        send = True
        resetConnection()
        ' try connection
        Try
            _tcpClient.Connect(_host, _port)
        Catch ex As Exception
            ' a refused or failed connect will not come later
            Return False
        End Try

        _startTime = ticksToMilliseconds(Now.Ticks)

        ' just waiting for connected, and ready to send data
        'while tcpTransBase.send() will  return true or false , to tell if we have finished job

        While Not _tcpClient.Client.Connected And _
            ticksToMilliseconds(Now.Ticks) - _startTime < _holdTime
            'wait for connect or break while overtime

            sleep(defaultWaitTime)
            ' checking busy...

        End While
        If _tcpClient.Client.Connected And tcpTransBase.tcpTransBase.send(_tcpClient, _data, _holdTime) Then
            send = True
        Else
            send = False
        End If
        ' after send, server will auto make it ready to receive data

    End Function


    Public Function talk() As Boolean
        talk = True
        If send() Then

            _receive.clear()
            While ticksToMilliseconds(Now.Ticks) - _startTime < _holdTime And _tcpClient.Client.Available <= 0
                ' wait for server to send out data at least one field
                sleep(defaultWaitTime)
            End While

            If tcpTransBase.tcpTransBase.receive(_tcpClient, _receive, _holdTime) Then
                talk = True
            Else
                talk = False
            End If

            ' receive data from server
        Else
            ' send faild
            talk = False
        End If

    End Function

    Public Sub resetConnection()
        If _tcpClient IsNot Nothing Then
            _tcpClient.Close()
        End If
        _tcpClient = New TcpClient
    End Sub

    Public Sub reset()
        _host = Nothing
        _port = 0
        _holdTime = defaultHoldTime
        If _data IsNot Nothing Then
            _data.clear()
        Else
            _data = New netTransData
        End If
        resetConnection()
        If _thread IsNot Nothing Then
            _thread.Abort()
            _thread = Nothing
        End If
        _startTime = 0

        If _receive IsNot Nothing Then
            _receive.clear()
        Else
            _receive = New netTransData
        End If

    End Sub


    Public Sub New()
        reset()
    End Sub

End Class
