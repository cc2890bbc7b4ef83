Option Explicit On 
Option Strict On
Imports System.Net.Sockets

Namespace tcpTransBase
Public Module tcpTransBase

''' <summary>
''' Every message begins with this many ASCII characters holding its payload length in decimal, and
''' both send and receive depend on the same value.
''' </summary>
Public Const dataSizePrefixLength As Int32 = 16
''' <summary>
''' Polling interval in milliseconds, used between retries and between availability checks.
''' </summary>
Public Const defaultSleepTime As Int32 = 100

''' <summary>
''' Pads on the left with spaces up to length, so "1234" with length 16 becomes 12 spaces then
''' "1234". Longer strings come back unchanged and Nothing stays Nothing. An Int32 prints in at most
''' 11 characters, so the length prefix always fills exactly 16.
''' </summary>
Private Function fixLengthString(ByRef str As String, ByVal length As Int32) As String
    If str Is Nothing Then
        fixLengthString = Nothing
    ElseIf str.Length < length Then
        fixLengthString = New String(" "c, length - str.Length) & str
    Else
        fixLengthString = str
    End If
End Function

''' <summary>
''' Writes the first size bytes of buff, retrying the whole write from byte 0 after a pause while
''' the time budget shared with the caller (startTime plus holdTime, in milliseconds) is not used
''' up.
''' </summary>
Private Function writeStream(ByRef stream As NetworkStream, ByRef buff() As Byte, ByVal size As Int32, _
     ByVal startTime As Int64, ByVal holdTime As Int64) As Boolean
    Dim sendSuccess As Boolean

    ' A missing or too short buffer fails without touching the stream, and an empty payload
    ' succeeds without writing.
    If buff Is Nothing OrElse buff.Length < size Then
        Return False
    End If
    If size = 0 Then Return True
    ' The write may take what is left of holdTime, so a write that times out (part of it may have
    ' gone out) has used up the time and is not sent again.
    stream.WriteTimeout = CInt(Math.Max(1L, holdTime - (ticksToMilliseconds(Now.Ticks) - startTime)))
    Do
        Try
            stream.Write(buff, 0, size)
            sendSuccess = True
        Catch ex As Exception
            sendSuccess = False
            If ticksToMilliseconds(Now.Ticks) - startTime < holdTime Then
                sleep(defaultSleepTime)
            Else
                Exit Do
            End If
        End Try
    Loop While Not sendSuccess

    Return sendSuccess
End Function

''' <summary>
''' Sends one framed message: the 16-character length prefix, then the payload exported from data.
''' Both writes share one startTime, so holdTime bounds the whole send rather than each part. It
''' returns False, reporting silently through _errorHandle, when the client is absent or not
''' connected, or when a write fails.
''' </summary>
Public Function send(ByRef tcpClient As TcpClient, ByRef data As netTransData, ByVal holdTime As Int64) As Boolean
    send = True
    Dim dataBuffLen As Int32
    Dim startTime As Int64
    Dim stream As NetworkStream = Nothing
    startTime = ticksToMilliseconds(Now.Ticks)
    Dim sentDataSizePrefixBuffer() As Byte = Nothing
    Dim sendDataBuffer() As Byte = Nothing

    If tcpClient Is Nothing Or data Is Nothing Then Return False
    If tcpClient.Client.Connected Then
        stream = tcpClient.GetStream
        stream.ReadTimeout = CInt(holdTime)
        stream.WriteTimeout = CInt(holdTime)
        ' The code relies on export filling sendDataBuffer and dataBuffLen, and dataBuffLen both
        ' goes into the prefix and limits the payload write.
        data.export(sendDataBuffer, dataBuffLen)
        sentDataSizePrefixBuffer = System.Text.Encoding.ASCII.GetBytes(fixLengthString(dataBuffLen.ToString, dataSizePrefixLength))
        If writeStream(stream, sentDataSizePrefixBuffer, dataSizePrefixLength, startTime, holdTime) Then
            ' The payload is written only after the prefix succeeded, so the peer never gets
            ' payload bytes without their length in front.
            If Not writeStream(stream, sendDataBuffer, dataBuffLen, startTime, holdTime) Then
                _errorHandle.raiseError(errorHandle.displayMode.silent, "failed to send data to " & Convert.ToString(tcpClient.Client.RemoteEndPoint), errorHandle.errorType.general, ControlChars.NullChar, False, 0)
                Return False
            End If
        Else
            _errorHandle.raiseError(errorHandle.displayMode.silent, "failed to send head information, skip send to " & Convert.ToString(tcpClient.Client.RemoteEndPoint), errorHandle.errorType.general, ControlChars.NullChar, False, 0)
            Return False
        End If
    Else
        _errorHandle.raiseError(errorHandle.displayMode.silent, "client is not connected to " & Convert.ToString(tcpClient.Client.RemoteEndPoint), errorHandle.errorType.general, ControlChars.NullChar, False, 0)
        Return False
    End If

    Return True
End Function

''' <summary>
''' Reads exactly size bytes into buff, allocating it when Nothing and growing it as needed, and
''' polls DataAvailable every 100 ms until the shared time budget ends.
''' </summary>
Private Function readStream(ByRef stream As NetworkStream, ByRef buff() As Byte, ByVal size As Int32, _
     ByVal startTime As Int64, ByVal holdTime As Int64) As Boolean
    Dim bytesOffset, bytesRead As Int32
    Dim receiveSuccess As Boolean

    If buff Is Nothing Then
        ReDim buff(Math.Min(size, dataSizePrefixLength))
    End If

    If size = 0 Then Return True
    stream.ReadTimeout = CInt(size * defaultSleepTime / defaultSleepTime)
retryRead:
    receiveSuccess = True
    ' bytesOffset survives the jump back to retryRead, so a retried read continues after the bytes
    ' already received.
    Do While bytesOffset < size
        If stream.DataAvailable Then
            If bytesOffset >= buff.Length Then
                ' Each growth doubles the buffer but never goes past size. Reading 100 bytes into
                ' the 17-byte buffer left from the prefix grows it to 34, then 68, then 100 as
                ' each part fills.
                ReDim Preserve buff(CInt(Math.Min(CLng(size), Math.Max(2L * buff.Length, CLng(dataSizePrefixLength)))) - 1)
            End If
            Try
                ' A read never asks for more than size bytes, even when buff is larger, so bytes
                ' of the next message stay in the stream.
                bytesRead = stream.Read(buff, bytesOffset, Math.Min(size, buff.Length) - bytesOffset)
                bytesOffset += bytesRead
            Catch ex As Exception
                receiveSuccess = False
                ' A failed read is retried at once while time remains, and once time is up the
                ' loop ends and False is returned.
                If ticksToMilliseconds(Now.Ticks) - startTime < holdTime Then
                    GoTo retryRead
                End If
                Exit Do
            End Try
        Else
            If ticksToMilliseconds(Now.Ticks) - startTime >= holdTime Then Return False
            sleep(defaultSleepTime)
        End If
    Loop
    Return receiveSuccess
End Function

''' <summary>
''' Receives one framed message into data, creating or clearing it first so a failed call does not
''' leave an earlier message in it. It waits for the first bytes, reads the 16-character prefix,
''' parses the length, then reads that many payload bytes, all within holdTime counted from entry.
''' needOvertimeInfo only controls whether a plain timeout is reported.
''' </summary>
Public Function receive(ByRef tcpClient As TcpClient, ByRef data As netTransData, ByVal holdTime As Int64, Optional ByVal needOvertimeInfo As Boolean = True) As Boolean
    receive = True
    Dim dataBuffLen As Int32
    Dim startTime As Int64
    Dim stream As NetworkStream = Nothing
    startTime = ticksToMilliseconds(Now.Ticks)
    Dim receiveDataBuffer() As Byte = Nothing

    If tcpClient Is Nothing Then
        Return False
    ElseIf tcpClient.Client.Connected Then
        stream = tcpClient.GetStream
        stream.ReadTimeout = CInt(holdTime)
        stream.WriteTimeout = CInt(holdTime)
        If data Is Nothing Then
            data = New netTransData
        Else
            data.clear()
        End If
        ' Polls every 100 ms until bytes arrive or holdTime passes.
        Do While Not stream.DataAvailable And ticksToMilliseconds(Now.Ticks) - startTime < holdTime
            sleep(defaultSleepTime)
        Loop
        If ticksToMilliseconds(Now.Ticks) - startTime < holdTime Then
            If readStream(stream, receiveDataBuffer, dataSizePrefixLength, startTime, holdTime) Then
                ' TryParse with the default integer style accepts the spaces that pad the prefix.
                ' A prefix that does not parse, or is negative, gives no length to read by, so the
                ' connection is closed.
                If Not Int32.TryParse(System.Text.Encoding.ASCII.GetString(receiveDataBuffer, 0, dataSizePrefixLength), dataBuffLen) _
                    OrElse dataBuffLen < 0 Then
                    tcpClient.Close()
                    Return False
                End If
                ' The prefix buffer is reused and grown for the payload, and a zero length
                ' succeeds at once and passes an empty range to import.
                If readStream(stream, receiveDataBuffer, dataBuffLen, startTime, holdTime) Then
                    data.import(receiveDataBuffer, 0, dataBuffLen)
                    Return True
                Else
                    _errorHandle.raiseError(errorHandle.displayMode.silent, "failed to receive data from " & Convert.ToString(tcpClient.Client.RemoteEndPoint), errorHandle.errorType.general, ControlChars.NullChar, False, 0)
                    Return False
                End If
            Else
                _errorHandle.raiseError(errorHandle.displayMode.silent, "failed to receive head information, skip receive from " & Convert.ToString(tcpClient.Client.RemoteEndPoint), errorHandle.errorType.general, ControlChars.NullChar, False, 0)
                Return False
            End If
        Else
            If needOvertimeInfo Then
                _errorHandle.raiseError(errorHandle.displayMode.silent, "receiving timeout, skip receive from " & tcpClient.Client.RemoteEndPoint.ToString, errorHandle.errorType.general, ControlChars.NullChar, False, 0)
            End If
            Return False
        End If
    End If

    ' Reached only when the client is not connected, since every connected path returns earlier.
    _errorHandle.raiseError(errorHandle.displayMode.silent, "client is not connected to " & Convert.ToString(tcpClient.Client.RemoteEndPoint), errorHandle.errorType.general, ControlChars.NullChar, False, 0)
    Return False
End Function

End Module
End Namespace
