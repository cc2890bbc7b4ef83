Imports std
Imports std.vector
Imports std.common
Imports std.errorHandle
Imports base
Imports System.Text
Imports System.IO
Imports System.Net.Sockets

Namespace tcpTransBase
    ''' <summary>
    ''' Frames a netTransData message as a 16-byte ASCII decimal length followed by the exported
    ''' field bytes, and reads it back in the same shape.
    ''' </summary>
    Public Module tcpTransBase
        ''' <summary>
        ''' Example: a 123-byte body is preceded by 13 spaces and then 123.
        ''' </summary>
        Public Const dataSizePrefixLength As Integer = 16
        Public Const defaultSleepTime As Integer = 100


        ''' <summary>
        ''' Left-pads with spaces to length and returns longer strings unchanged. Int32.TryParse on
        ''' the receiving side accepts the leading spaces.
        ''' </summary>
        Private Function fixLengthString(ByRef str As String, ByVal length As Integer) As String
            If str Is Nothing Then
                fixLengthString = Nothing
            ElseIf str.Length < length Then
                fixLengthString = New String(" "c, length - str.Length) + str
            Else
                fixLengthString = str
            End If
        End Function
         
        ''' <summary>
        ''' Retries a failed write until holdTime ms have passed since startTime. startTime is
        ''' shared by the head and body writes, so holdTime bounds the whole send.
        ''' </summary>
        Private Function writeStream(ByRef stream As NetworkStream, ByRef buff() As Byte, _
                                     ByVal size As Integer, _
                                     ByVal startTime As Long, ByVal holdTime As Long) As Boolean
            While True
                Try
                    stream.Write(buff, 0, size)
                    writeStream = True
                Catch ex As Exception
                    writeStream = False
                    If ticksToMilliseconds(Now.Ticks) - startTime < holdTime Then
                        'continue try
                        Continue While
                    Else
                        'time is out, return false
                        Exit While
                    End If
                End Try
                Exit While
            End While
        End Function

        ''' <summary>
        ''' Exports data from offset 0, then writes the head and the body. Returns False for Nothing
        ''' arguments, for a disconnected client, or when a write still fails once holdTime runs
        ''' out.
        ''' </summary>
        Public Function send(ByRef tcpClient As TcpClient, ByRef data As netTransData, ByVal holdTime As Long) As Boolean

            Dim outBuff() As Byte = Nothing
            Dim outSize As Integer
            Dim headBuff() As Byte = Nothing
            Dim stream As NetworkStream = Nothing
            Dim startTime As Long = ticksToMilliseconds(Now.Ticks)
            send = True
            If tcpClient Is Nothing Or data Is Nothing Then
                Return False
            Else
                If tcpClient.Client.Connected Then
                    '-----------------------------------------------
                    'connected
                    'get stream
                    stream = tcpClient.GetStream()
                    ' holdTime also becomes the socket timeout, so a single blocked Write throws
                    ' after that long and writeStream then decides whether to retry.
                    stream.ReadTimeout = holdTime
                    stream.WriteTimeout = holdTime

                    ' write head
                    data.export(outBuff, outSize)
                    headBuff = System.Text.Encoding.ASCII.GetBytes(fixLengthString(outSize.ToString(), dataSizePrefixLength))
                    If writeStream(stream, headBuff, dataSizePrefixLength, startTime, holdTime) Then
                        'write data
                        If writeStream(stream, outBuff, outSize, startTime, holdTime) Then
                            raiseError(displayMode.none, "tcpTransBase sent data with size = " + outSize.ToString() _
                                       + ", remote = " + tcpClient.Client.RemoteEndPoint.ToString(), _
                                       errorType.information)
                            Return True
                        Else
                            raiseError(displayMode.none, "failed to send data to " + Convert.ToString(tcpClient.Client.RemoteEndPoint), _
                                       errorType.warning)
                            Return False
                        End If
                    Else
                        'head write faild
                        raiseError(displayMode.none, "failed to send head information, skip send to " + _
                                   Convert.ToString(tcpClient.Client.RemoteEndPoint), _
                                   errorType.warning)
                        Return False
                    End If
                Else
                    ' not connected, return false
                    Return False
                End If
            End If

        End Function

        ''' <summary>
        ''' Fills buff(0) to buff(size - 1), always from offset 0, so the body read overwrites the
        ''' head. A failed Read is retried, keeping the bytes already counted, while time remains. A
        ''' Read returning 0 means the peer closed and gives False. With no buffer it allocates 64
        ''' MiB plus one byte.
        ''' </summary>
        Private Function readStream(ByRef stream As NetworkStream, ByRef buff() As Byte, _
                                    ByVal size As Integer, _
                                    ByVal startTime As Long, ByVal holdTime As Long) As Boolean
            Dim cnt As Integer
            If buff Is Nothing Then
                ReDim Preserve buff(1024 * 1024 * 64)
            Else
                'continue
            End If
            While True
                readStream = True
                Do While cnt < size
                    Try

                        Dim bytesRead As Integer = stream.Read(buff, cnt, size - cnt)
                        ' 0 means the peer has closed the connection
                        If bytesRead = 0 Then Return False
                        cnt += bytesRead
                    Catch ex As Exception
                        readStream = False
                        If ticksToMilliseconds(Now.Ticks) - startTime < holdTime Then
                            'try again
                            Continue While
                        Else
                            'time is out, stop try 
                            Exit While
                        End If
                    End Try
                Loop
                Return readStream
            End While

        End Function


        ''' <summary>
        ''' Reads one framed message into data, clearing or creating it first so it holds only this
        ''' message. data is ByRef, so a caller passing Nothing gets the new object.
        ''' </summary>
        Public Function receive(ByRef tcpClient As TcpClient, ByRef data As netTransData, ByVal holdTime As Long) As Boolean

            ' Sized to 64 MiB plus one byte; this length is also the largest body size the head
            ' may announce.
            Dim buff() As Byte
            Dim dataSize As Integer
            Dim stream As NetworkStream = Nothing
            Dim startTime As Long = ticksToMilliseconds(Now.Ticks)

            ' head is all digtal
            ReDim buff(1024 * 1024 * 64)
            If tcpClient Is Nothing Then
                Return False
            ElseIf tcpClient.Client.Connected Then
                'client is connected
                'get stream
                stream = tcpClient.GetStream()
                ' The same holdTime, counted from startTime, covers the wait for data, the head
                ' read and the body read together.
                stream.ReadTimeout = holdTime
                stream.WriteTimeout = holdTime
                ' prepare empty data
                If data Is Nothing Then
                    data = New netTransData()
                Else
                    data.clear()

                End If

                ' wait data available
                While Not stream.DataAvailable And _
                    ticksToMilliseconds(Now.Ticks) - startTime < holdTime
                    ' continue
                    sleep(defaultSleepTime)
                End While

                ' read the head -- get the data size
                If readStream(stream, buff, dataSizePrefixLength, startTime, holdTime) Then
                    ' The head is parsed as decimal, and TryParse allows the space padding. A
                    ' count that is not a number, is negative, or exceeds the buffer is refused
                    ' before any body byte is read; for example, 100000000 exceeds 67108865.
                    If Not Int32.TryParse(Encoding.ASCII.GetString(buff, 0, dataSizePrefixLength), dataSize) _
                        OrElse dataSize < 0 OrElse dataSize > buff.Length Then
                        raiseError(displayMode.none, "invalid head information, skip receive from " + tcpClient.Client.RemoteEndPoint.ToString(), _
                                   errorType.warning)
                        Return False
                    End If
                    ' we should protect the buff array, do not out of boundary
                    ' then read data 
                    If readStream(stream, buff, dataSize, startTime, holdTime) Then
                        ' The body sits at the start of buff, over the head, so import decodes
                        ' from offset 0.
                        data.import(buff, 0, dataSize)
                        raiseError(displayMode.none, "tcpTransBase received data with size = " + dataSize.ToString() _
                                      + ", remote = " + tcpClient.Client.RemoteEndPoint.ToString(), _
                                      errorType.information)
                        Return True
                    Else
                        raiseError(displayMode.none, "failed to receive data from " + Convert.ToString(tcpClient.Client.RemoteEndPoint), _
                                   errorType.warning)
                        Return False

                    End If
                Else
                    raiseError(displayMode.none, "failed to receive head information, skip receive from " + Convert.ToString(tcpClient.Client.RemoteEndPoint), _
                                   errorType.warning)
                    ' read head faild
                    Return False
                End If
            Else
                ' not connected, return false
                Return False
            End If

        End Function

    End Module
End Namespace
