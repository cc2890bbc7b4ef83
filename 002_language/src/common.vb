' Shared helpers for the rest of the program: cached text encodings and a CRLF newline, constant
' sets of limits, brackets, digits and whitespace, transfer status codes, and one large module of
' string, stream, hashing and copy utilities. Most string helpers measure through strlen and
' isemptystring, so Nothing and "" both count as length 0. strleft, strright and strmid clamp
' out-of-range lengths and starts instead of throwing. The kick* helpers, fixFileName and the
' transform* subs rewrite their ByRef string argument in place. Every signing function derives an
' Int32 from the value's GetHashCode.
Imports System.Security.Cryptography

Namespace encoding
    ''' <summary>
    ''' Each accessor fills its private field on the first call and returns that same Encoding
    ''' object on every later call.
    ''' </summary>
    Public Module encoding
        Private _unicode As System.Text.Encoding = Nothing
        Private _utf8 As System.Text.Encoding = Nothing
        Private _utf7 As System.Text.Encoding = Nothing
        Private _beunicode As System.Text.Encoding = Nothing
        Private _ascii As System.Text.Encoding = Nothing

        Public Function ascii() As System.Text.Encoding
            If (_ascii Is Nothing) Then
                _ascii = System.Text.Encoding.ASCII
            End If
            Return _ascii
        End Function

        Public Function unicode() As System.Text.Encoding
            If (_unicode Is Nothing) Then
                _unicode = System.Text.Encoding.Unicode
            End If

            Return _unicode
        End Function

        Public Function beunicode() As System.Text.Encoding
            If (_beunicode Is Nothing) Then
                _beunicode = System.Text.Encoding.BigEndianUnicode
            End If
            Return _beunicode
        End Function


        Public Function utf8() As System.Text.Encoding
            If (_utf8 Is Nothing) Then
                _utf8 = System.Text.Encoding.UTF8
            End If

            Return _utf8
        End Function

        Public Function utf7() As System.Text.Encoding
            If (_utf7 Is Nothing) Then
                _utf7 = System.Text.Encoding.UTF7
            End If

            Return _utf7
        End Function
    End Module
End Namespace

Namespace encoding.name
    Public Module name
        ''' <summary>
        ''' These are encoding names in the form System.Text.Encoding.GetEncoding accepts; "utf-16"
        ''' there means little-endian UTF-16, the same as encoding.unicode().
        ''' </summary>
        Public Const gb2312 As String = "gb2312"
        Public Const unicode As String = "utf-16"
        Public Const utf8 As String = "utf-8"
        Public Const utf7 As String = "utf-7"
        Public Const utf32 As String = "utf-32"

    End Module
End Namespace


Namespace newline
    Public Module newline
        ''' <summary>
        ''' The newline is cached as UTF-16 bytes, so vbCrLf becomes the four bytes 13, 0, 10, 0
        ''' held in a bytes object.
        ''' </summary>
        Private _unicode As bytes = Nothing
        Private _incode As String = Nothing
        Private _sql As String = Nothing

        Public Function incode() As String
            If (_incode Is Nothing) Then
                _incode = vbCrLf
            End If
            Return _incode
        End Function

        Public Function unicode() As bytes
            If (_unicode Is Nothing) Then
                _unicode = New bytes(System.Text.Encoding.Unicode.GetBytes(incode()))
            End If
            Return _unicode
        End Function

        Public Function sql() As String
            If (_sql Is Nothing) Then
                ' This is the SQL expression for CR followed by LF, for building newline text
                ' inside a query string.
                _sql = "char(13)+char(10)"
            End If
            Return _sql
        End Function
    End Module
End Namespace

Public Module defaultValue
    Public Const maxInt32 As Int32 = Int32.MaxValue
    Public Const minInt32 As Int32 = Int32.MinValue
    Public Const emptyString As String = ""
    Public Const blank As String = " "
    ''' <summary>
    ''' These are 2^8, 2^16 and 2^24, the place values of the second, third and fourth byte of an
    ''' Int32.
    ''' </summary>
    Public Const pow2_8 As Int32 = 256
    Public Const pow2_16 As Int32 = 65536
    Public Const pow2_24 As Int32 = 16777216

    ''' <summary>
    ''' 64 MiB, which is 67,108,864 bytes.
    ''' </summary>
    Public Const maxBuffSize As Int32 = 1024 * 1024 * 64
    ''' <summary>
    ''' It equals String.IndexOf's not-found result, and kickBetween compares IndexOf results
    ''' against it.
    ''' </summary>
    Public Const queryNoInDBIndex As Int32 = -1

    ''' <summary>
    ''' Each of the two sets holds full-width and ASCII forms, and a closing bracket sits at the
    ''' same index as its opening one; brackets is the two sets joined.
    ''' </summary>
    Public Const leftBrackets As String = "（｛［《＜〔〈【({[<"
    Public Const rightBrackets As String = "）｝］》＞〕〉】)}]>"
    Public Const brackets As String = "（｛［《＜〔〈【({[<）｝］》＞〕〉】)}]>"
    ''' <summary>
    ''' Both ASCII and full-width digits are included, so isdigit accepts either form.
    ''' </summary>
    Public Const digits As String = "0123456789０１２３４５６７８９"

    ''' <summary>
    ''' ASCII whitespace plus ChrW(12288), the ideographic space, so kickLeftBlank and
    ''' kickRightBlank also trim full-width spaces.
    ''' </summary>
    Public Const spaceChars As String = " " & vbTab & vbLf & vbVerticalTab & vbFormFeed & vbCr & ChrW(12288)

    Public Const npos As Long = -1

    Private _applicationSign As String = Nothing
    Public Function applicationSign() As String
        If (_applicationSign Is Nothing) Then
            ' The value is built once per process from the process id and the main window handle;
            ' a process with no main window gets handle 0, for example "1234-0".
            _applicationSign = System.Diagnostics.Process.GetCurrentProcess.Id.ToString & "-" & System.Diagnostics.Process.GetCurrentProcess.MainWindowHandle.ToString
        End If
        Return _applicationSign
    End Function

End Module

Namespace netTransStatus
Public Module netTransStatus
    ''' <summary>
    ''' Codes 1 to 3 describe sending, 4 to 6 describe receiving, and 0 means no status.
    ''' </summary>
    Public Const unavailable As Int32 = 0
    Public Const successSend As Int32 = 1
    Public Const retrySend As Int32 = 2
    Public Const failSend As Int32 = 3
    Public Const successReceive As Int32 = 4
    Public Const waitingReceive As Int32 = 5
    Public Const failReceive As Int32 = 6
End Module
End Namespace

Namespace network
Public Module network
    Public Const httpAddressHeader As String = "http://"
    Public Const httpsAddressHeader As String = "https://"
    Public Const ieBlankPage As String = "about:blank"
End Module
End Namespace

Namespace navigator
Public Module userAgent
    ''' <summary>
    ''' A fixed browser user-agent header string to send with HTTP requests.
    ''' </summary>
    Public Const ie6InWS2003 As String = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; WOW64; SV1; InfoPath.2; .NET CLR 2.0.50727; MS-RTC LM 8; .NET CLR 3.0.04506.30)"
End Module
End Namespace

Public Module common
    ''' <summary>
    ''' strform and strcont take a predicate of this shape; suitInFileName, isspace, isdigit and the
    ''' bracket tests all fit it.
    ''' </summary>
    Public Delegate Function charCheck(ByVal c As Char) As Boolean

    ''' <summary>
    ''' msg is ByRef, so a caller variable that holds Nothing is set to the default text. A failed
    ''' check raises a critical error and then blocks on pause until a key arrives at the console.
    ''' </summary>
    Public Sub assert(ByVal v As Boolean, Optional ByRef msg As String = Nothing)
        If (Not v) Then
            If (msg Is Nothing) Then
                msg = "assert failed"
            End If
            _errorHandle.raiseError(msg, errorHandle.errorType.critical, ChrW(0), False, 1)
            pause()
        End If
    End Sub

    ''' <summary>
    ''' This always returns False, so debugpause never pauses.
    ''' </summary>
    Public Function isdebugmode() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The Static MD5 instance is created once and reused by every call. A caller variable that
    ''' passes Nothing for e is set to UTF-8 through the ByRef parameter. The 16-byte digest is
    ''' sampled every bt.Length &gt;&gt; 2 = 4 bytes, at 0, 4, 8 and 12, and each sample is shifted
    ''' in from the right. Samples 1, 2, 3 and 4 give &amp;H01020304; a first sample of &amp;H80 or
    ''' more gives a negative result.
    ''' </summary>
    Public Function shortmd5signing(ByRef s As String, Optional ByRef e As System.Text.Encoding = Nothing) As Int32
        Static md5Hash As MD5 = System.Security.Cryptography.MD5.Create
        Dim sign As Int32 = 0
        Dim bt As Byte() = Nothing

        If (e Is Nothing) Then
            e = encoding.utf8()
        End If

        bt = md5Hash.ComputeHash(e.GetBytes(s)) ' 加密后是byte数组 

        Dim i As Int32
        For i = 0 To bt.Length - 1 Step (bt.Length >> 2)
            ' After the shift the low byte is zero, so adding a value from 0 to 255 never
            ' overflows.
            sign <<= 8
            sign += Convert.ToInt32(bt(i))
        Next
        Return sign
    End Function

    ''' <summary>
    ''' The public entry point is fixed to signing8; the other variants are only reachable inside
    ''' the assembly.
    ''' </summary>
    Public Function signing(Of t)(ByRef v As t) As Int32
        Return signing8(v)
    End Function

    ''' <summary>
    ''' The hash's decimal text is reversed before hashing, so a hash of 123 becomes the string
    ''' "321".
    ''' </summary>
    Friend Function signing2(Of t)(ByRef v As t) As Int32
        Dim s As String = Convert.ToString(v.GetHashCode)
        Return revert(s).GetHashCode
    End Function

    ''' <summary>
    ''' The text is doubled and then reversed, so 123 becomes "123123" and then "321321".
    ''' </summary>
    Friend Function signing3(Of t)(ByRef v As t) As Int32
        Dim s As String = Convert.ToString(v.GetHashCode)
        Dim doubled As String = s & s

        Return revert(doubled).GetHashCode
    End Function

    ''' <summary>
    ''' The decimal text goes through MD5 with UTF-8, so the result depends on the digits and not on
    ''' the object.
    ''' </summary>
    Friend Function signing4(Of t)(ByRef v As t) As Int32
        Dim s As String = Convert.ToString(v.GetHashCode)
        Return shortmd5signing(s)
    End Function

    ''' <summary>
    ''' The value is mixed twice: first the halves are swapped or summed by signing8, then the
    ''' decimal text of that result is hashed.
    ''' </summary>
    Friend Function signing5(Of t)(ByRef v As t) As Int32
        Dim i As Int32 = signing8(v)
        Return Convert.ToString(i).GetHashCode
    End Function

    ''' <summary>
    ''' The decimal text is encoded as UTF-8 and then Base64 before hashing, so a hash of 12 is
    ''' hashed as "MTI=".
    ''' </summary>
    Friend Function signing6(Of t)(ByRef v As t) As Int32
        Dim s As String = Convert.ToString(v.GetHashCode)
        Return Convert.ToBase64String(encoding.utf8().GetBytes(s)).GetHashCode
    End Function

    Friend Function signing7(Of t)(ByRef v As t) As Int32
        Return Convert.ToString(v.GetHashCode).GetHashCode
    End Function

    Friend Function signing8(Of t)(ByRef v As t) As Int32
        Dim hash As Int32 = v.GetHashCode
        ' For non-negative hash this swaps the two 16-bit halves, e.g. &H00010002 becomes &H00020001.
        ' For negative hash the right shift copies the sign bit, so the result is a sum rather than a
        ' swap. The sum is taken in Int64 and wraps as Int32 addition would, so a negative hash whose
        ' low half is &H8000 gives &H7FFFxxxx instead of an overflow.
        Dim sum As Int64 = CLng(hash >> 16) + (hash << 16)
        ' Only the lower bound needs folding. hash >> 16 is at most 32767 and hash << 16 at most
        ' &H7FFF0000, so the sum never exceeds &H7FFF7FFF. The sum can, however, fall 32768 below
        ' Int32.MinValue.
        hash = CInt(If(sum < Int32.MinValue, sum + &H100000000L, sum))
        Return hash
    End Function

    ''' <summary>
    ''' Each character is prepended to r, so "abc" yields "cba". An empty or Nothing input skips the
    ''' loop and returns Nothing.
    ''' </summary>
    Public Function revert(ByRef str As String) As String
        Dim r As String = Nothing
        Dim i As Int32

        For i = 0 To strlen(str) - 1
            r = str(i) & r
        Next

        Return r
    End Function

    Public Sub debugpause()
        If (isdebugmode()) Then
            pause()
        End If
    End Sub

    ''' <summary>
    ''' lendist passes an Int32 difference here, which widens to Decimal.
    ''' </summary>
    Public Function abs(ByVal i As Decimal) As Decimal
        If (i >= 0) Then
            Return i
        End If

        Return -i
    End Function

    ''' <summary>
    ''' One character is read from console input and echoed. On Error Resume Next swallows any
    ''' failure, such as Convert.ToChar(-1) when input is at its end.
    ''' </summary>
    Public Sub pause(Optional ByVal showMessage As Boolean = True)
        On Error Resume Next
        If showMessage Then
            System.Console.Write("press any key to continue")
        End If

        System.Console.WriteLine(Convert.ToChar(System.Console.In.Read))
    End Sub

    ''' <summary>
    ''' Path and wildcard characters, control characters below space and everything above "~" are
    ''' rejected. Non-ASCII letters such as "é" are therefore not allowed either.
    ''' </summary>
    Public Function suitInFileName(ByVal c As Char) As Boolean
        Return Not ((c = "/") Or _
               (c = "\") Or _
               (c = ":") Or _
               (c = "*") Or _
               (c = "?") Or _
               (c = "|") Or _
               (c = """") Or _
               (c = "<") Or _
               (c = ">") Or _
               (c < " ") Or _
               (c > "~"))
    End Function

    ''' <summary>
    ''' After a removal i is stepped back, so the character that shifted into position i is checked
    ''' next. The i &gt;= str.Length test ends the loop once the string is shorter than the original
    ''' bound. "a:b?" becomes "ab".
    ''' </summary>
    Public Sub fixFileName(ByRef str As String)
        Dim len As Integer = str.Length
        Dim i As Integer

        For i = 0 To len - 1
            If (i >= str.Length) Then
                Exit For
            End If
            If Not suitInFileName(str.Chars(i)) Then
                str = str.Remove(i, 1)
                i -= 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' On a tie, min returns second rather than first.
    ''' </summary>
    Public Function min(Of valueT As IComparable)(ByRef first As valueT, ByRef second As valueT) As valueT
        If (first.CompareTo(second) < 0) Then Return first

        Return second
    End Function

    Public Function max(Of valueT As IComparable)(ByRef first As valueT, ByRef second As valueT) As valueT
        ' On a tie, max also returns second.
        If (first.CompareTo(second) > 0) Then Return first

        Return second
    End Function

    ''' <summary>
    ''' Tab, LF, CR, NUL and backslash become two-character escapes, and every other character is
    ''' copied as is. Because backslash itself is doubled, convertStringBack can undo the result
    ''' exactly. A Nothing src returns False and leaves dst untouched.
    ''' </summary>
    Public Function convertString(ByRef src As String, ByRef dst As String) As Boolean
        If (src Is Nothing) Then
            Return False
        End If


        dst = defaultValue.emptyString

        Dim i As Int32
        For i = 0 To src.Length - 1
            Select Case src(i)
                Case vbTab
                    dst = dst & "\"
                    dst = dst & "t"
                Case vbLf
                    dst = dst & "\"
                    dst = dst & "n"
                Case vbCr
                    dst = dst & "\"
                    dst = dst & "r"
                Case vbNullChar
                    dst = dst & "\"
                    dst = dst & "0"
                Case "\"
                    dst = dst & "\"
                    dst = dst & "\"
                Case Else
                    dst = dst & src(i)
            End Select
        Next

        Return True
    End Function


    Public Function convertStringBack(ByRef src As String, ByRef dst As String) As Boolean
        If (src Is Nothing) Then
            Return False
        End If

        dst = defaultValue.emptyString

        Dim i As Int32
        For i = 0 To src.Length - 1
            ' Reverses convertString. A backslash followed by any other character drops both
            ' characters; a lone backslash at the end is kept as it is.
            If src(i) = "\" And i < src.Length - 1 Then
                ' Raising i inside the For moves to the escape letter, and the loop's own step
                ' then moves past it, so each pair is consumed once.
                i += 1
                Select Case src(i)
                    Case "t"
                        dst = dst & vbTab
                    Case "r"
                        dst = dst & vbCr
                    Case "n"
                        dst = dst & vbLf
                    Case "0"
                        dst = dst & vbNullChar
                    Case "\"
                        dst = dst & "\"

                End Select
            Else
                dst = dst & src(i)
            End If
        Next

        Return True
    End Function

    Public Function ticksToMilliseconds(ByVal ticks As Int64) As Int64
        ' There are 10,000 ticks of 100 ns in a millisecond, and integer division truncates, so
        ' 15,999 ticks give 1 ms.
        Return ticks \ 10000
    End Function

    Public Function millisecondsToTicks(ByVal ms As Int32) As Int64
        ' The value is widened to Int64 before multiplying, so even Int32.MaxValue ms fits.
        Dim ticks As Int64 = ms
        ticks *= 10000

        Return ticks
    End Function

    Public Function millisecondsToSeconds(ByVal ms As Int32) As Int32
        ' This truncates toward zero, so 1,999 ms gives 1.
        Return ms \ 1000
    End Function

    Public Function secondsToMilliseconds(ByVal s As Int32) As Int32
        ' This stays in Int32, so inputs above 2,147,483 seconds overflow.
        Return s * 1000
    End Function

    Public Function isemptystring(ByRef str As String) As Boolean
        ' VB string equality treats Nothing as "", so the non-short-circuit Or still evaluates
        ' safely when str is Nothing.
        If (str Is Nothing Or str = "") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Every character of str that occurs anywhere in kicks is removed; for example, ("a-b-c", "-")
    ''' gives "abc". The result is False only when kicks is empty, and str is then unchanged.
    ''' </summary>
    Public Function kickChars(ByRef str As String, ByRef kicks As String) As Boolean
        Dim i As Integer
        Dim r As Boolean = True

        If (isemptystring(kicks)) Then
            r = False
        Else
            i = 0
            While (i < strlen(str))
                If ((kicks.IndexOf(str(i))) <> -1) Then
                    str = str.Remove(i, 1)
                    i -= 1
                End If
                i += 1
            End While

            r = True
        End If

        Return r
    End Function

    ''' <summary>
    ''' i ends at the count of leading characters found in kickChars, and the last len - i
    ''' characters are kept. When every character matches, i equals len and str becomes "". An empty
    ''' str returns False.
    ''' </summary>
    Public Function kickLeft(ByRef str As String, ByRef kickChars As String) As Boolean
        If (isemptystring(str)) Then
            Return False
        End If

        Dim len As Integer = strlen(str)
        Dim i As Integer
        For i = 0 To len - 1
            If (kickChars.IndexOf(str(i)) = -1) Then
                Exit For
            End If
        Next

        If (i > 0) Then
            str = strright(str, len - i)
        End If

        Return True
    End Function

    ''' <summary>
    ''' The scan runs backward to the last character that is not in kickChars. "ab  " stops at i = 1
    ''' and keeps strleft(str, 2) = "ab". When every character matches, i ends at -1 and str becomes
    ''' "".
    ''' </summary>
    Public Function kickRight(ByRef str As String, ByRef kickChars As String) As Boolean
        If (isemptystring(str)) Then
            Return False
        End If

        Dim len As Integer = strlen(str)
        Dim i As Integer
        For i = len - 1 To 0 Step -1
            If (kickChars.IndexOf(str(i)) = -1) Then
                Exit For
            End If
        Next

        If (i < len - 1) Then
            str = strleft(str, i + 1)
        End If

        Return True
    End Function

    Public Function kickLeftBlank(ByRef str As String) As Boolean
        Return kickLeft(str, defaultValue.spaceChars)
    End Function

    Public Function kickRightBlank(ByRef str As String) As Boolean
        Return kickRight(str, defaultValue.spaceChars)
    End Function

    ''' <summary>
    ''' If the left trim empties the string, the right trim then sees "" and returns False. So "   "
    ''' ends as "" with a result of False.
    ''' </summary>
    Public Function kickLeftRightBlank(ByRef str As String) As Boolean
        If (Not kickLeftBlank(str)) Then
            Return False
        End If
        If (Not kickRightBlank(str)) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' millisecond
    ''' </summary>
    ''' <param name="ms"></param>
    ''' <remarks></remarks>
    Public Sub sleep(ByVal ms As Integer)
        ' Zero and negative values do nothing, so neither Thread.Sleep(0) nor the infinite wait of
        ' Thread.Sleep(-1) can happen.
        If (ms > 0) Then
            System.Threading.Thread.Sleep(ms)
        End If
    End Sub

    Public Sub sleepSeconds(ByVal s As Integer)
        ' The same Int32 range as secondsToMilliseconds applies to s.
        sleep(secondsToMilliseconds(s))
    End Sub

    Public Function longTime() As String
        ' Now is read twice, once for the date and once for the time, and both parts use the
        ' current culture's long formats.
        Return Now.ToLongDateString & ", " & Now.ToLongTimeString
    End Function

    Public Function shortTime() As String
        Return Now.ToString
    End Function

    ''' <summary>
    ''' A string longer than length is truncated to length; a Nothing string becomes "".
    ''' </summary>
    Public Sub cutstring(ByRef str As String, ByVal length As Int32)
        If (Not str Is Nothing) Then
            If (str.Length > length) Then
                str = str.Substring(0, length)
            End If
        Else
            str = defaultValue.emptyString
        End If
    End Sub

    ''' <summary>
    ''' A length of 0 or less gives "". A shorter string, including Nothing, comes back unchanged
    ''' rather than as "".
    ''' </summary>
    Public Function strleft(ByRef str As String, ByVal length As Int32) As String
        If (length > 0) Then
            If (strlen(str) > length) Then
                Return str.Substring(0, length)
            End If
        Else
            Return defaultValue.emptyString
        End If

        Return str
    End Function

    ''' <summary>
    ''' The last length characters are kept, so ("hello", 3) takes Substring(2), which is "llo".
    ''' </summary>
    Public Function strright(ByRef str As String, ByVal length As Int32) As String
        Dim len As Int32 = strlen(str)

        If (length <= 0) Then
            Return defaultValue.emptyString
        ElseIf (length >= len) Then
            Return str
        End If

        Return str.Substring(len - length)
    End Function

    ''' <summary>
    ''' A negative start is clamped to 0, and len = -1 means the rest of the string. A range that
    ''' runs past the end returns the tail from start, so ("hello", 3, 10) gives strright("hello",
    ''' 2), which is "lo".
    ''' </summary>
    Public Function strmid(ByRef str As String, ByVal start As Int32, Optional ByVal len As Int32 = -1) As String
        Dim ret As String = Nothing
        Dim slen As Int32 = strlen(str)

        If (start < 0) Then
            start = 0
        End If

        If (len = -1) Then
            len = slen
        End If

        If (start >= slen OrElse len <= 0) Then
            ret = defaultValue.emptyString
        ElseIf (start + len <= slen) Then
            ret = str.Substring(start, len)
        ElseIf (start + len > slen) Then
            ret = strright(str, slen - start)
        End If

        Return ret
    End Function

    Private Sub copyNoneClone(Of valueT)(ByRef this As valueT, ByRef that As valueT)
        this = that
    End Sub

    Private Sub copyClone(Of valueT)(ByRef this As valueT, ByRef that As valueT)
        ' The value is cloned through ICloneable.Clone and cast back to valueT; a Nothing result
        ' triggers assert.
        this = CType(CType(that, ICloneable).Clone, valueT)
        Call assert(Not (this Is Nothing), "clone copy failed, memory limited?")
    End Sub

    ''' <summary>
    ''' The interfaces of the runtime type are matched by simple name "ICloneable", with no
    ''' namespace check; Nothing counts as not cloneable.
    ''' </summary>
    Private Function isCloneable(Of valueT)(ByRef this As valueT) As Boolean
        If (Not this Is Nothing) Then
            Dim found As Boolean = False
            Dim interfaces As System.Collections.IEnumerator = this.GetType().GetInterfaces.GetEnumerator
            While interfaces.MoveNext
                If (CType(interfaces.Current, System.Type).Name = "ICloneable") Then
                    found = True
                    Exit While
                End If
            End While
            Return found
        End If
        Return False
    End Function

    ''' <summary>
    ''' this gets a clone of that when that is cloneable, and otherwise the plain assignment, which
    ''' for reference types shares the object.
    ''' </summary>
    Public Sub copy(Of valueT)(ByRef this As valueT, ByRef that As valueT)
        If (isCloneable(that)) Then
            copyClone(this, that)
        Else
            copyNoneClone(this, that)
        End If
    End Sub

    ''' <summary>
    ''' The first entry of GetConstructors, the public instance constructors, is invoked with every
    ''' argument Nothing, its array sized to that constructor's parameter count. Under On Error
    ''' Resume Next a throwing Invoke leaves ret Nothing, and the assert then reports it. A type
    ''' with no public constructor yields Nothing.
    ''' </summary>
    Public Function alloc(Of valueT)() As Object
        On Error Resume Next
        Dim tp As Type = Nothing
        Dim ret As Object = Nothing
        Dim arg() As Object = New Object() {}
        Dim cons() As System.Reflection.ConstructorInfo = Nothing

        tp = GetType(valueT)
        If (Not tp Is Nothing) Then
            cons = tp.GetConstructors
            If (Not cons Is Nothing) Then
                If (cons.Length > 0) Then
                    ReDim arg(cons(0).GetParameters.Length - 1)
                    ret = cons(0).Invoke(arg)
                    Call assert(Not (ret Is Nothing), "allocate of type " & tp.FullName & " failed")
                Else
                    ret = Nothing
                End If
            Else
                ret = Nothing
            End If
        Else
            ret = Nothing
        End If
        Return ret
    End Function

    Public Sub swap(Of valueT)(ByRef this As valueT, ByRef that As valueT)
        Dim tmp As valueT = Nothing

        tmp = this
        this = that
        that = tmp
    End Sub

    ''' <summary>
    ''' Nothing and "" both give 0, which lets callers index without a null check.
    ''' </summary>
    Public Function strlen(ByRef input As String) As Int32
        If isemptystring(input) Then
            Return 0
        End If
        Return input.Length
    End Function

    ''' <summary>
    ''' Slices come from strmid and are cut at the end of each string, so ("abc", 1, "bc", 0, 5)
    ''' compares "bc" with "bc" and returns True. Two empty inputs are equal, and one empty input or
    ''' a start past the end gives False. Case-insensitive mode lowercases both slices first.
    ''' </summary>
    Public Function strsame(ByRef input1 As String, ByVal start1 As Int32, ByRef input2 As String, ByVal start2 As Int32, ByVal len As Int32, Optional ByVal careCase As Boolean = True) As Boolean
        If (len = 0) Then
            Return True
        End If

        If (isemptystring(input1) And isemptystring(input2)) Then
            Return True
        ElseIf (isemptystring(input1) Or isemptystring(input2)) Then
            Return False
        ElseIf (start1 >= input1.Length Or start2 >= input2.Length) Then
            Return False
        ElseIf (careCase) Then
            Return (String.Compare(strmid(input1, start1, len), strmid(input2, start2, len)) = 0)
        End If

        Return (String.Compare(strmid(input1, start1, len).ToLower, strmid(input2, start2, len).ToLower) = 0)
    End Function

    Public Function strsame(ByRef input1 As String, ByVal start1 As Int32, ByVal len1 As Int32, ByRef input2 As String, ByVal start2 As Int32, ByVal len2 As Int32, Optional ByVal careCase As Boolean = True) As Boolean
        ' Different requested lengths fail before any text is looked at.
        If (len1 <> len2) Then
            Return False
        End If

        Return strsame(input1, start1, input2, start2, len1, careCase)
    End Function

    Public Function strsame(ByRef input1 As String, ByRef input2 As String, ByVal len As Int32, Optional ByVal careCase As Boolean = True) As Boolean
        Return strsame(input1, 0, input2, 0, len, careCase)
    End Function

    Public Function strsame(ByRef input1 As String, ByVal len1 As Int32, ByRef input2 As String, ByVal len2 As Int32, Optional ByVal careCase As Boolean = True) As Boolean
        Return strsame(input1, 0, len1, input2, 0, len2, careCase)
    End Function

    Public Function strsame(ByRef input1 As String, ByRef input2 As String, Optional ByVal careCase As Boolean = True) As Boolean
        ' The full lengths are passed as len1 and len2, so strings of different length are never
        ' equal.
        Return strsame(input1, 0, strlen(input1), input2, 0, strlen(input2), careCase)
    End Function

    Public Function isspace(ByVal c As Char) As Boolean
        Return defaultValue.spaceChars.IndexOf(c) <> -1
    End Function

    Public Function isasciifit(ByVal c As Char) As Boolean
        ' True for code points 0 through 127.
        Return c <= Convert.ToChar(127) And c >= Convert.ToChar(0)
    End Function

    Public Function isasciiextendfit(ByVal c As Char) As Boolean
        Return c <= Chr(255) And c >= Convert.ToChar(0)
    End Function

    Public Function isleftbracket(ByVal c As Char) As Boolean
        Return defaultValue.leftBrackets.IndexOf(c) <> -1
    End Function

    Public Function isrightbracket(ByVal c As Char) As Boolean
        Return defaultValue.rightBrackets.IndexOf(c) <> -1
    End Function

    Public Function isbracket(ByVal c As Char) As Boolean
        Return isleftbracket(c) Or isrightbracket(c)
    End Function

    Public Function isdigit(ByVal c As Char) As Boolean
        Return defaultValue.digits.IndexOf(c) <> -1
    End Function

    ''' <summary>
    ''' The result is True when every character passes f. It relies on a completed For leaving i
    ''' equal to len, so an empty string also gives True.
    ''' </summary>
    Public Function strform(ByRef str As String, ByRef f As charCheck) As Boolean
        Dim i As Int32 = 0
        Dim len As Int32 = 0

        If (Not isemptystring(str)) Then
            len = strlen(str)
            For i = 0 To len - 1
                If Not f(str(i)) Then
                    Exit For
                End If
            Next
        End If

        Return (i = len)
    End Function

    ''' <summary>
    ''' The result is True when some character passes f, because an early exit leaves i below len;
    ''' an empty string gives False.
    ''' </summary>
    Public Function strcont(ByRef str As String, ByRef f As charCheck) As Boolean
        Dim i As Int32 = 0
        Dim len As Int32 = 0

        If (Not isemptystring(str)) Then
            len = strlen(str)
            For i = 0 To len - 1
                If f(str(i)) Then
                    Exit For
                End If
            Next
        End If

        Return (i < len)
    End Function

    ''' <summary>
    ''' s overwrites the characters from index onward: ("hello", 1, "EY") gives "hEYlo", and ("abc",
    ''' 2, "XYZ") grows to "abXYZ". An empty str or an index at or past its end leaves str
    ''' unchanged.
    ''' </summary>
    Public Sub strrplc(ByRef str As String, ByVal index As Int32, ByVal s As String)
        If (Not isemptystring(str) AndAlso strlen(str) > index) Then
            str = strleft(str, index) & s & strmid(str, index + strlen(s))
        End If
    End Sub

    ''' <summary>
    ''' A repeat count of 0 or less gives "".
    ''' </summary>
    Public Function strrept(ByRef str As String, ByVal repeat As Int32) As String
        Dim ret As String = defaultValue.emptyString

        While repeat > 0
            ret &= str
            repeat -= 1
        End While

        Return ret
    End Function

    ''' <summary>
    ''' The whole source is read into a bytes buffer, which is then written to dest from position 0.
    ''' The result is the buffer size, or -1 when the read or write overload reports failure.
    ''' </summary>
    Public Function syncStream(ByRef source As System.IO.Stream, ByRef dest As System.IO.Stream, ByVal length As Int64) As Int64
        Dim buff As bytes = Nothing

        If (readStream(source, buff)) Then
            If (writeStream(dest, buff)) Then
                Return buff.size
            Else
                Return -1
            End If
        End If

        Return -1
    End Function

    Public Function syncStream(ByRef readStream As System.IO.Stream, ByRef writeStream As System.IO.Stream) As Boolean
        ' The copy succeeds only when the count copied equals the source length.
        Return syncStream(readStream, writeStream, readStream.Length) = readStream.Length
    End Function


    ''' <summary>
    ''' buff is created if it is Nothing, with the new object returned through ByRef. It is sized to
    ''' the stream length, and then a single Read call runs from the current position. The result is
    ''' the count that Read returned.
    ''' </summary>
    Public Function readStream(ByRef stream As System.IO.Stream, ByRef buff As bytes, ByVal length As Int64) As Int64
        If (stream Is Nothing) Then
            Return -1
        End If

        If (buff Is Nothing) Then
            buff = New bytes()
        End If

        buff.size = stream.Length


        Return stream.Read(buff.data, 0, stream.Length)
    End Function

    Public Function readStream(ByRef stream As System.IO.Stream, ByRef buff As bytes) As Boolean
        ' Stream.Read may return fewer bytes than asked for, and this overload then reports False.
        Return readStream(stream, buff, stream.Length) = stream.Length
    End Function

    Public Function writeStream(ByRef stream As System.IO.Stream, ByRef buff As bytes, ByVal length As Int64) As Int64
        If (buff Is Nothing Or stream Is Nothing) Then
            Return -1
        End If

        ' Writing always starts at position 0 and the stream is then cut to length, so existing
        ' content is replaced; the stream must be seekable.
        stream.Seek(0, System.IO.SeekOrigin.Begin)
        stream.Write(buff.data, 0, length)
        stream.SetLength(length)

        Return length
    End Function

    Public Function writeStream(ByRef stream As System.IO.Stream, ByRef buff As bytes) As Boolean
        ' Success means the count written equals buff.size.
        Return writeStream(stream, buff, buff.size) = buff.size
    End Function

    ''' <summary>
    ''' The scan covers the half-open range [start, end). A completed For leaves i equal to end, so
    ''' i &lt; end means an early exit on a Nothing element.
    ''' </summary>
    Public Function containNothing(ByRef ins() As Object, ByVal start As Int32, ByVal [end] As Int32) As Boolean
        ' return TRUE if it contain nothing , FALSE otherwise
        Dim i As Int32

        For i = start To [end] - 1
            If (ins(i) Is Nothing) Then
                Exit For
            End If
        Next

        Return (i < [end])
    End Function

    Public Function containEndOfStream(ByRef readers() As System.IO.StreamReader, ByVal start As Int32, ByVal [end] As Int32) As Boolean
        '求<start, end)这个区间内是否存在“已经读取到流的末尾”现象，包含返回true，否则返回false.
        Dim i As Int32

        ' Every reader in [start, end) must be non-Nothing, because EndOfStream is read on each
        ' one in turn.
        For i = start To [end] - 1
            If (readers(i).EndOfStream) Then
                Exit For
            End If
        Next

        Return i < [end]
    End Function

    ''' <summary>
    ''' Only trailing CR and LF are removed, so "ab" &amp; vbCrLf &amp; vbCrLf becomes "ab" and a
    ''' string of only newlines becomes "".
    ''' </summary>
    Public Sub kickNewlineChar(ByRef str As String)
        If (Not isemptystring(str)) Then
            Dim i As Int32 = str.Length - 1
            While (i >= 0 AndAlso (str(i) = vbLf Or str(i) = vbCr))
                i -= 1
            End While
            str = str.Substring(0, i + 1)
        End If
    End Sub

    Public Function kickBetween(ByRef content As String, ByRef left As String, ByRef right As String) As String
        '删除掉left，right之间的所有内容，按照匹配串的方式去除
        Dim index As Int32 = 0
        Dim indexleft As Int32 = 0
        Dim indexright As Int32 = 0
        Dim len As Int32 = 0
        Dim lenleft As Int32 = strlen(left)
        Dim lenright As Int32 = strlen(right)
        Dim stack As Int32 = 0
        Dim ret As String = Nothing


        len = strlen(content)

        While (index < len)
            indexleft = content.IndexOf(left, index)
            indexright = content.IndexOf(right, index)
            ' stack counts nesting depth. Text is kept only while the depth is 0, so
            ' kickBetween("a(b(c)d)e", "(", ")") gives "ae". A left marker that is never closed
            ' drops everything after it; a right marker with no level open is kept as text.
            If ((indexleft < indexright Or stack = 0) And indexleft <> defaultValue.queryNoInDBIndex) Then
                If (stack = 0) Then
                    ' Text before a left marker is kept only at top level; text inside an open
                    ' level is skipped.
                    ret &= strmid(content, index, indexleft - index)
                End If
                stack += 1
                index = indexleft + lenleft
            ElseIf (indexright = defaultValue.queryNoInDBIndex Or stack = 0) Then
                Exit While
            Else
                stack -= 1
                index = indexright + lenright
            End If
        End While

        ' The tail after the last marker is kept only when no level is left open.
        If (index < len And stack = 0) Then
            ret &= strmid(content, index, len - index)
        End If

        content = ret

        Return content
    End Function

    Public Function hextochar(ByRef hex As String) As Char
        ' The text is read as base-16 digits of a code point, so "41" gives 65, which is "A".
        Return Convert.ToChar(Convert.ToInt32(hex, 16))
    End Function

    ''' <summary>
    ''' The array must contain a zero byte, which ends the scan; each byte before it is mapped
    ''' through Chr. A zero at index 0 returns Nothing.
    ''' </summary>
    Public Function cstring(ByRef v() As Byte) As String
        Dim ret As String = Nothing
        Dim i As Int32 = 0
        While (v(i) <> 0)
            ret &= Chr(v(i))
            i += 1
        End While

        Return ret
    End Function

    ''' <summary>
    ''' A writer is flushed and closed, and then its base stream is flushed and closed; a reader and
    ''' its base stream are closed. Nothing, or any other type, returns False without touching the
    ''' object.
    ''' </summary>
    Public Function closestream(Of t)(ByRef oper As t) As Boolean
        Dim ret As Boolean = True

        If (Not oper Is Nothing) Then
            If (TypeOf (oper) Is System.IO.StreamWriter) Then
                Dim writer As System.IO.StreamWriter = Nothing
                Dim innerstream As System.IO.Stream = Nothing

                writer = CType(CType(oper, Object), System.IO.StreamWriter)
                innerstream = writer.BaseStream
                writer.Flush()
                writer.Close()
                innerstream.Flush()
                innerstream.Close()

                ret = True
            ElseIf (TypeOf (oper) Is System.IO.StreamReader) Then
                Dim reader As System.IO.StreamReader = Nothing
                Dim innerstream As System.IO.Stream = Nothing

                reader = CType(CType(oper, Object), System.IO.StreamReader)
                innerstream = reader.BaseStream
                reader.Close()
                innerstream.Close()

                ret = True
            Else
                ret = False
            End If
        Else
            ret = False
        End If

        Return ret
    End Function

    Public Function charsame(ByVal c1 As Char, ByVal c2 As Char, Optional ByVal carecase As Boolean = True) As Boolean
        ' The case-insensitive path compares Char.ToLower of both characters under the current
        ' culture.
        If (carecase) Then
            Return c1 = c2
        End If

        Return Char.ToLower(c1) = Char.ToLower(c2)
    End Function

    Public Function levenshtein(Of t As IComparable)(ByRef s1() As t, ByRef s2() As t) As Int32
        'http://en.wikipedia.org/wiki/Levenshtein_distance

        Dim dist(,) As Int32 = Nothing
        ' A distance matrix is passed to the three-argument levenshtein, then shrunk to empty, and
        ' only the distance is returned.
        Dim ret As Int32 = levenshtein(s1, s2, dist)
        ReDim dist(-1, -1)

        Return ret
    End Function

    Public Function editdist(ByRef s1 As String, ByRef s2 As String, Optional ByVal carecase As Boolean = True) As Int32
        Dim c1() As Char
        Dim c2() As Char

        ' The case-insensitive path lowercases both strings before comparing their character
        ' arrays.
        If (carecase) Then
            c1 = s1.ToCharArray
            c2 = s2.ToCharArray
            Return levenshtein(c1, c2)
        Else
            c1 = s1.ToLower.ToCharArray
            c2 = s2.ToLower.ToCharArray
            Return levenshtein(c1, c2)
        End If
    End Function

    Public Function lendist(ByRef s1 As String, ByRef s2 As String) As Int32
        ' Nothing counts as length 0, so ("abc", Nothing) gives 3.
        Return abs(strlen(s1) - strlen(s2))
    End Function

    Public Function strchrcount(ByRef s As String, ByVal c As Char) As Int32
        ' The count starts at -1 because the loop body runs once before the first search. "a,b,c"
        ' with "," finds two matches and returns 2.
        Dim count As Int32 = -1
        Dim pos As Int32 = -1

        Do
            count += 1
            pos = s.IndexOf(c, pos + 1)
        Loop While (pos <> -1)

        Return count
    End Function

    ''' <summary>
    ''' For example, ("a1b2", "0123456789") returns 2.
    ''' </summary>
    Public Function charsCount(ByRef s As String, ByRef f As String) As Int32
        '计数s中属于f的字符的个数，也就是说包含的f中的字符的个数
        '因为strchrcount只能计数单个字符

        Dim i As Int32 = 0
        Dim ret As Int32 = 0

        For i = 0 To (strlen(s) - 1)
            If (f.IndexOf(s(i))) <> -1 Then
                ret += 1
            End If
        Next

        Return ret
    End Function

    Public Sub transformRightSlash(ByRef s As String)
        ' "a\\b" => "a\b", "a\\" => "a\"

        Dim i As Int32 = 0
        Dim c As Char = Nothing
        While (i < strlen(s) - 1)
            ' Only \t, \r, \n and \\ are rewritten; any other pair, such as "\x", stays as it is.
            ' After a rewrite i moves past the new character, so for the three characters "\",
            ' "\", "t", the "\\" becomes one backslash and the result is the two characters "\"
            ' and "t", not a tab.
            If (s(i) = "\") Then
                Dim addsign As Boolean = True
                Select Case (s(i + 1))
                    Case "t"
                        c = vbTab
                    Case "r"
                        c = vbCr
                    Case "n"
                        c = vbLf
                    Case "\"
                        c = "\"
                    Case Else
                        addsign = False
                End Select

                If (addsign) Then
                    s = strleft(s, i) & c & strmid(s, i + 2)
                End If
            End If
            i += 1
        End While
    End Sub

    Public Sub transformBackSlash(ByRef s As String)
        transformRightSlash(s)
    End Sub

    ''' <summary>
    ''' This is the inverse of transformRightSlash. Tab, CR, LF and backslash become two-character
    ''' escapes, and i skips the inserted pair so it is not escaped again.
    ''' </summary>
    Public Sub transformRightSlashBack(ByRef s As String)
        Dim i As Int32 = 0

        While (i < strlen(s))
            Dim tmp As String = Nothing
            Dim add As Boolean = True

            tmp = "\"
            Select Case (s(i))
                Case vbTab
                    tmp &= "t"
                Case vbCr
                    tmp &= "r"
                Case vbLf
                    tmp &= "n"
                Case "\"
                    tmp &= "\"
                Case Else
                    add = False
            End Select

            If (add) Then
                s = strleft(s, i) & tmp & strmid(s, i + 1)
                i += strlen(tmp) - 1
            End If
            i += 1
        End While
    End Sub

    Public Sub transformBackSlashBack(ByRef s As String)
        transformRightSlashBack(s)
    End Sub

    Public Function createGUID() As String
        ' Guid.ToString with no format gives the 36-character hyphenated form.
        Return System.Guid.NewGuid.ToString
    End Function

    ''' <summary>
    ''' Both a and b are evaluated by the caller before the choice is made, unlike VB's If operator.
    ''' </summary>
    Public Function ifelse(Of t)(ByVal v As Boolean, ByRef a As t, ByRef b As t) As t
        If (v) Then Return a

        Return b
    End Function

    Public Function inputline(ByRef s As String) As String
        ' The prompt is written without a newline, and ReadLine returns Nothing once console input
        ' has ended.
        System.Console.Write(s)
        Return System.Console.ReadLine()
    End Function
End Module
