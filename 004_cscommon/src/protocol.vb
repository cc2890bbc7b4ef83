' Defines the line-based wire format shared by console and server, and the key encoding sent over
' it. pack appends one message to a netTransData: a header line "size N", then a command line,
' then N-1 "name value" property lines. depack reads one such message back from a running index,
' and handleevents loops depack over everything received and passes each command to a handler that
' rewrites cmd and props in place. It then packs the rewritten pairs into one reply and sends it
' once. Special keys travel as tagged strings built by packSpecialKey and parsed by
' depackSpecialKey, and IPAddress keys a remote end by address and port.
Imports System.Collections.Generic

Imports std
Imports nettalk
Imports base

Public Class port
    Public Const console As Integer = 32141
    Public Const server As Integer = 32142
End Class

Public Class protocol

    ''' <summary>
    ''' 下面的protocol中的常量分成三类，分别由一下三个前缀打头：
    ''' 1. 具有共同前缀c2s的命令 是 client请求server所做的动作
    ''' 2. 具有共同前缀s2c的命令 是 server请求client所做的动作
    ''' 3. 其它 general 前缀打头的跟具体命令无关
    ''' </summary>
    Public Const ok As String = "ok"
    Public Const fail As String = "fail"
    Public Const unknown As String = "unknown"
    ''' <summary>
    ''' Name of the header line that pack writes first and depack requires; its value counts the
    ''' command line plus every property line.
    ''' </summary>
    Public Const size As String = "size"

    ' ====================================================================================
    Public Class c2s
        '' the input command
        Public Const input As String = "input"
    End Class

    ' ====================================================================================
    Public Class s2c
        ''' <summary>
        ''' the output command.
        ''' inform the console to output some result here.
        ''' </summary>
        ''' <remarks></remarks>
        Public Const output As String = "output"

        Public Const setenv As String = "setenv"
        Public Const getenv As String = "getenv"
        Public Const getallenvs As String = "getallenvs"
        Public Const setallenvs As String = "setallenvs"
    End Class

    ' ====================================================================================
    Public Class propname
        '' used as the name of all property we want to transfer
        Public Const text As String = "text"

        '' it tell us what port the server is listening on.
        Public Const localport As String = "localport"

        '' the command structure is "fail" has a property
        '' called "errormsg", it is the detail error message
        Public Const errormsg As String = "errormsg"

        ' ====================================================================================
        '' used in get_env or set_env
        Public Const envname As String = "envname"
        Public Const envvalue As String = "envvalue"
    End Class

    ' ====================================================================================
    ' the prefix of general commands
    Public Const commandPrefix As String = "$"

    ''' <summary>
    ''' Joins with one space; a Nothing s2 concatenates as empty, so a bare command becomes for
    ''' example "output " with a trailing space.
    ''' </summary>
    Protected Friend Shared Function packline(ByRef s1 As String, ByRef s2 As String) As String
        assert(Not s1 Is Nothing, "s1 is nothing")
        Return s1 & " " & s2
    End Function

    Protected Friend Shared Function depackline(ByRef input As String, ByRef s1 As String, ByRef s2 As String) As Boolean
        ' Splits at the first space only, so a name must not contain spaces while a value may:
        ' "text hello world" gives s1 "text" and s2 "hello world". A line with no space yields s2
        ' Nothing, and the function always reports True.
        Dim index As Integer = input.IndexOf(" "c)
        If index = -1 Then
            s1 = input
            s2 = Nothing
        Else
            s1 = strleft(input, index)
            s2 = strmid(input, index + 1, -1)
        End If
        Return (True)
    End Function

    ' command is the command to execute, its prop list is props
    Public Shared Function pack(ByRef transdata As netTransData, _
                                         ByRef cmd As String, _
                                         ByRef props As vector(Of pair(Of String, String))) As Boolean
        assert(Not cmd Is Nothing, "cmd is nothing")

        ' A passed-in transdata is appended to, not replaced, which lets handleevents collect
        ' several replies in one object.
        If transdata Is Nothing Then transdata = New netTransData
        ' With no props the header is "size 1", covering the command line alone; otherwise the
        ' count is props.size() + 1, so one property gives "size 2".
        If props Is Nothing Then
            Dim ok As Boolean
            ok = transdata.insert(packline(size, "1"))
            assert(ok, "transdata.insert() returns fail.")

            ok = transdata.insert(packline(cmd, Nothing))
            assert(ok, "transdata.insert() returns fail.")
        Else
            Dim ok As Boolean
            ok = transdata.insert(packline(size, Convert.ToString(props.size() + 1)))
            assert(ok, "transdata.insert() returns fail.")

            ok = transdata.insert(packline(cmd, Nothing))
            assert(ok, "transdata.insert() returns fail.")

            For i As Integer = 0 To props.size() - 1
                ok = transdata.insert(packline(props.data(i).first, props.data(i).second))
                assert(ok, "transdata.insert() returns fail.")
            Next
        End If

        Return (True)
    End Function

    Protected Friend Shared Function getnextline(ByRef rawdata As netTransData, _
                                                    ByRef s1 As String, _
                                                    ByRef s2 As String, _
                                                    ByRef index As Integer) As Boolean
        ' An out-of-range index still advances by one before returning False, so a failed read
        ' moves the index further past the end.
        If index >= rawdata.fieldCount Or index < 0 Then
            index = index + 1
            Return (False)
        Else
            ' Each field of rawdata holds one line produced by packline.
            Dim inputline As String = rawdata.take(Of String)(index)
            Dim ok As Boolean = depackline(inputline, s1, s2)
            assert(ok, "server sends data with different protocol.")

            index = index + 1
            Return (True)
        End If
    End Function

    ''' <summary>
    ''' handle the incoming cmd from i
    ''' </summary>
    ''' <param name="transdata"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function depack(ByRef transdata As netTransData, ByRef index As Integer, _
                                         ByRef cmd As String, ByRef props As vector(Of pair(Of String, String))) As Boolean

        Dim s1 As String = Nothing
        Dim s2 As String = Nothing
        If getnextline(transdata, s1, s2, index) Then
            Dim size As Integer
            ' The first line of every message must be the size header; anything else fails the
            ' assert as a protocol mismatch.
            Dim ok As Boolean = strsame(s1, protocol.size, False)

            assert(ok, "server sends data with different protocol.")

            ' Convert.ToInt32 throws on a non-numeric size value, and a size of 0 or less fails
            ' the assert, since a message always carries at least its command line.
            size = Convert.ToInt32(s2)
            assert((size > 0), "server sends empty data series.")

            ' The text after the command line's space is read into s2 and discarded.
            ok = getnextline(transdata, cmd, s2, index)
            assert(ok, "no command received.")

            ' A caller's vector is cleared and reused, so props never carries properties over from
            ' the previous message.
            If props Is Nothing Then
                props = New vector(Of pair(Of String, String))
            Else
                props.clear()
            End If
            ' Reads size-1 property lines; for "size 3" the loop runs twice, leaving index just
            ' past the message so the next depack call starts on the following header.
            While (size > 1)
                size = size - 1
                ok = getnextline(transdata, s1, s2, index)
                assert(ok, "not enough properties as expected.")

                props.push_back(pair.make_pair(Of String, String)(s1, s2))
            End While

            Return True
        Else
            ' False here means no line remains at index, which is how handleevents knows every
            ' message has been consumed.
            Return (False)
        End If
    End Function

    ''' <summary>
    ''' get next transdata from rawdata, 
    ''' start at index, so rawdata and index are both ref
    ''' </summary>
    ''' <param name="rawdata">data to build transdata from</param>
    ''' <param name="cmd">output the cmd</param>
    ''' <param name="props">output the props</param>
    ''' <param name="index">indicate where to start, if success, there index will made point to truly after the data </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Shared Function getNextTransData(ByRef rawdata As netTransData, _
                                                ByRef cmd As String, ByRef props As vector(Of pair(Of String, String)), _
                                                ByRef index As Integer) As Boolean
        ' Only reorders the arguments for depack; the index it advances is shared across
        ' successive calls.
        Return depack(rawdata, index, cmd, props)
    End Function

    ''' <summary>
    ''' The handler receives cmd and props by reference, and whatever it leaves in them is packed as
    ''' the reply; its Boolean result only decides whether a warning is raised.
    ''' </summary>
    Public Delegate Function eventHandleFunction(ByRef cmd As String, _
                               ByRef props As vector(Of pair(Of String, String)), _
                               ByRef address As IPAddress, _
                               ByVal firstConnect As Boolean) As Boolean

    ''' <summary>
    ''' 只是把具体的处理函数封装了一层
    ''' 可以跟上一层的cm直接对话
    ''' </summary>
    ''' <param name="handle"></param>
    ''' <param name="dealfunc"></param>
    ''' <remarks></remarks>
    Public Shared Sub handleevents( _
            ByRef handle As tcpServer.talkHandle, _
            ByRef dealfunc As eventHandleFunction, _
            ByVal firstConnect As Boolean)

        Dim cmd As String = Nothing
        Dim outCmd As String = Nothing
        Dim props As vector(Of pair(Of String, String)) = Nothing

        ' Built once per call, so every message in this batch is handed the same remote address
        ' and port.
        Dim remoteAddressKey As New protocol.IPAddress( _
                                            handle.remoteAddress(), _
                                            handle.remotePort())

        Dim output As netTransData = Nothing

        Dim index As Integer = 0
        While (getNextTransData(handle.receiveData, cmd, props, index))

            ' applied the event handle function
            copy(outCmd, cmd)
            ' A failed handler still has its cmd and props packed below, so the remote side gets a
            ' reply for every message received.
            If Not dealfunc.Invoke(cmd, props, remoteAddressKey, firstConnect) Then
                _errorHandle.raiseError("cannot handle cmd from server, cmd = " & outCmd, errorHandle.errorType.warning, ChrW(0), False, 0)
            End If

            If Not pack(output, cmd, props) Then
                assert(False, "pack() returns fail.")
            End If
        End While

        ' output stays Nothing only when no complete message was parsed, because pack creates it
        ' on the first reply.
        If Not output Is Nothing Then
            If Not handle.[return](output) Then
                _errorHandle.raiseError("cannot reply data to server, data = " & output.display(), errorHandle.errorType.critical, ChrW(0), False, 0)
            End If
        Else
            _errorHandle.raiseError("no data to send ...", errorHandle.errorType.warning, ChrW(0), False, 0)
        End If
    End Sub

    ' all things related to specialKeys
    Public Shared Function isTerminateKey(ByRef e As System.Windows.Forms.KeyEventArgs) As Boolean
        ' Ctrl+Q counts even when Alt or Shift is also held. KeyCode, not KeyValue: Mono's KeyValue keeps the
        ' modifier bits.
        Return (e.Control AndAlso _
                    e.KeyCode = System.Windows.Forms.Keys.Q)
    End Function

    ''' <summary>
    ''' Ctrl+Q is the only key treated as special.
    ''' </summary>
    Public Shared Function isSpecialKey(ByRef e As System.Windows.Forms.KeyEventArgs) As Boolean
        Return (isTerminateKey(e))
    End Function

    Public Class specialKeys
        ''' <summary>
        ''' The prefix marks a line as an encoded key rather than ordinary input; the three tags
        ''' name the modifiers.
        ''' </summary>
        Public Const prefix As String = "___@$#_SPECIALKEY_#$@___"
        Public Const control As String = "^CTRL^"
        Public Const alt As String = "^ALT^"
        Public Const shift As String = "^SHIFT^"
    End Class

    ''' <summary>
    ''' The layout is the prefix, then modifier tags in the fixed order CTRL, ALT, SHIFT, then the
    ''' key character in brackets. Ctrl+Q (KeyCode 81) gives prefix &amp; "^CTRL^[Q]".
    ''' </summary>
    Public Shared Function packSpecialKey(ByRef e As System.Windows.Forms.KeyEventArgs) As String
        Dim s As String = specialKeys.prefix

        If e.Control Then
            s = s & specialKeys.control
        End If
        If e.Alt Then
            s = s & specialKeys.alt
        End If
        If e.Shift Then
            s = s & specialKeys.shift
        End If

        ' KeyCode carries no modifier bits, which are already written as tags, so only the key's
        ' own code becomes the bracketed character.
        s = s & "[" & Convert.ToChar(CInt(e.KeyCode)) & "]"

        Return (s)
    End Function

    Public Shared Function depackSpecialKey(ByVal input As String, ByRef e As System.Windows.Forms.KeyEventArgs) As Boolean
        On Error Resume Next
        ' e is reset first, so it is Nothing on every False return.
        e = Nothing

        kickNewlineChar(input)

        ' Only the leading prefix is checked here; the rest is scanned tag by tag below.
        If strsame(input, 0, specialKeys.prefix, 0, strlen(specialKeys.prefix), True) Then
            Dim keyOrd As Integer = 0
            Dim includeCtrl As Boolean = False
            Dim includeShift As Boolean = False
            Dim includeAlt As Boolean = False

            ' Tags may appear in any order and may repeat; each match moves i to the tag's last
            ' character so the loop's own step lands just after it.
            For i As Integer = strlen(specialKeys.prefix) To strlen(input) - 1
                If strsame(input, i, specialKeys.control, 0, strlen(specialKeys.control), True) Then
                    includeCtrl = True
                    i = i + strlen(specialKeys.control) - 1
                ElseIf strsame(input, i, specialKeys.shift, 0, strlen(specialKeys.shift), True) Then
                    includeShift = True
                    i = i + strlen(specialKeys.shift) - 1
                ElseIf strsame(input, i, specialKeys.alt, 0, strlen(specialKeys.alt), True) Then
                    includeAlt = True
                    i = i + strlen(specialKeys.alt) - 1
                ElseIf strmid(input, i, 1) = "[" Then
                    Dim closeIndex As Integer

                    closeIndex = input.IndexOf("]"c, i + 1)
                    ' Only a single character between brackets is accepted: in "[QQ]" the bracket
                    ' is skipped, the next Q matches no tag, and the function returns False.
                    If (closeIndex <> -1) AndAlso (closeIndex - i - 1 = 1) Then
                        keyOrd = Convert.ToInt32(strmid(input, i + 1, closeIndex - i - 1)(0))
                        i = closeIndex
                    End If
                Else
                    ' Any character that starts no tag and no bracket rejects the whole string.
                    Return (False)
                End If
            Next

            ' Key and modifier flags are OR-ed into one Keys value, so a string with no bracketed
            ' key yields KeyCode 0 carrying only its modifiers. Decoding prefix & "^CTRL^[Q]"
            ' gives Q with Control, which isTerminateKey accepts.
            e = New System.Windows.Forms.KeyEventArgs(CType(keyOrd Or _
                   (If(includeCtrl, System.Windows.Forms.Keys.Control, 0)) Or _
                   (If(includeShift, System.Windows.Forms.Keys.Shift, 0)) Or _
                   (If(includeAlt, System.Windows.Forms.Keys.Alt, 0)), System.Windows.Forms.Keys))

            Return (True)
        End If

        Return (False)
    End Function

    ''' <summary>
    ''' 服务端的地址是一个重要的唯一性的标识符，由它标识的类型
    ''' </summary>
    ''' <remarks></remarks>
    Public Class IPAddress
        Implements IComparable

        Protected Friend _address As String
        Protected Friend _port As Integer

        ''' <summary>
        ''' Orders by address first and by port only when addresses are equal, so the type can serve
        ''' as a sorted key.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim other As protocol.IPAddress = DirectCast(obj, IPAddress)
            Dim result As Integer

            result = _address.CompareTo(other._address)
            If (result <> 0) Then
                Return (result)
            End If

            Return (_port.CompareTo(other._port))
        End Function

        Public Sub New()
            _address = Nothing
            _port = 0
        End Sub

        Public Sub New(ByRef newAddress As String, ByVal newPort As Integer)
            ' Goes through the properties so the address setter's lowercasing applies here too.
            address = newAddress
            port = newPort
        End Sub

        Public Property address() As String
            Get
                Return (_address)
            End Get
            Set(ByVal value As String)
                ' Stored lowercased, so address comparisons ignore case: "Host" and "host" with
                ' the same port compare as 0.
                _address = value.ToLower()
            End Set
        End Property

        Public Property port() As Integer
            Get
                Return (_port)
            End Get
            Set(ByVal value As Integer)
                _port = value
            End Set
        End Property

        Public Overrides Function GetHashCode() As Integer
            ' Sums the address hash and the port, matching CompareTo's use of both fields.
            Return (_address.GetHashCode() + _port)
        End Function
    End Class
End Class
