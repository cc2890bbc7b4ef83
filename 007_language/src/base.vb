''' <summary>
''' 基础模块，全局使用的函数在这里实现<br/>
''' 还有一些低维度无处安放的函数实现在这里
''' </summary>
''' <remarks></remarks>
Partial Public Module base
#Region "logic operation"

    ''' <summary>
    ''' 实现一个类似 (bool?a:b) 赋值的功能，请小心使用<br/>
    ''' a和b是结果，就算bool为false时a也会执行一次
    ''' </summary>
    ''' <typeparam name="t">任意变量类型</typeparam>
    ''' <param name="v">布尔值</param>
    ''' <param name="a">为真时的结果</param>
    ''' <param name="b">为假时的结果</param>
    ''' <returns>返回结果</returns>
    ''' <remarks>
    ''' 假设 bool c = F() binary T() 不论是什么函数，只要函数会有副作用，使用这个函数的短线加值是错误的<br/>
    ''' 
    ''' 若要使用下述副作用的赋值语句，请使用最原始的语法<br/>
    ''' 
    ''' whether{ c == T(); actionOnC(); }
    ''' </remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704", MessageId:="t")> _
    Public Function ifoper(Of t)(ByVal v As Boolean, ByRef a As t, ByRef b As t) As t
        ' Both a and b are evaluated by the caller before this runs, so there is no short-circuit.
        If v Then
            Return a
        End If
        Return b
    End Function

    ''' <summary>
    ''' 断言，一般判断入口参数
    ''' </summary>
    ''' <param name="v">断言的内容</param>
    ''' <param name="msg">断言失败时弹出的消息</param>
    ''' <remarks></remarks>
    Public Sub assert(ByVal v As Boolean, Optional ByRef msg As String = Nothing)
        ' The check runs only in DEBUG builds. In release builds a false v is ignored.
        If isdebugmode() Then
            If Not v Then
                If msg Is Nothing Then
                    ' msg is ByRef, so the default text is also stored in a caller's variable that
                    ' held Nothing.
                    msg = "assert failed"
                End If
                _errorHandle.raiseError(msg, errorHandle.errorType.critical, ChrW(0), False, 1)
                ' The pause happens only in console mode, so a window-based run is never stopped
                ' at ReadKey.
                If errorHandle.errorHandle.mode = errorHandle.displayMode.console Then
                    pause()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' 获取调试状态，是debug还是release
    ''' </summary>
    ''' <returns>为真的时候表示在调试</returns>
    ''' <remarks></remarks>
    Public Function isdebugmode() As Boolean
#If DEBUG Then
        ' This is fixed when the code is compiled, by the DEBUG constant.
        Return True
#Else
        Return False
#End If
    End Function
#End Region
#Region "signing and revert"


    ''' <summary>
    ''' 短 md5 签名函数<br/>
    ''' 能够用32位整型返回一个输入字符串的签名<br/>
    ''' 比起自带的 hash 函数来，这个函数的碰撞率要低得多（大约低3个数量级）
    ''' </summary>
    ''' <param name="s">将要签名的字符串</param>
    ''' <param name="e">字符串编码，默认是 utf8</param>
    ''' <returns>用int32返回的字符串签名</returns>
    ''' <remarks></remarks>
    Public Function shortmd5signing(ByRef s As String, Optional ByRef e As System.Text.Encoding = Nothing) As Integer
        ' Static keeps one MD5 instance for all calls to this function instead of creating one per
        ' call.
        Static md5hash As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create

        Dim r As Integer = 0
        Dim md5slice() As Byte = Nothing


        '修复事例， if utf8 is nothing 任何人引用这个模块都要因此增加引用
        If e Is Nothing Then
            ' e is ByRef, so a caller's variable that holds Nothing is set to UTF-8 here as well.
            e = encoding.encoding.utf8 '混乱的编码环境……
        End If
        md5slice = md5hash.ComputeHash(e.GetBytes(s))

        ' The step is 16 \ 4 = 4, so bytes 0, 4, 8 and 12 of the MD5 digest are packed from high
        ' to low. For example, bytes &H12, &H34, &H56 and &H78 give &H12345678. A first byte of
        ' &H80 or more gives a negative result.
        For i As Integer = 0 To md5slice.Length - 1 Step (md5slice.Length \ 4)
            r <<= 8
            r += Convert.ToInt32(md5slice(i))
        Next
        Return r
    End Function

    ''' <summary>
    ''' 获取改值的签名<br/>
    ''' 用32位整型返回类型为t的变量v的签名
    ''' </summary>
    ''' <typeparam name="t">欲返回签名的参数v的类型</typeparam>
    ''' <param name="v">欲返回签名的变量</param>
    ''' <returns>v的签名</returns>
    ''' <remarks></remarks>
    Public Function signing(Of t)(ByRef v As t) As Integer
        ' Equal GetHashCode values always give equal signatures, because only the hash code is
        ' used.
        Return signing8(v)
    End Function

    ''' <summary>
    ''' 签名函数7版本<br/>
    ''' 用 hashcode().to_string() 的翻转字符串的 hashcode()
    ''' </summary>
    ''' <typeparam name="t">需要签名的参数类型</typeparam>
    ''' <param name="v">需要签名的参数</param>
    ''' <returns>字符串 signing 版本7签名</returns>
    ''' <remarks></remarks>
    Friend Function signing2(Of t)(ByRef v As t) As Integer
        Dim s As String = Convert.ToString(v.GetHashCode)
        Return revert(s).GetHashCode
    End Function


    ''' <summary>
    ''' 签名函数7版本2<br/>
    ''' 用 hashcode().to_string() 的 2 倍长度字符串的 hashcode() 签名
    ''' </summary>
    ''' <typeparam name="t">需要签名的参数类型</typeparam>
    ''' <param name="v">需要签名的参数</param>
    ''' <returns>字符串 signing 版本7签名</returns>
    ''' <remarks></remarks>
    Friend Function signing3(Of t)(ByRef v As t) As Integer
        Dim s As String = Convert.ToString(v.GetHashCode)
        ' The decimal text of the hash code is doubled before it is reversed; for example, 123
        ' becomes "123123" and then "321321".
        s += s
        Return revert(s).GetHashCode
    End Function


    ''' <summary>
    ''' 字符串 signing 版本8<br/>
    ''' 用短 md5 函数签名
    ''' </summary>
    ''' <typeparam name="t">需要签名的参数类型</typeparam>
    ''' <param name="v">需要签名的参数</param>
    ''' <returns>字符串 signing 版本8签名</returns>
    ''' <remarks></remarks>
    Friend Function signing4(Of t)(ByRef v As t) As Integer
        Dim s As String = Convert.ToString(v.GetHashCode)
        Return shortmd5signing(s)
    End Function

    ''' <summary>
    ''' 字符串 signing 版本9<br/>
    ''' 用 signing_hash 的 signing 后的 hashcode 签名
    ''' </summary>
    ''' <typeparam name="t">需要签名的参数类型</typeparam>
    ''' <param name="v">需要签名的参数</param>
    ''' <returns>字符串 signing 版本9签名</returns>
    ''' <remarks></remarks>
    Friend Function signing5(Of t)(ByRef v As t) As Integer
        Dim r As Integer
        r = signing8(v)
        Return Convert.ToString(r).GetHashCode
    End Function

    ''' <summary>
    ''' 尝试性签名函数 10<br/>
    ''' 取字符串的 hash64 转换为16进制表达的字符串的 hash 值<br/>
    ''' 和版本 4 类似，但是效果不怎么好<br/>
    ''' 被抛弃的原因：签名函数是基础，不可以用 string 的 hash 函数，不安全
    ''' </summary>
    ''' <typeparam name="t">需要签名的参数类型</typeparam>
    ''' <param name="v">需要签名的参数</param>
    ''' <returns>字符串 signing 版本10签名</returns>
    ''' <remarks></remarks>
    Friend Function signing6(Of t)(ByRef v As t) As Integer
        Dim s As String = Convert.ToString(v.GetHashCode)
        Dim r As String = Convert.ToBase64String(encoding.encoding.utf8.GetBytes(s))

        Return r.GetHashCode
    End Function

    Friend Function signing7(Of t)(ByRef v As t) As Integer
        Dim s As String = Convert.ToString(v.GetHashCode)

        Return s.GetHashCode
    End Function

    ''' <summary>
    ''' 字符串 signing 版本8<br/>
    ''' hashcode 的移位
    ''' </summary>
    ''' <typeparam name="t">需要签名的参数类型</typeparam>
    ''' <param name="v">需要签名的参数</param>
    ''' <returns>字符串 signing 版本8签名</returns>
    ''' <remarks></remarks>
    Friend Function signing8(Of t)(ByRef v As t) As Int32
        Dim hash As Int32 = v.GetHashCode
        ' The two 16-bit halves swap places; for example, &H00010002 becomes &H00020001. On Int32,
        ' >> is an arithmetic shift, so for a negative hash the upper half of hash >> 16 is filled
        ' with ones before the add. The add is done in Long and wraps as Int32 addition would, so
        ' a negative hash whose low half is &H8000 gives &H7FFFxxxx instead of an overflow.
        Dim sum As Long = CLng(hash >> 16) + (hash << 16)
        hash = CInt(If(sum < Int32.MinValue, sum + &H100000000L, sum))
        Return hash
    End Function

    ''' <summary>
    ''' 字符串翻转
    ''' </summary>
    ''' <param name="str">被反转字符串</param>
    ''' <returns>反转后的效果</returns>
    ''' <remarks></remarks>
    Public Function revert(ByRef str As String) As String
        Dim i As Integer
        Dim r As String = Nothing

        For i = 0 To base.strlen(str) - 1
            ' Each character is put in front, so the result is reversed. An empty or Nothing input
            ' returns Nothing, not "".
            r = str.Chars(i) & r
        Next i
        Return r
    End Function

    ''' <summary>
    ''' 只有在debug模式下才等待用户的调试暂停
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub debugpause()
        If isdebugmode() Then
            pause()
        End If
    End Sub
#End Region
#Region "math"
    ''' <summary>
    ''' 取绝对值
    ''' </summary>
    ''' <param name="i">Decimal值</param>
    ''' <returns>一个Decimal，为绝对值</returns>
    ''' <remarks></remarks>
    Public Function abs(ByVal i As Decimal) As Decimal
        If i < 0 Then
            Return -i
        End If
        Return i
    End Function
#End Region
#Region "conversion"

    ''' <summary>
    ''' 每次都打印消息，然后等到任意一个键，然后再恢复操作。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub pause(Optional ByVal showMessage As Boolean = True)
        ' ReadKey throws when there is no console or its input is redirected. That error is
        ' ignored, so pause returns without waiting.
        On Error Resume Next
        If showMessage Then
            Console.Write("press any key to continue")
        End If
        With Console.ReadKey
            ' The pressed key is echoed and the line is ended, so the next output starts on a
            ' fresh line.
            Console.WriteLine(.KeyChar)
        End With
    End Sub

    ''' <summary>
    ''' 判定一个字符串的文件名规则是否符合
    ''' </summary>
    ''' <param name="c">字符</param>
    ''' <returns>返回是否符合</returns>
    ''' <remarks>
    ''' 在windows下，一个文件名不可以包含* : | “ ？ < > ，以及所有的非 ASCII 可见字符<br/>
    ''' 大于一次路径分隔符号是非法的。
    ''' </remarks>
    Public Function suitInFileName(ByVal c As Char) As Boolean
        Select Case c
            ' Is < " " rejects control characters. Is > "~" rejects DEL and every non-ASCII
            ' character, such as CJK text. "/" and "\" pass, so path separators are kept.
            Case ":", "*", "?", "|", """", "<", ">", Is < " ", Is > "~" : Return False
            Case Else : Return True
        End Select
    End Function

    ''' <summary>
    ''' 对字符串进行处理，使之符合一般文件名规则<br/>
    ''' 没有完全地检查文件的特殊名字，如 con, nul, 可能仍然不能使用<br/>
    ''' 对特殊名字的检查尝试请使用 utility win 中的类实现
    ''' </summary>
    ''' <param name="str">需要处理的字符串</param>
    ''' <remarks></remarks>
    ''' <seealso cref="string.suitInFileName"></seealso>
    Public Sub fixFileName(ByRef str As String)
        Dim i As Integer = 0
        While i < str.Length
            If Not base.suitInFileName(str.Chars(i)) Then
                str = str.Remove(i, 1)
                ' Stepping back makes the next pass check the character that moved into position
                ' i. str must not be Nothing.
                i -= 1
            End If
            i += 1
        End While
    End Sub

#End Region
#Region "string operation"
    'character checking

    Public Delegate Function charCheck(ByVal c As Char) As Boolean

    ''' <summary>
    ''' 返回比较值小的那个值
    ''' </summary>
    ''' <typeparam name="valueT">实现了 icomparable 接口的类型</typeparam>
    ''' <param name="first">第一个参数</param>
    ''' <param name="second">第二个参数</param>
    ''' <returns>返回 first 和 second 中较小的那个对象</returns>
    ''' <remarks></remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1715")> _
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704", MessageId:="value")> _
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704", MessageId:="t")> _
    Public Function min(Of valueT As IComparable)(ByRef first As valueT, ByRef second As valueT) As valueT
        ' On a tie the second argument is returned, and first must not be Nothing.
        If first.CompareTo(second) < 0 Then
            Return first
        End If
        Return second
    End Function

    ''' <summary>
    ''' 返回比较值大的那个值
    ''' </summary>
    ''' <typeparam name="valueT">实现了 icomparable 接口的类型</typeparam>
    ''' <param name="first">第一个参数</param>
    ''' <param name="second">第二个参数</param>
    ''' <returns>返回 first 和 second 中较大的那个对象</returns>
    ''' <remarks></remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704", MessageId:="valueT")> _
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1715")> _
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704", MessageId:="t")> _
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704", MessageId:="value")> _
    Public Function max(Of valueT As IComparable)(ByRef first As valueT, ByRef second As valueT) As valueT
        ' On a tie the second argument is returned, and first must not be Nothing.
        If first.CompareTo(second) > 0 Then
            Return first
        End If
        Return second
    End Function

    ''' <summary>
    ''' 转换空白字符为转移用字符
    ''' </summary>
    ''' <param name="src">空白字符串</param>
    ''' <param name="dst">目标字符串返回到这</param>
    ''' <returns>转换是否成功</returns>
    ''' <remarks></remarks>
    Public Function convertString(ByRef src As String, ByRef dst As String) As Boolean
        Dim i As Integer
        Dim lastIndex As Integer
        Dim c As Char = ChrW(0)
        If src Is Nothing Then
            Return False
        End If
        ' dst is reset, so earlier content is discarded. When src is Nothing, False is returned
        ' and dst is left untouched.
        dst = ""
        lastIndex = src.Length - 1
        For i = 0 To lastIndex
            c = src.Chars(i)
            If c = ControlChars.Tab Then
                dst &= "\"
                dst &= "t"
            ElseIf c = ControlChars.Lf Then
                dst &= "\"
                dst &= "n"
            ElseIf c = ControlChars.Cr Then
                dst &= "\"
                dst &= "r"
            ElseIf c = ControlChars.NullChar Then
                dst &= "\"
                dst &= "0"
            ElseIf c = "\"c Then
                ' The backslash is doubled so that convertStringBack can tell a literal backslash
                ' from the start of an escape.
                dst &= "\"
                dst &= "\"
            Else
                dst &= src.Chars(i)
            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' 反转换转义字符为原空白字符
    ''' </summary>
    ''' <param name="src">源字符串</param>
    ''' <param name="dst">目标字符串</param>
    ''' <returns>转换是否成功</returns>
    ''' <remarks></remarks>
    Public Function convertStringBack(ByRef src As String, ByRef dst As String) As Boolean
        Dim i As Integer
        Dim lastIndex As Integer
        Dim c As Char = ChrW(0)
        If src Is Nothing Then
            Return False
        End If
        dst = ""
        lastIndex = src.Length - 1
        For i = 0 To lastIndex
            If src.Chars(i) = "\"c And i < lastIndex Then
                ' Raising i inside the For makes the loop step over the escape letter. Input is
                ' expected in the form that convertString writes, where every backslash is
                ' followed by t, r, n, 0 or a backslash. A backslash followed by any other
                ' character is dropped together with that character; a lone backslash at the
                ' end is kept as it is.
                i += 1
                c = src.Chars(i)
                If c = "t"c Then
                    dst &= vbTab
                ElseIf c = "r"c Then
                    dst &= vbCr
                ElseIf c = "n"c Then
                    dst &= vbLf
                ElseIf c = "0"c Then
                    dst &= vbNullChar
                ElseIf c = "\"c Then
                    dst &= "\"
                End If
            Else
                dst &= src.Chars(i)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' 将一个tick值转换为毫秒数<br/>
    ''' </summary>
    ''' <param name="ticks">Object.getticks()函数返回的tick数</param>
    ''' <returns>对应的毫秒数</returns>
    ''' <remarks></remarks>
    Public Function ticksToMilliseconds(ByVal ticks As Long) As Long
        ' One tick is 100 ns, so there are 10000 ticks per millisecond. The \ division truncates:
        ' 25000 ticks give 2 ms.
        Return ticks \ 10000
    End Function

    ''' <summary>
    ''' 把毫秒数转变为tick数<br/>
    ''' </summary>
    ''' <param name="ms">毫秒数</param>
    ''' <returns>返回tick数</returns>
    ''' <remarks></remarks>
    Public Function millisecondsToTicks(ByVal ms As Integer) As Long
        ' The value is widened to Long before the multiply, so even Integer.MaxValue milliseconds
        ' fits.
        Dim ticks As Long = ms
        ticks *= 10000L
        Return ticks
    End Function

    ''' <summary>
    ''' 毫秒转秒
    ''' </summary>
    ''' <param name="ms">毫秒数</param>
    ''' <returns>返回秒数</returns>
    ''' <remarks></remarks>
    Public Function millisecondsToSeconds(ByVal ms As Integer) As Integer
        ' This truncates: 1999 ms gives 1 second.
        Return ms \ 1000
    End Function

    ''' <summary>
    ''' 秒转换为毫秒
    ''' </summary>
    ''' <param name="s">秒数</param>
    ''' <returns>返回毫秒数</returns>
    ''' <remarks></remarks>
    Public Function secondsToMilliseconds(ByVal s As Integer) As Integer
        ' This is Integer multiplication: s beyond about ±2147483 overflows Int32.
        Return s * 1000
    End Function

    ''' <summary>
    ''' 判断一个字符串是不是空的，不论是指针指向空还是空指针，一样处理
    ''' </summary>
    ''' <param name="str">字符串</param>
    ''' <returns>空则返回成立</returns>
    ''' <remarks></remarks>
    Public Function isemptystring(ByRef str As String) As Boolean
        ' The VB = operator treats Nothing as equal to "", so the non-short-circuit Or does not
        ' fail when str is Nothing.
        If str Is Nothing Or str = "" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' 以字符串方式指定一类字符，函数会删掉任何一个匹配的字符<br/>
    ''' 如果指定的字符串为 Nothing，函数会强行返回失败状态，但是 str 参数仍然对象
    ''' </summary>
    ''' <param name="str">被修改的字符串指针</param>
    ''' <param name="kicks">欲删除的一类字符</param>
    ''' <returns>若函数会强行返回false，否则返回true</returns>
    ''' <remarks></remarks>
    Public Function kickChars(ByRef str As String, ByRef kicks As String) As Boolean
        Dim i As Integer
        Dim r As Boolean = True

        ' With an empty or Nothing kicks, str is left unchanged and False is returned. A Nothing
        ' str has length 0, so it gives True.
        If isemptystring(kicks) Then
            r = False
        Else
            i = 0
            While i < strlen(str)
                If kicks.IndexOf(str.Chars(i)) <> -1 Then
                    str = str.Remove(i, 1)
                    ' Stepping back makes the next pass check the character that moved into
                    ' position i.
                    i -= 1
                End If
                i += 1
            End While

            r = True
        End If
        Return r
    End Function


    ''' <summary>
    ''' 把str左边的kickChars字符从str内去掉<br/>
    ''' 若str指针为Nothing或指向空，函数直接返回false<br/>
    ''' 若 kicks 指针指向空，函数会直接返回false<br/>
    ''' 第一个不被kicks包含的字符出现后整个函数完成<br/>
    ''' 这个方法使用正则表达式会更加快速简洁<br/>
    ''' </summary>
    ''' <param name="str">直接修改的字符串指针</param>
    ''' <param name="kickChars">被剔除的字符组合</param>
    ''' <returns>函数执行是否成功</returns>
    ''' <remarks></remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704")> _
    Public Function kickLeft(ByRef str As String, ByRef kickChars As String) As Boolean
        Dim i, strLength As Integer

        If isemptystring(str) Then
            Return False
        End If

        strLength = strlen(str)

        For i = 0 To strLength - 1
            ' After Exit For, i is the first character to keep. If every character is kicked, i
            ' ends at strLength and the result is "". kickChars must not be Nothing.
            If kickChars.IndexOf(str.Chars(i)) = -1 Then
                Exit For
            End If
        Next i

        If i > 0 Then
            str = strright(str, strLength - i)
        End If

        Return True
    End Function

    ''' <summary>
    ''' 把str右边的kickChars字符从str内去掉<br/>
    ''' 若str指针为Nothing或指向空，函数直接返回false<br/>
    ''' 第一个不被kicks包含的字符出现后整个函数完成<br/>
    ''' 这个方法使用正则表达式会更加快速简洁<br/>
    ''' </summary>
    ''' <param name="str">直接修改的字符串指针</param>
    ''' <param name="kickChars">被剔除的字符组合</param>
    ''' <returns>函数执行是否成功</returns>
    ''' <remarks></remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704")> _
    Public Function kickRight(ByRef str As String, ByRef kickChars As String) As Boolean
        Dim i, strLength As Integer

        If isemptystring(str) Then
            Return False
        End If

        strLength = strlen(str)

        For i = strLength - 1 To 0 Step -1
            ' If every character is kicked, i ends at -1 and strleft returns "".
            If kickChars.IndexOf(str.Chars(i)) = -1 Then
                Exit For
            End If
        Next i

        If i + 1 < strLength Then
            str = strleft(str, i + 1)
        End If

        Return True
    End Function

    ''' <summary>
    ''' 删除左空白
    ''' </summary>
    ''' <param name="str">需要处理的指针</param>
    ''' <returns>函数正确执行时返回真</returns>
    ''' <remarks></remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704")> _
    Public Function kickLeftBlank(ByRef str As String) As Boolean
        Return kickLeft(str, defaultValue.spaceChars)
    End Function

    ''' <summary>
    ''' 删除右空白
    ''' </summary>
    ''' <param name="str">需要处理的指针</param>
    ''' <returns>函数正确执行时返回真</returns>
    ''' <remarks></remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704")> _
    Public Function kickRightBlank(ByRef str As String) As Boolean
        Return kickRight(str, defaultValue.spaceChars)
    End Function


    ''' <summary>
    ''' 同时删除左右的空白
    ''' </summary>
    ''' <param name="str">需要处理的指针</param>
    ''' <returns>函数正确执行返回真</returns>
    ''' <remarks></remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704")> _
    Public Function kickLeftRightBlank(ByRef str As String) As Boolean
        ' An all-blank string is trimmed to "" by the left pass. kickRightBlank then sees an empty
        ' string and returns False, even though str has already been changed.
        If Not kickLeftBlank(str) Then
            Return False
        End If
        If Not kickRightBlank(str) Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' 当前线程等到ms毫秒再执行
    ''' </summary>
    ''' <param name="ms">等待的毫秒数</param>
    ''' <remarks></remarks>
    Public Sub sleep(ByVal ms As Integer)
        ' Thread.Sleep(0) yields the time slice and Thread.Sleep(-1) waits forever, so only
        ' positive values are passed on. Zero and any negative value return at once.
        If ms > 0 Then
            Threading.Thread.Sleep(ms)
        End If
    End Sub

    ''' <summary>
    ''' 当前线程等待s秒再执行
    ''' </summary>
    ''' <param name="s">等待的秒数</param>
    ''' <remarks></remarks>
    Public Sub sleepSeconds(ByVal s As Integer)
        ' secondsToMilliseconds uses Integer arithmetic, so s above about 2147483 overflows.
        sleep(secondsToMilliseconds(s))
    End Sub


    ''' <summary>
    ''' 获取一个详细的时间格式化的字符串<br/>
    ''' 格式如下：星期三，2009年1月22，上午9时3分5秒
    ''' </summary>
    ''' <returns>字符串格式化时间</returns>
    ''' <remarks></remarks>
    Public Function longTime() As String
        ' The text follows the current culture's long date and time patterns.
        Return Now.ToLongDateString & ", " & Now.ToLongTimeString
    End Function

    ''' <summary>
    ''' 获取短的时间格式化字符串<br/>
    ''' 格式如下：一月 22, 2009 9:03:08
    ''' </summary>
    ''' <returns>字符串格式化时间</returns>
    ''' <remarks></remarks>
    Public Function shortTime() As String
        Return Now.ToString
    End Function

    ''' <summary>
    ''' 截短一个字符串
    ''' </summary>
    ''' <param name="str">字符串</param>
    ''' <param name="length">指示保留长度</param>
    ''' <remarks>
    ''' 过分长的数据，对内存不利
    ''' </remarks>
    Public Sub cutstring(ByRef str As String, ByVal length As Integer)
        ' Nothing becomes "". length must not be negative, or Substring fails.
        If str IsNot Nothing Then
            If str.Length > length Then
                str = str.Substring(0, length)
            End If
        Else
            str = ""
        End If
    End Sub

    ''' <summary>
    ''' 用一个特殊的分隔符合并一组字符串
    ''' </summary>
    ''' <param name="s">字符串数组</param>
    ''' <param name="seperator">分隔符号</param>
    ''' <returns>返回合并后的字符串</returns>
    ''' <remarks></remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704")> _
    Public Function strcombine(ByRef s() As String, ByRef seperator As String) As String
        Dim i As Integer
        Dim r As String = Nothing
        assert(s IsNot Nothing, "s() is nothing")
        If s.Length > 0 Then
            For i = 0 To s.Length - 2
                r &= s(i)
                r &= seperator
            Next
            ' When the For loop ends, i is s.Length - 1 (it stays 0 when the loop body never
            ' runs), so the last element is added without a trailing separator. {"a","b","c"} with
            ' "," gives "a,b,c", and an empty array gives Nothing. s must not be Nothing in
            ' release builds, where assert does nothing.
            r &= s(i)
        End If
        Return r
    End Function

    ''' <summary>
    ''' 截取str左边length个字符
    ''' </summary>
    ''' <param name="str">字符串指针</param>
    ''' <param name="length">长度</param>
    ''' <returns>截取后的字符串</returns>
    ''' <remarks>不理解左边右边对于一般人很不自然，所以编写这个函数接口差不多</remarks>
    Public Function strleft(ByRef str As String, ByVal length As Integer) As String
        ' A Nothing str comes back as Nothing when length is positive, and as "" otherwise.
        If length > 0 Then
            If strlen(str) > length Then
                Return str.Substring(0, length)
            End If
            Return str
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' 获取字符串右边的length个字节
    ''' </summary>
    ''' <param name="str">字符串指针</param>
    ''' <param name="length">长度</param>
    ''' <returns>字符串右边</returns>
    ''' <remarks></remarks>
    Public Function strright(ByRef str As String, ByVal length As Integer) As String
        Dim len As Integer = strlen(str)

        If length <= 0 Then
            Return ""
        End If

        If length >= len Then
            Return str
        Else
            Return str.Substring(len - length)
        End If
    End Function

    ''' <summary>
    ''' 截取一个字符串，从第start开始的len个字符<br/>
    ''' 若stat为负，按照第 0 个字符计<br/>
    ''' 若len为负，截取到字符串最后<br/>
    ''' 若实际的起始位置超出字符串<br/>
    ''' 返回空串""
    ''' </summary>
    ''' <param name="str">截取的字符串引用</param>
    ''' <param name="start">起始位置，以0为第一个字符</param>
    ''' <param name="len">长度</param>
    ''' <returns>截取后返回的字符串</returns>
    ''' <remarks></remarks>
    Public Function strmid(ByRef str As String, ByVal start As Integer, Optional ByVal len As Integer = -1) As String
        Dim bound As Integer
        Dim r As String = Nothing

        bound = strlen(str)

        If start < 0 Then
            start = 0
        End If

        ' Only -1 means "to the end". Any other negative len gives "".
        If len = -1 Then
            len = bound
        End If

        If Not (start < bound AndAlso len > 0) Then
            r = ""
        ElseIf start + len <= bound Then
            r = str.Substring(start, len)
        ElseIf start + len > bound Then
            ' When start + len runs past the end, the whole tail from start is returned: "abcdef",
            ' 4, 10 gives "ef".
            r = strright(str, bound - start)
        End If

        Return r
    End Function

    Private Sub copyNoneClone(Of valueT)(ByRef this As valueT, ByRef that As valueT)
        this = that
    End Sub

    Private Sub copyClone(Of valueT)(ByRef this As valueT, ByRef that As valueT)
        this = DirectCast(that, ICloneable).Clone
        assert(this IsNot Nothing, "clone copy failed, memory limited?")
    End Sub

    Private Function isCloneable(Of valueT)(ByRef this As valueT) As Boolean
        Dim cloneable As Type

        If this IsNot Nothing Then
            ' The True argument makes the interface-name match case-insensitive.
            cloneable = this.GetType.GetInterface("ICloneable", True)
            Return cloneable IsNot Nothing
        End If
        Return False
    End Function

    Public Sub copy(Of valueT)(ByRef this As valueT, ByRef that As valueT)
        ' The runtime type of that decides the path: a value that implements ICloneable is copied
        ' through Clone, and anything else, including Nothing, is assigned.
        If isCloneable(that) Then
            copyClone(this, that)
        Else
            copyNoneClone(this, that)
        End If
    End Sub

    ''' <summary>
    ''' 获取真实类 valueT 的实例
    ''' </summary>
    ''' <typeparam name="valueT">值类型</typeparam>
    ''' <returns>返回一个对象</returns>
    ''' <remarks></remarks>
    Public Function alloc(Of valueT)() As Object
        ' Any exception, including one thrown by the constructor, is swallowed and r stays
        ' Nothing.
        On Error Resume Next

        Dim r As Object = Nothing
        Dim t As Type = Nothing
        Dim arg(-1) As Object

        Dim constructors() As Reflection.ConstructorInfo = Nothing
        t = GetType(valueT)

        If t IsNot Nothing Then
            ' Only public constructors are returned, and the first one in the array is used. A
            ' value type without a declared constructor returns none and gives Nothing.
            constructors = t.GetConstructors
            If constructors IsNot Nothing Then
                If constructors.Length > 0 Then
                    ' Every constructor parameter gets Nothing. For zero parameters, ReDim to -1
                    ' leaves an empty array.
                    ReDim arg(constructors(0).GetParameters.Length - 1)
                    r = constructors(0).Invoke(arg)
                    assert(r IsNot Nothing, "allocate of type " & t.FullName & " failed")
                Else
                    r = Nothing
                End If
            Else
                r = Nothing
            End If
        Else
            r = Nothing
        End If
        Return r
    End Function

    ''' <summary>
    ''' 交换两个对象
    ''' </summary>
    ''' <typeparam name="valueT">元素类型</typeparam>
    ''' <param name="this">左值</param>
    ''' <param name="that">右值</param>
    ''' <remarks></remarks>
    Public Sub swap(Of valueT)(ByRef this As valueT, ByRef that As valueT)
        Dim v As valueT = Nothing
        v = this
        this = that
        that = v
    End Sub

    ''' <summary>
    ''' 获取字符串长度，空指针或者""视为长度0
    ''' </summary>
    ''' <param name="input">输入的字符串</param>
    ''' <returns>返回字符串的长度</returns>
    ''' <remarks></remarks>
    Public Function strlen(ByRef input As String) As Integer
        If isemptystring(input) Then
            Return 0
        End If
        Return input.Length
    End Function

    ''' <summary>
    ''' 判断字符串是否相同<br/>
    ''' 空字符串和空串同等对待<br/>
    ''' 如果 start 大于两字符串的长度会返回不相同<br/>
    ''' 如果 len 是0，函数会返回相同，如果其他的条件下，初值和len有负值的关系，函数也可能返回相同
    ''' </summary>
    ''' <param name="input1">第一个字符串</param>
    ''' <param name="start1">指示从第一个字符串的哪个位置开始截取字符串的起点引用</param>
    ''' <param name="input2">第二个字符串</param>
    ''' <param name="start2">指示从第二个字符串的哪个位置开始截取字符串的起点的引用</param>
    ''' <param name="len">指示进行比较的长度</param>
    ''' <param name="careCase">是否关心大小写</param>
    ''' <returns>相同时返回true，不相同时返回false</returns>
    ''' <remarks></remarks>
    Public Function strsame(ByRef input1 As String, ByVal start1 As Integer, ByRef input2 As String, ByVal start2 As Integer, ByVal len As Integer, Optional ByVal careCase As Boolean = True) As Boolean
        ' len = 0 is checked before the strings, so it is True even for Nothing. Two empty or
        ' Nothing strings are equal whatever the starts and length.
        If len = 0 Then
            Return True
        End If

        If base.isemptystring(input1) And base.isemptystring(input2) Then
            Return True
        ElseIf base.isemptystring(input1) Or base.isemptystring(input2) Then
            Return False
        End If

        If start1 >= input1.Length Or start2 >= input2.Length Then
            Return False
        End If

        If careCase Then
            ' Each side goes through strmid, so a negative start is read as 0 and a range past the
            ' end is shortened. "bc" against "bcd" then compares unequal. String.Compare and
            ' ToLower follow the current culture.
            Return String.Compare(base.strmid(input1, start1, len), base.strmid(input2, start2, len)) = 0
        End If
        Return String.Compare(strmid(input1, start1, len).ToLower, strmid(input2, start2, len).ToLower) = 0
    End Function


    ''' <summary>
    ''' 判断字符串是否相同<br/>
    ''' 空字符串和空串同等对待<br/>
    ''' 如果 start 大于两字符串的长度会返回不相同<br/>
    ''' 如果 len 是0，函数会返回相同，如果其他的条件下，初值和len有负值的关系，函数也可能返回相同
    ''' </summary>
    ''' <param name="input1">第一个字符串</param>
    ''' <param name="start1">指示从第一个字符串的哪个位置开始截取字符串的起点引用</param>
    ''' <param name="len1">指示比较原字符串的长度</param>
    ''' <param name="input2">第二个字符串</param>
    ''' <param name="start2">指示从第二个字符串的哪个位置开始截取字符串的起点的引用</param>
    ''' <param name="len2">指示比较新字符串的长度</param>
    ''' <param name="careCase">是否关心大小写</param>
    ''' <returns>相同时返回true，不相同时返回false</returns>
    ''' <remarks></remarks>
    Public Function strsame(ByRef input1 As String, ByVal start1 As Integer, ByVal len1 As Integer, ByRef input2 As String, ByVal start2 As Integer, ByVal len2 As Integer, Optional ByVal careCase As Boolean = True) As Boolean
        ' Different lengths are unequal before any character is read.
        If len1 <> len2 Then
            Return False
        End If
        Return base.strsame(input1, start1, input2, start2, len1, careCase)
    End Function

    ''' <summary>
    ''' 判断字符串是否相同<br/>
    ''' 空字符串和空串同等对待<br/>
    ''' 如果 len 大于其中任何一个字符串的长度会返回不相同<br/>
    ''' 如果 len 是0，函数会返回相同
    ''' </summary>
    ''' <param name="input1">第一个字符串</param>
    ''' <param name="input2">第二个字符串</param>
    ''' <param name="len">指示进行比较的长度</param>
    ''' <param name="careCase">是否关心大小写</param>
    ''' <returns>相同时返回true，不相同时返回false</returns>
    ''' <remarks></remarks>
    Public Function strsame(ByRef input1 As String, ByRef input2 As String, ByVal len As Integer, Optional ByVal careCase As Boolean = True) As Boolean
        Return base.strsame(input1, 0, input2, 0, len, careCase)
    End Function


    ''' <summary>
    ''' 判断字符串是否相同<br/>
    ''' 空字符串和空串同等对待<br/>
    ''' 如果 len1 和 len2 不同会返回不相同<br/>
    ''' 如果 len1 是0，函数会返回相同
    ''' </summary>
    ''' <param name="input1">第一个字符串</param>
    ''' <param name="len1">指示原字符串的长度</param>
    ''' <param name="input2">第二个字符串</param>
    ''' <param name="len2">指示新字符串的长度</param>
    ''' <param name="careCase">是否关心大小写</param>
    ''' <returns>相同时返回true，不相同时返回false</returns>
    ''' <remarks></remarks>
    Public Function strsame(ByRef input1 As String, ByVal len1 As Integer, ByRef input2 As String, ByVal len2 As Integer, Optional ByVal careCase As Boolean = True) As Boolean
        Return base.strsame(input1, 0, len1, input2, 0, len2, careCase)
    End Function

    ''' <summary>
    ''' 判断字符串是否相同<br/>
    ''' 空字符串和空串同等对待<br/>
    ''' len1 和 len2 一定是相同长度的<br/>
    ''' 如果 len1 是0，函数会返回相同
    ''' </summary>
    ''' <param name="input1">第一个字符串</param>
    ''' <param name="input2">第二个字符串</param>
    ''' <param name="careCase">是否分辨大小写，默认分辨</param>
    ''' <returns>相同时返回true，不相同时返回false</returns>
    ''' <remarks></remarks>
    Public Function strsame(ByRef input1 As String, ByRef input2 As String, Optional ByVal careCase As Boolean = True) As Boolean
        ' Nothing and "" both have length 0 here, so they compare as equal.
        Return base.strsame(input1, 0, strlen(input1), input2, 0, strlen(input2), careCase)
    End Function

    ''' <summary>
    ''' 判断一个字符串是否为空字<br/>
    ''' 空白返回真
    ''' </summary>
    ''' <param name="c">字符</param>
    ''' <returns>是空白返回真</returns>
    ''' <remarks></remarks>
    Public Function isspace(ByVal c As Char) As Boolean
        Return defaultValue.spaceChars.IndexOf(c) <> -1
    End Function

    ''' <summary>
    ''' 判断一个字符是否在 ASCII 的范围内
    ''' </summary>
    ''' <param name="c">判断的字符</param>
    ''' <returns>在 ASCII 范围内返回真</returns>
    ''' <remarks></remarks>
    Public Function isasciifit(ByVal c As Char) As Boolean
        Return c <= ChrW(127) And c >= ChrW(0)
    End Function

    ''' <summary>
    ''' 判断一个字符是否在扩展 ASCII 的范围内
    ''' </summary>
    ''' <param name="c">被判断的字符</param>
    ''' <returns>在扩展 ASCII 中返回真</returns>
    ''' <remarks></remarks>
    Public Function isasciiextendfit(ByVal c As Char) As Boolean
        ' Unlike ChrW, Chr maps 255 through the current ANSI code page, so the upper bound is
        ' whatever character that code page assigns to byte 255.
        Return c <= Chr(255) And c >= ChrW(0)
    End Function

    ''' <summary>
    ''' 判断是左括号
    ''' </summary>
    ''' <param name="c">欲判断的字符</param>
    ''' <returns>是返回真</returns>
    ''' <remarks></remarks>
    Public Function isleftbracket(ByVal c As Char) As Boolean
        ' Each bracket is at the same position as its partner in isrightbracket, full-width first
        ' and then ASCII.
        Return defaultValue.leftBrackets.IndexOf(c) <> -1
    End Function

    ''' <summary>
    ''' 判断是右括号
    ''' </summary>
    ''' <param name="c">欲判断的字符</param>
    ''' <returns>是返回真</returns>
    ''' <remarks></remarks>
    Public Function isrightbracket(ByVal c As Char) As Boolean
        Return defaultValue.rightBrackets.IndexOf(c) <> -1
    End Function

    ''' <summary>
    ''' 判断是括号（包含全角半角）
    ''' </summary>
    ''' <param name="c">被判定的字符</param>
    ''' <returns>是则返回真</returns>
    ''' <remarks></remarks>
    Public Function isbracket(ByVal c As Char) As Boolean
        Return base.isleftbracket(c) Or base.isrightbracket(c)
    End Function

    ''' <summary>
    ''' 判断是数字<br/>
    ''' 错误编写，ISNUMERIC 能够判断小数，这里的实现方法根本不能做任何正经事情
    ''' </summary>
    ''' <param name="c">欲判断的字符</param>
    ''' <returns>是数字返回真</returns>
    ''' <remarks></remarks>
    Public Function isdigit(ByVal c As Char) As Boolean
        ' This covers only ASCII and full-width digits. Signs and decimal points are not digits
        ' here.
        Return defaultValue.digits.IndexOf(c) <> -1
    End Function

    ''' <summary>
    ''' 判断字符串形式是否内全是同一种形式的字符
    ''' </summary>
    ''' <param name="str">欲判断的字符串</param>
    ''' <param name="f">判断的类型</param>
    ''' <returns>串 str 是否包含 f 一种形式的所有元素</returns>
    ''' <remarks></remarks>
    Public Function strform(ByRef str As String, ByRef f As base.charCheck) As Boolean
        Dim i As Integer = 0
        Dim strLength As Integer = 0

        If Not base.isemptystring(str) Then
            strLength = base.strlen(str)

            For i = 0 To strLength - 1
                If Not f(str.Chars(i)) Then
                    Exit For
                End If
            Next i
        End If

        ' The loop leaves i at the first failing character, or at strLength when all of them pass.
        ' An empty or Nothing string therefore gives True.
        Return i = strLength
    End Function

    ''' <summary>
    ''' 判断字符串内是否包含一些一种形式字符
    ''' </summary>
    ''' <param name="str">欲判断的字符串</param>
    ''' <param name="f">判断的类型</param>
    ''' <returns>串 str 是否包含 f 一种字符元素</returns>
    ''' <remarks></remarks>
    Public Function strcont(ByRef str As String, ByRef f As base.charCheck) As Boolean
        Dim i As Integer = 0
        Dim strLength As Integer = 0

        If Not base.isemptystring(str) Then
            strLength = base.strlen(str)

            For i = 0 To strLength - 1
                If f(str.Chars(i)) Then
                    Exit For
                End If
            Next i
        End If

        ' Here an empty or Nothing string gives False, because no character can match.
        Return i < strLength
    End Function

    ''' <summary>
    ''' 替换该位置字符串，不能完全替换的函数失败
    ''' </summary>
    ''' <param name="str">欲修改的字符串指针</param>
    ''' <param name="index">欲修改的位置</param>
    ''' <param name="s">修改后的内容</param>
    ''' <returns>成功执行的时候为真</returns>
    ''' <remarks></remarks>
    Public Function strrplc(ByRef str As String, ByVal index As Integer, ByRef s As String) As Boolean
        '为了提高效率, 把长度存取在局部变量中
        If Not base.isemptystring(str) Then
            Dim len As Integer = strlen(str)
            If len > index Then
                ' The characters of s overwrite str from index on, and str grows when s runs past
                ' the end. "abcdef" at 2 with "XY" gives "abXYef".
                str = strleft(str, index) & s & strmid(str, index + strlen(s))
                Return True
            ElseIf len = index Then
                str &= s
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' 重复输出一个字符串若干次
    ''' </summary>
    ''' <param name="str">需要重复的字符串</param>
    ''' <param name="repeat">重复的次数</param>
    ''' <returns>算子的数量=重复次数的字符串</returns>
    ''' <remarks></remarks>
    Public Function strrept(ByRef str As String, ByVal repeat As Integer) As String
        Dim r As String = ""

        While repeat > 0
            ' A zero or negative repeat gives "".
            r &= str
            repeat -= 1
        End While

        Return r
    End Function

#End Region
#Region "stream operation"
    ''' <summary>
    ''' 从一个阅读流读取数据到写流
    ''' </summary>
    ''' <param name="source">写入数据源</param>
    ''' <param name="dest">目标流</param>
    ''' <param name="length">长度</param>
    ''' <returns>返回值表示实际写入的数据，若写入失败返回-1</returns>
    ''' <remarks></remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1702")> _
    Public Function syncStream(ByRef source As IO.Stream, ByRef dest As IO.Stream, ByVal length As Long) As Long
        Dim buff As bytes = Nothing

        ' The whole source is read into one buffer and then written in a single call, so memory
        ' use grows with the source length.
        If readStream(source, buff) Then
            If writeStream(dest, buff) Then
                Return buff.size
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' 从一个阅读流读取数据到写流
    ''' </summary>
    ''' <param name="readStream">阅读流</param>
    ''' <param name="writeStream">写入流</param>
    ''' <returns>写入成功，且返回值和实际字节数一致返回真</returns>
    ''' <remarks></remarks>
    Public Function syncStream(ByRef readStream As IO.Stream, ByRef writeStream As IO.Stream) As Boolean
        Return syncStream(readStream, writeStream, readStream.Length) = readStream.Length
    End Function

    ''' <summary>
    ''' 读取一个流，并且把buff修改为指向相匹配的字符串的指针
    ''' </summary>
    ''' <param name="stream">输入的流</param>
    ''' <param name="buff">输出的缓冲字符</param>
    ''' <param name="length">读取长度</param>
    ''' <returns>函数是否正确执行，返回读取的字符数</returns>
    ''' <remarks></remarks>
    Public Function readStream(ByRef stream As IO.Stream, ByRef buff As bytes, ByVal length As Long) As Long
        If stream Is Nothing Then
            Return -1
        End If

        If buff Is Nothing Then
            buff = New bytes
        End If

        buff.size = stream.Length

        ' Read starts at the current position and may return fewer bytes than requested. The
        ' source should be positioned at its start.
        Return stream.Read(buff.data, 0, stream.Length)
    End Function

    ''' <summary>
    ''' 读取一个流，并且把buff修改为指向相匹配的字符的指针
    ''' </summary>
    ''' <param name="stream">输出的文件流</param>
    ''' <param name="buff">相匹配的字符串缓冲</param>
    ''' <returns>函数是否正确执行，返回读取的字符数</returns>
    ''' <remarks></remarks>
    Public Function readStream(ByRef stream As IO.Stream, ByRef buff As bytes) As Boolean
        ' This is True only when a single Read returned the full stream length.
        Return readStream(stream, buff, stream.Length) = stream.Length
    End Function

    ''' <summary>
    ''' 写入相匹配的字节数组到目标流
    ''' </summary>
    ''' <param name="stream">写入流的指针</param>
    ''' <param name="buff">目标缓冲字符串</param>
    ''' <returns>函数是否正确执行，字节数指示写入比特数</returns>
    ''' <remarks></remarks>
    Public Function writeStream(ByRef stream As IO.Stream, ByRef buff As bytes, ByVal length As Long) As Long
        '考虑写入失败的情况
        If buff Is Nothing Or stream Is Nothing Then
            Return -1
        End If

        ' Writing always starts at offset 0 and the target is then cut to length, so the earlier
        ' content of the target is replaced. The target must support Seek and SetLength.
        stream.Seek(0, IO.SeekOrigin.Begin)
        stream.Write(buff.data, 0, length)
        stream.SetLength(length)
        Return length
    End Function

    ''' <summary>
    ''' 写入相匹配的字节数组到目标流
    ''' </summary>
    ''' <param name="stream">写入流的指针</param>
    ''' <param name="buff">目标缓冲字符串</param>
    ''' <returns>函数是否正确执行，字节数指示写入比特数</returns>
    ''' <remarks></remarks>
    Public Function writeStream(ByRef stream As IO.Stream, ByRef buff As bytes) As Boolean
        Return writeStream(stream, buff, buff.size) = buff.size
    End Function

    ''' <summary>
    ''' 判断内有没有空的 Object，返回最小的有空元素的偏移量
    ''' </summary>
    ''' <param name="ins">元素指针数组</param>
    ''' <param name="start">开始检测的位置</param>
    ''' <param name="end">发送检测的位置</param>
    ''' <returns>最小元素的位置，返回与 end 相同表示没有空元素</returns>
    ''' <remarks></remarks>
    Public Function containNothing(ByRef ins() As Object, ByVal start As Integer, ByVal [end] As Integer) As Boolean
        Dim i As Integer

        For i = start To [end] - 1
            If ins(i) Is Nothing Then
                Exit For
            End If
        Next
        ' i stops at the first Nothing, or ends at [end]. An empty range gives False.
        Return i < [end]
    End Function


    ''' <summary>
    ''' 判断内有没有已经到文件尾迹的 File stream
    ''' </summary>
    ''' <param name="readers">元素指针数组</param>
    ''' <param name="start">开始检测的位置</param>
    ''' <param name="end">发送检测的位置</param>
    ''' <returns>最小元素的位置，返回与 end 相同表示没有空元素</returns>
    ''' <remarks></remarks>
    Public Function containEndOfStream(ByRef readers() As IO.StreamReader, ByVal start As Integer, ByVal [end] As Integer) As Boolean
        Dim i As Integer

        For i = start To [end] - 1
            ' Every element in the range must be non-Nothing.
            If readers(i).EndOfStream Then
                Exit For
            End If
        Next
        Return i < [end]
    End Function
#End Region
#Region "string"
    ''' <summary>
    ''' 剔除尾巴的换行/回车符号如果存在的话
    ''' </summary>
    ''' <param name="str">字符串指针</param>
    ''' <remarks></remarks>
    Public Sub kickNewlineChar(ByRef str As String)
        Dim index As Integer

        If Not base.isemptystring(str) Then
            index = str.Length - 1
            ' Every trailing CR and LF is removed, in any order: "a" & vbCrLf & vbCrLf gives "a",
            ' and a string of only newlines gives "".
            While index >= 0 AndAlso (str.Chars(index) = ControlChars.Lf OrElse str.Chars(index) = ControlChars.Cr)
                index -= 1
            End While

            str = base.strleft(str, index + 1)
        End If
    End Sub


    ''' <summary>
    ''' 正则表达式 kick
    ''' </summary>
    ''' <param name="content">内容指针</param>
    ''' <param name="left">左边指针</param>
    ''' <param name="right">右边指针</param>
    ''' <returns>返回剔除后的字符串引用</returns>
    ''' <remarks></remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704")> _
    Public Function kickBetween(ByRef content As String, ByRef left As String, ByRef right As String) As String
        ' Nested left/right pairs are counted, so each removed region runs from an outermost left
        ' marker to the right marker that brings the depth back to 0. left and right must be
        ' non-empty: IndexOf with an empty marker returns offset itself, so offset would never
        ' move.
        Dim offset, found_left, found_right, count, contentLength As Integer
        Dim len_left, len_right As Integer
        Dim s As String = Nothing

        offset = 0
        found_left = 0
        found_right = 0
        count = 0
        contentLength = base.strlen(content)

        len_left = base.strlen(left)
        len_right = base.strlen(right)

        While (offset < contentLength)
            found_left = content.IndexOf(left, offset)
            found_right = content.IndexOf(right, offset)

            ' A left marker opens a level when it comes before the next right marker, or at any
            ' time when no level is open. While found_right is -1, found_left < found_right is
            ' false, so a left marker then counts only at depth 0. Only text read at depth 0 is
            ' kept. For example, "a(b(c)d)e" with "(" and ")" gives "ae". A right marker with no
            ' level open is kept as text: "a)b" stays "a)b".
            If (found_left < found_right Or count = 0) And found_left <> -1 Then
                If count = 0 Then
                    s &= base.strmid(content, offset, found_left - offset)
                End If
                count += 1
                offset = found_left + len_left
            ElseIf found_right <> -1 And count > 0 Then
                count -= 1
                offset = found_right + len_right
            Else
                Exit While
            End If
        End While

        ' The tail is appended only when every opened level was closed. With an unclosed left
        ' marker everything after it is dropped: "a(b" gives "a".
        If offset < contentLength And count = 0 Then
            s &= base.strmid(content, offset, contentLength - offset)
        End If

        ' The result is also written back through the ByRef content. A Nothing or empty content
        ' comes back as Nothing, because s is never appended to.
        content = s
        Return content
    End Function

    ''' <summary>
    ''' 上述函数的短路版本<br/>
    ''' 当字符串是unicode转码字体的时候使用
    ''' </summary>
    ''' <param name="hex">转移字符串</param>
    ''' <returns>转换后的字符</returns>
    ''' <remarks></remarks>
    Public Function hextochar(ByRef hex As String) As Char
        ' The text is parsed as hexadecimal, so "41" gives "A". Values above &HFFFF do not fit a
        ' Char and make Convert.ToChar throw.
        Return Convert.ToChar(Convert.ToInt32(hex, 16))
    End Function

    ''' <summary>
    ''' c风格的字符串转换
    ''' </summary>
    ''' <param name="v">字节数组</param>
    ''' <returns>一个vb的字符串实例</returns>
    ''' <remarks></remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704")> _
    Public Function cstring(ByRef v() As Byte) As String
        Dim r As String = Nothing
        Dim i As Integer

        i = 0
        ' Reading stops at the first zero byte or at the end of the array. Each byte goes through
        ' Chr, so the current ANSI code page decides the character. {72,105,0,88} gives "Hi", and
        ' a leading zero gives Nothing.
        While i < v.Length AndAlso v(i) <> 0
            r &= Chr(v(i))
            i += 1
        End While

        Return r
    End Function

    ''' <summary>
    ''' 关闭一个流操作
    ''' </summary>
    ''' <typeparam name="t">流类型</typeparam>
    ''' <param name="oper">流操作器</param>
    ''' <returns>操作是否成功</returns>
    ''' <remarks></remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704")> _
    Public Function closestream(Of t)(ByRef oper As t) As Boolean
        '完全不是很理解 .net 的流，无论那里都一模一样不好用
        '不过真的好理解的话或许也能写一个，我的流才是最好的流（不止是流，任何数据结构都一样）
        Dim r As Boolean = True
        Dim stream As IO.Stream
        If oper IsNot Nothing Then
            If TypeOf oper Is IO.StreamWriter Then
                With DirectCast(CObj(oper), IO.StreamWriter)
                    stream = .BaseStream
                    ' The writer and its base stream are flushed before Close (a closed stream
                    ' cannot be flushed) so that buffered text reaches the file.
                    .Flush()
                    stream.Flush()
                    .Close()
                    stream.Close()
                    .Dispose()
                    stream.Dispose()
                End With
                r = True
            ElseIf TypeOf oper Is IO.StreamReader Then
                With DirectCast(CObj(oper), IO.StreamReader)
                    stream = .BaseStream
                    .Close()
                    stream.Close()
                    .Dispose()
                    stream.Dispose()
                End With
                r = True
            Else
                ' Types other than StreamWriter and StreamReader are not closed and give False.
                r = False
            End If
        Else
            r = False
        End If
        Return r
    End Function

    ''' <summary>
    ''' 判断两个字符是否相同
    ''' </summary>
    ''' <param name="c1">第一个字符</param>
    ''' <param name="c2">第二个字符</param>
    ''' <param name="carecase">是否大小写敏感</param>
    ''' <returns>是否相同的返回值</returns>
    ''' <remarks></remarks>
    Public Function charsame(ByVal c1 As Char, ByVal c2 As Char, Optional ByVal carecase As Boolean = True) As Boolean
        If carecase Then
            Return c1 = c2
        End If
        Return Char.ToLower(c1) = Char.ToLower(c2)
    End Function

    ''' <summary>
    ''' levenshtein 距离算法
    ''' </summary>
    ''' <typeparam name="t">元素类型</typeparam>
    ''' <param name="s1">源串引用</param>
    ''' <param name="s2">目标串引用</param>
    ''' <returns>levenshtein 距离</returns>
    ''' <remarks></remarks>
    Public Function levenshtein(Of t As IComparable)(ByRef s1() As t, ByRef s2() As t) As Integer
        Dim M(,) As Integer = Nothing
        Dim r As Integer = levenshtein(s1, s2, M)
        ' M is replaced by an empty array, so the table filled by the call is no longer
        ' referenced.
        ReDim M(-1, -1)
        Return r
    End Function

    ''' <summary>
    ''' levenshtein 距离算法，M 返回填好的距离表，M(i, j) 是 s1 的前 i 个元素到 s2 的前 j 个元素的距离
    ''' </summary>
    Public Function levenshtein(Of t As IComparable)(ByRef s1() As t, ByRef s2() As t, ByRef M(,) As Integer) As Integer
        Dim n1 As Integer = If(s1 Is Nothing, 0, s1.Length)
        Dim n2 As Integer = If(s2 Is Nothing, 0, s2.Length)
        ReDim M(n1, n2)
        For i As Integer = 0 To n1
            M(i, 0) = i
        Next
        For j As Integer = 0 To n2
            M(0, j) = j
        Next
        For i As Integer = 1 To n1
            For j As Integer = 1 To n2
                M(i, j) = min(min(M(i - 1, j), M(i, j - 1)) + 1, _
                              M(i - 1, j - 1) + If(s1(i - 1).CompareTo(s2(j - 1)) = 0, 0, 1))
            Next
        Next
        Return M(n1, n2)
    End Function

    ''' <summary>
    ''' 编辑距离<br/>
    ''' 是指两个字串之间，由一个转成另一个所需的最少编辑操作次数。<br/>
    ''' 许可的编辑操作包括将一个字符替换成另一个字符，插入一个字符，删除一个字符。<br/>
    ''' 编辑距离越大，表示两个字符串的差异越大。
    ''' </summary>
    ''' <param name="s1">原字符串</param>
    ''' <param name="s2">目标字符串</param>
    ''' <param name="carecase">是否大小写敏感</param>
    ''' <returns>两个串的编辑距离</returns>
    ''' <remarks></remarks>
    Public Function editdist(ByRef s1 As String, ByRef s2 As String, Optional ByVal carecase As Boolean = True) As Integer
        Dim c1() As Char = Nothing
        Dim c2() As Char = Nothing
        If carecase Then
            c1 = s1.ToCharArray
            c2 = s2.ToCharArray
            Return levenshtein(c1, c2)
        End If
        ' Both strings are lowercased with the current culture. Neither string may be Nothing.
        c1 = s1.ToLower.ToCharArray
        c2 = s2.ToLower.ToCharArray
        Return levenshtein(c1, c2)
    End Function

    ''' <summary>
    ''' 长度距离，两个字符串的长度相差多少<br/>
    ''' 相当于寄存器的移位，假设a1.b1，b1移到a1（简单利用汇编语句<code>shl a1,b1</code>）的时候需要多少移位次数
    ''' </summary>
    ''' <param name="s1">原字符串</param>
    ''' <param name="s2">目标字符串</param>
    ''' <returns>字符串长度离</returns>
    ''' <remarks></remarks>
    Public Function lendist(ByRef s1 As String, ByRef s2 As String) As Integer
        ' Nothing counts as length 0: "abc" against Nothing gives 3.
        Return abs(base.strlen(s1) - base.strlen(s2))
    End Function

    ''' <summary>
    ''' 返回一个字符串种一共含有多少特定的联系字符<br/>
    ''' 这个函数用于去除多余的vbnewline在代码里面<br/>
    ''' 正确地 string 的 count 应该带有第四个参数，重载后面的所有参数<br/>
    ''' </summary>
    ''' <param name="s">字符串引用</param>
    ''' <param name="c">特殊字符</param>
    ''' <returns>特殊字符的出现次数</returns>
    ''' <remarks></remarks>
    Public Function strchrcount(ByRef s As String, ByVal c As Char) As Integer
        Dim count, pos As Integer

        count = -1
        pos = -1

        Do
            count += 1
            ' count starts at -1 and is also raised on the final, failed search, so it ends equal to
            ' the number of hits. For example, "a,b,c" with "," finds 1 and 3, then -1, which
            ' gives 2. s must not be Nothing.
            pos = s.IndexOf(c, pos + 1)
        Loop Until pos = -1

        Return count
    End Function

    ''' <summary>
    ''' 返回一个字符串种一共含有多少 f 内的字符
    ''' </summary>
    ''' <param name="s">字符串引用</param>
    ''' <param name="f">字符集引用</param>
    ''' <returns>特殊字符的出现次数</returns>
    ''' <remarks></remarks>
    Public Function charsCount(ByRef s As String, ByRef f As String) As Integer
        Dim r As Integer = 0

        For i As Integer = 0 To strlen(s) - 1
            ' A character of s is counted once, however often it appears in f.
            If f.IndexOf(s.Chars(i)) <> -1 Then
                r += 1
            End If
        Next

        Return r
    End Function


    ''' <summary>
    ''' 把 \\t 这种形式转换为 \t 这样的形式，下面的类似操作同理<br/>
    ''' 右斜杠是指 \t \r \n \\ 这种形式<br/>
    ''' 反斜杠是指 \\t \\r \\n \\\\ 这种形式<br/>
    ''' </summary>
    ''' <param name="s">输入和输出的字符串引用</param>
    ''' <remarks></remarks>
    Public Sub transformRightSlash(ByRef s As String)
        Dim c As Char
        Dim i As Integer = 0

        ' The bound is length - 1 because an escape needs a following character. A backslash at
        ' the very end is left as it is, and only t, r, n and backslash are recognised.
        While i < base.strlen(s) - 1
            If s.Chars(i) = "\"c Then
                Dim flag As Boolean = True

                Select Case s.Chars(i + 1)
                    Case "t"c : c = ControlChars.Tab
                    Case "r"c : c = ControlChars.Cr
                    Case "n"c : c = ControlChars.Lf
                    Case "\"c : c = "\"c
                    Case Else : flag = False
                End Select

                If flag Then
                    ' After a replacement, i moves past the single new character, so the result is
                    ' never rescanned. The three characters \\t become \t (a backslash and a t),
                    ' not a tab.
                    s = base.strleft(s, i) & c & base.strmid(s, i + 2)
                End If
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' 参见 transformRightSlash
    ''' </summary>
    ''' <param name="s">输入输出的字符串引用</param>
    ''' <remarks></remarks>
    Public Sub transformBackSlash(ByRef s As String)
        base.transformRightSlash(s)
    End Sub

    ''' <summary>
    ''' 把 \\t 类似的转义序列逆转成正常的序列 \t<br/>
    ''' 这个函数是参考用的~~如果一个类 @1\@2 能转换为 @1\\@2，那么这个函数是用来反转换的<br/>
    ''' 示意代码：st2=st1:transformRightSlashBack(st2):assert(st1=st2)
    ''' </summary>
    ''' <param name="s">输入输出的转义序列</param>
    ''' <remarks></remarks>
    Public Sub transformRightSlashBack(ByRef s As String)
        Dim c As String
        Dim i As Integer = 0

        ' strlen is read again on every pass because each replacement makes s one character
        ' longer.
        While i < base.strlen(s)
            Dim flag As Boolean = True

            c = "\"
            Select Case s.Chars(i)
                Case ControlChars.Tab : c &= "t"
                Case ControlChars.Cr : c &= "r"
                Case ControlChars.Lf : c &= "n"
                Case "\"c : c &= "\"
                Case Else : flag = False
            End Select

            If flag Then
                s = strleft(s, i) & c & strmid(s, i + 1)
                ' strlen(c) - 1 = 1 skips the letter that was just inserted. Without it, the
                ' backslash inserted for "\" would be escaped again on the next pass.
                i += strlen(c) - 1
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' 参见 transformRightSlashBack
    ''' </summary>
    ''' <param name="s">输入输出的转义序列</param>
    ''' <remarks></remarks>
    Public Sub transformBackSlashBack(ByRef s As String)
        base.transformRightSlashBack(s)
    End Sub
#End Region
#Region "misc"

    ''' <summary>
    ''' 创建一个随机的guid
    ''' </summary>
    ''' <returns>返回字符串</returns>
    ''' <remarks></remarks>
    Public Function createGUID() As String
        Return Guid.NewGuid.ToString
    End Function


    ''' <summary>
    ''' 返回值为真时，返回true，否则返回false
    ''' </summary>
    ''' <typeparam name="t"></typeparam>
    ''' <param name="v"></param>
    ''' <param name="a"></param>
    ''' <param name="b"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 注意，不同的语言有正确实现短路，副作用型 ifelse 如下，没有短路功能<br/>
    '''    private static void Main(string[] args) {
    '''        Boolean c = true;
    '''        String res;
    '''        
    '''        res = ifelse(c, A() , B());
    '''    }
    '''
    ''' 应该采用以下代码<br/>
    '''    private static void Main(string[] args) {
    '''        Boolean c = true;
    '''        String res;
    '''        
    '''        if( c ){
    '''            res = A();
    '''        }
    '''        else {
    '''            res = B();
    '''        }
    '''    }
    ''' 当需要这个函数的时候，短路一定不是问题，否则根本不需要这个函数
    ''' </remarks>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704", MessageId:="t")> _
    Public Function ifelse(Of t)(ByVal v As Boolean, ByRef a As t, ByRef b As t) As t
        ' As with ifoper, both results are already evaluated when the call is made.
        If v Then
            Return a
        End If
        Return b
    End Function

    ''' <summary>
    ''' 输入一个行
    ''' </summary>
    ''' <param name="s">字符串引用</param>
    ''' <returns>从控制台获得的字符串</returns>
    ''' <remarks></remarks>
    Public Function inputline(ByRef s As String) As String
        ' The prompt is written without a newline, so input continues on the same line.
        Console.Write(s)
        Return Console.ReadLine
    End Function

    ''' <summary>
    ''' 显示一个内存尺寸
    ''' </summary>
    ''' <param name="input">输入的尺寸</param>
    ''' <param name="originalSizeSeperator">指示是否显示原始的大小，同时用这个作为分隔符</param>
    ''' <returns>内存尺寸字符串</returns>
    ''' <remarks></remarks>
    Public Function memorySizeDisplay(ByVal input As Long, Optional ByRef originalSizeSeperator As String = "{}") As String
        Dim index As Integer = 0
        Dim rsize As Double = input
        Dim dotIndex As Integer
        Static units() As String = {"B", "KB", "MB", "GB", "TB"}

        ' The loop divides only while the value is strictly above 1024, so 1024 stays "1024B". It
        ' stops at TB, so larger sizes are shown as many TB.
        While rsize > 1024 AndAlso index < units.Length - 1
            rsize /= 1024
            index += 1
        End While

        ' Assigning to the function name sets the return value that is built up below.
        memorySizeDisplay = Convert.ToString(rsize)
        ' The text is cut to the point plus two digits, which truncates rather than rounds. For
        ' example, 1500000 becomes 1.430511474609375 and then "1.43MB". Only "."c is searched, so
        ' the cut depends on the current culture writing "." as the decimal separator.
        dotIndex = memorySizeDisplay.IndexOf("."c)
        If dotIndex <> -1 Then
            memorySizeDisplay = strleft(memorySizeDisplay, dotIndex + 3)
        End If
        memorySizeDisplay &= units(index)

        ' Only the first two characters of the separator are used, as the open and close marks
        ' around the raw byte count. With the default "{}", 1536 gives "1.5KB {1536}". A separator
        ' shorter than 2 characters, or Nothing, leaves the raw count out.
        If strlen(originalSizeSeperator) >= 2 Then
            memorySizeDisplay = memorySizeDisplay & " " & originalSizeSeperator.Chars(0) & Convert.ToString(input) & originalSizeSeperator.Chars(1)
        End If
    End Function
#End Region
End Module
