Imports System.IO

' 007_language: one test per job L1-L8, then the rules and error paths they rest on.
Public Class LanguageTests

    <Fact>
    Public Sub L1_textHelpers()
        Dim s As String = "  abc" & vbTab
        ' Trims spaces and tabs on both sides and returns True here; an all-blank string gives
        ' False and ends up empty.
        Check.True(kickLeftRightBlank(s)) : Check.Equal("abc", s)
        ' strmid counts from 0: start 2 of "abcdef" is "c", so three characters give "cde". A
        ' length past the end stops at "ef".
        Check.Equal("cde", strmid("abcdef", 2, 3)) : Check.Equal("ef", strmid("abcdef", 4, 10))
        Check.Equal("ab", strleft("abc", 2)) : Check.Equal("bc", strright("abc", 2))
        ' False as the third argument ignores case; the default compares exactly.
        Check.True(strsame("ABc", "abC", False)) : Check.False(strsame("ABc", "abC"))
        s = "a,b;c" : Check.True(kickChars(s, ",;")) : Check.Equal("abc", s)
        ' strrplc overwrites from index 2 instead of inserting, so the length stays 6.
        s = "abcdef" : Check.True(strrplc(s, 2, "XY")) : Check.Equal("abXYef", s)
        Check.Equal("ababab", strrept("ab", 3))
        ' Parentheses are counted as they nest, so the whole "(b(c)d)" goes.
        Check.Equal("ae", kickBetween("a(b(c)d)e", "(", ")"))
        Dim esc As String = Nothing, back As String = Nothing
        ' Backslash, tab, CR, LF and NUL each become a two-character escape, and convertStringBack
        ' reverses them.
        Check.True(convertString("a\" & vbTab & vbCrLf & vbNullChar, esc))
        Check.Equal("a\\\t\r\n\0", esc)
        Check.True(convertStringBack(esc, back)) : Check.Equal("a\" & vbTab & vbCrLf & vbNullChar, back)
        ' The characters ":", "*" and "?" are dropped from the name.
        s = "a:b*c?.txt" : fixFileName(s) : Check.Equal("abc.txt", s)
        Check.Equal("a,b,c", strcombine({"a", "b", "c"}, ","))
        ' 1536 / 1024 = 1.5, shown with the byte count in braces.
        Check.Equal("1.5KB {1536}", memorySizeDisplay(1536))
        Check.NotEqual(createGUID(), createGUID())
        ' "\t" becomes a tab and "\\" a single backslash; the Back form restores both.
        s = "x\ty\\" : transformRightSlash(s) : Check.Equal("x" & vbTab & "y\", s)
        transformRightSlashBack(s) : Check.Equal("x\ty\\", s)
    End Sub

    <Fact>
    Public Sub L2_signingAndDistances()
        Dim md5 = Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes("abc"))
        ' The short signature packs bytes 0, 4, 8 and 12 of the UTF-8 MD5 hash, from high to low,
        ' into one Integer.
        Check.Equal(CInt(md5(0)) << 24 Or CInt(md5(4)) << 16 Or CInt(md5(8)) << 8 Or md5(12), shortmd5signing("abc"))
        Check.Equal(signing("abc"), signing("ab" & "c"))
        ' For &H10002 the two 16-bit halves trade places, giving &H20001.
        Check.Equal(&H20001, signing(&H10002)) : Check.Equal(&H7FFFFFFF, signing(-32768))
        Dim M(,) As Integer = Nothing
        Check.Equal(3, levenshtein("kitten".ToCharArray(), "sitting".ToCharArray(), M))
        ' M(i, j) holds the distance between the first i characters of "kitten" and the first j of
        ' "sitting". "ki" to "si" is 1, nothing to all seven is 7, and M(6, 7) is the final 3.
        Check.Equal(1, M(2, 2)) : Check.Equal(7, M(0, 7)) : Check.Equal(3, M(6, 7))
        Check.Equal(3, levenshtein("kitten".ToCharArray(), "sitting".ToCharArray()))
        ' editdist with False ignores case; by default all three letters differ.
        Check.Equal(0, editdist("ABC", "abc", False)) : Check.Equal(3, editdist("ABC", "abc"))
        ' Nothing counts as empty, so the distance is the other string's length.
        Check.Equal(3, lendist("abc", Nothing))
    End Sub

    <Fact>
    Public Sub L3_copyAllocSwapMinMax()
        Dim src As New bytes(New Byte() {1, 2}), dst As bytes = Nothing
        copy(dst, src)
        ' Copying bytes gives a new object with equal data, while a plain Object is copied by
        ' reference.
        Check.NotSame(src, dst) : Check.Equal(src.data, dst.data)
        Dim o As Object = Nothing, so As New Object()
        copy(o, so) : Check.Same(so, o)
        Check.IsType(Of std.vector(Of Integer))(alloc(Of std.vector(Of Integer))())
        Dim a As Integer = 1, b As Integer = 2
        swap(a, b) : Check.Equal(2, a) : Check.Equal(1, b)
        ' ifoper picks the third argument when the condition is False.
        Check.Equal(1, min(a, b)) : Check.Equal(2, max(a, b))
        Check.Equal("y", ifoper(False, "x", "y"))
    End Sub

    <Fact>
    Public Sub L4_streams()
        Dim src As IO.Stream = New MemoryStream(New Byte() {1, 2, 3}), dst As IO.Stream = New MemoryStream()
        Check.True(syncStream(src, dst))
        Check.Equal(New Byte() {1, 2, 3}, DirectCast(dst, MemoryStream).ToArray())
        ' The second sync leaves dst holding only the new byte, so it replaces what dst had rather
        ' than appending to it.
        src = New MemoryStream(New Byte() {4}) : Check.True(syncStream(src, dst))
        Check.Equal(New Byte() {4}, DirectCast(dst, MemoryStream).ToArray())
        Dim f As String = Path.GetTempFileName()
        Try
            Dim w As New StreamWriter(f)
            w.Write("hi")
            ' closestream flushes the writer, so "hi" is in the file afterwards.
            Check.True(closestream(w))
            Check.Equal("hi", File.ReadAllText(f))
            Check.False(closestream(src))
            File.WriteAllBytes(f, New Byte() {7, 8, 9})
            Dim bs As New binaryStream(f, OpenAccess.Read, OpenShare.Shared)
            Dim buff(2) As Byte
            ' Seek returns the new position: one back from the end of three bytes is 2.
            Check.Equal(3L, bs.Length) : Check.Equal(2L, bs.Seek(-1, SeekOrigin.End))
            bs.Seek(1, SeekOrigin.Begin)
            ' The second Read asks for two bytes but only 9 is left, so it returns 1 and buff(2)
            ' stays 0.
            Check.Equal(1, bs.Read(buff, 0, 1)) : Check.Equal(1, bs.Read(buff, 1, 2))
            Check.Equal(New Byte() {8, 9, 0}, buff)
            ' Past the end Read gives 0 until a Seek moves back; what Write puts reads back.
            Check.Equal(0, bs.Read(buff, 0, 1))
            bs.Seek(0, SeekOrigin.Begin)
            Check.Equal(2, bs.Read(buff, 0, 2))
            bs = New binaryStream(f, OpenAccess.ReadWrite, OpenShare.Shared)
            bs.Seek(1, SeekOrigin.Begin)
            ' Writing two bytes at position 1 overwrites 8 and 9 and moves Position to 3.
            bs.Write(New Byte() {5, 6}, 0, 2)
            Check.Equal(3L, bs.Position)
            bs.Seek(0, SeekOrigin.Begin)
            Check.Equal(3, bs.Read(buff, 0, 3))
            Check.Equal(New Byte() {7, 5, 6}, buff)
            ' FileClose with no arguments closes every file opened through the Visual Basic file
            ' functions before the file is deleted.
            FileClose()
        Finally
            File.Delete(f)
        End Try
    End Sub

    <Fact>
    Public Sub L5_errorHandle()
        Dim f As String = Path.Combine(Path.GetTempPath(), "lt" & createGUID())
        Dim out As New StringWriter(), old As TextWriter = System.Console.Out
        Dim oldMode = errorHandle.errorHandle.mode
        System.Console.SetOut(out)
        Try
            ' initial changes f, adding ".errorHandle.log" to its end.
            errorHandle.errorHandle.initial(f)
            Check.EndsWith(".errorHandle.log", f)
            Dim m1 As String = "shown " & f, m2 As String = "silent " & f, m3 As String = "skipped " & f
            ' raiseError puts the type letter in front of the message, here "u, ".
            raiseError(errorHandle.displayMode.console, m1, errorHandle.errorType.unsupported)
            Check.StartsWith("u, ", m1)
            ' In silent mode, messages go only to the log.
            errorHandle.errorHandle.initial(errorHandle.displayMode.silent)
            raiseError(m2, errorHandle.errorType.warning)
            errorHandle.errorHandle.skipErrorType = "x"
            ' With skipErrorType set, the exception is kept off the console but is still logged.
            raiseError(errorHandle.displayMode.console, m3, errorHandle.errorType.exception)
            Dim shown As String = out.ToString()
            Check.Contains(m1, shown) : Check.DoesNotContain(m2, shown) : Check.DoesNotContain(m3, shown)
            ' The handler keeps the log open, so it is read with ReadWrite sharing, as UTF-16
            ' text.
            Using r As New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim log As String = New StreamReader(r, Text.Encoding.Unicode).ReadToEnd()
                Check.Contains(m1 & vbCrLf, log) : Check.Contains(m2, log) : Check.Contains(m3, log)
            End Using
            ' A write that fails (the device is full) still lets other threads log afterwards.
            Dim logfile = errorHandle.errorHandle.fileStream, freed As Boolean = False
            ' The test takes the mutex itself. A Mutex can be taken again by the thread that owns
            ' it, so raiseError on this thread is not blocked.
            errorHandle.errorHandle.mutex.WaitOne()
            ' Writes to /dev/full fail for lack of space, and a buffer of 1 makes the write reach
            ' the device at once.
            errorHandle.errorHandle.fileStream = New FileStream("/dev/full", FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
            Check.ThrowsAny(Of IOException)(Sub() raiseError(errorHandle.displayMode.silent, m1))
            errorHandle.errorHandle.fileStream = logfile : errorHandle.errorHandle.mutex.ReleaseMutex()
            ' Another thread can take the mutex within a second only if raiseError released its
            ' own hold when the write threw.
            Dim t As New Threading.Thread(Sub()
                                              freed = errorHandle.errorHandle.mutex.WaitOne(1000)
                                              If freed Then errorHandle.errorHandle.mutex.ReleaseMutex()
                                          End Sub)
            t.Start() : t.Join() : Check.True(freed)
        Finally
            ' The shared error settings and the console are put back so other tests see them
            ' unchanged.
            errorHandle.errorHandle.skipErrorType = ""
            errorHandle.errorHandle.mode = oldMode
            System.Console.SetOut(old)
            errorHandle.errorHandle.finalize()
            errorHandle.errorHandle.fileStream = Nothing
            File.Delete(f)
        End Try
    End Sub

    <Fact>
    Public Sub L6_bytesAndMemblock()
        Dim b As New bytes(New Byte() {1, 2, 3})
        ' Clone copies the bytes: changing b afterwards leaves the clone's first byte at 1.
        Dim c As Object = b.Clone()
        Check.IsType(Of bytes)(c)
        b(0) = 9 : Check.Equal(1, DirectCast(c, bytes)(0))
        Dim m As New memblock(Of Byte)(New Byte() {1, 2})
        ' + appends either an array or a single element, giving 1, 2, 3, 4.
        m = m + New Byte() {3} + CByte(4)
        Check.Equal(New Byte() {1, 2, 3, 4}, m.data)
        ' cut(1) drops the first element.
        m.cut(1) : Check.Equal(New Byte() {2, 3, 4}, m.data)
        ' An index past the end reads as 0.
        Check.Equal(0, m(5))
        ' A block that is a prefix of another is smaller. Otherwise the first differing element
        ' decides, so {1, 3} is greater than {1, 2, 0}.
        Check.True(New bytes(New Byte() {1, 2}).CompareTo(New bytes(New Byte() {1, 2, 0})) < 0)
        Check.True(New bytes(New Byte() {1, 3}).CompareTo(New bytes(New Byte() {1, 2, 0})) > 0)
        Check.True(New memblock(Of String)({"a", "b"}).CompareTo(New memblock(Of String)({"a", "c"})) < 0)
    End Sub

    <Fact>
    Public Sub L7_encodingNewlineCJKEnglishGraph()
        ' utf8 gives the same instance on each call.
        Check.Same(encoding.encoding.utf8(), encoding.encoding.utf8())
        Check.Equal(encoding.name.unicode, encoding.encoding.unicode().WebName)
        ' CR LF as UTF-16 little-endian bytes.
        Check.Equal(New Byte() {13, 0, 10, 0}, newline.newline.unicode().data)
        Check.True(language.CJKShare.isCJKHanzi("中"c)) : Check.False(language.CJKShare.isCJKHanzi("a"c))
        ' U+4E00, the first CJK unified ideograph, has index 0.
        Check.Equal(0UI, language.CJKShare.CJKHanziToIndex(ChrW(&H4E00)))
        ' Only letters and spaces pass; the digit in "c1" fails.
        Check.True(language.english.iswords(" ab  CD ")) : Check.False(language.english.iswords("ab c1"))
        ' Full-width letters turn into ASCII, while the full-width digit "１" stays.
        Dim s As String = "Ａｂ１" : language.english.sbc.sbc2dbc(s) : Check.Equal("Ab１", s)
        Dim f As String = Path.GetTempFileName()
        Try
            Dim img As Drawing.Image = New Drawing.Bitmap(3, 2)
            ' The saved PNG, read back, keeps its format and width.
            graphUtils.saveas(img, f, Drawing.Imaging.ImageFormat.Png)
            Using back As New Drawing.Bitmap(f)
                Check.Equal(Drawing.Imaging.ImageFormat.Png.Guid, back.RawFormat.Guid)
                Check.Equal(3, back.Width)
            End Using
        Finally
            File.Delete(f)
        End Try
    End Sub

    <Fact>
    Public Sub L8_controlsInForm()
        Using form As New Windows.Forms.Form()
            Dim box As New transparentRichTextBox()
            Dim web As New silentWebBrowser()
            form.Controls.Add(box) : form.Controls.Add(web)
            form.Show()
            box.Text = "shown"
            ' DoEvents runs pending messages so the controls get their handles.
            Windows.Forms.Application.DoEvents()
            Check.True(box.IsHandleCreated) : Check.Equal("shown", box.Text)
            ' CreateParams is protected, so it is read by reflection; &H20 is the Win32
            ' WS_EX_TRANSPARENT extended style.
            Dim cp = CType(GetType(transparentRichTextBox).GetProperty("CreateParams", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box), Windows.Forms.CreateParams)
            Check.Equal(&H20, cp.ExStyle And &H20)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub textRulesAtTheEdges()
        ' A negative start begins at 0, a negative length gives "", and a start past the end gives
        ' "".
        Check.Equal("ab", strmid("abc", -1, 2)) : Check.Equal("", strmid("abc", 1, -2)) : Check.Equal("", strmid("abc", 5))
        Check.Null(strleft(Nothing, 2)) : Check.Equal("", strright("abc", 0))
        ' An unclosed "(" removes everything after it, and a ")" with no opening one stays.
        Check.Equal("a", kickBetween("a(b", "(", ")"))
        Check.Equal("a)b", kickBetween("a)b", "(", ")")) : Check.Equal("ac)d", kickBetween("a(b)c)d", "(", ")"))
        ' Exactly 1024 stays in bytes, and an empty second argument drops the part in braces.
        Check.Equal("1024B {1024}", memorySizeDisplay(1024)) : Check.Equal("1.5KB", memorySizeDisplay(1536, ""))
        ' Joining nothing gives Nothing, not "".
        Check.Null(strcombine(New String() {}, ","))
        Dim s As String = "  "
        ' All the blanks are trimmed to "", yet the result is False.
        Check.False(kickLeftRightBlank(s)) : Check.Equal("", s)
        ' strrplc refuses index 5 on "abc", but index 3, the length, appends.
        s = "abc" : Check.False(strrplc(s, 5, "x")) : Check.True(strrplc(s, 3, "d")) : Check.Equal("abcd", s)
        ' An empty character list returns False, and Nothing and "" count as the same.
        Check.False(kickChars(s, "")) : Check.True(strsame(Nothing, ""))
        Dim back As String = Nothing
        ' An unknown escape "\q" is dropped, and a lone backslash at the end stays.
        Check.True(convertStringBack("a\qb", back)) : Check.Equal("ab", back)
        Check.True(convertStringBack("a\", back)) : Check.Equal("a\", back)
        Check.False(convertString(Nothing, back))
        ' Nothing counts as empty, so turning it into "ab" costs 2.
        Check.Equal(2, levenshtein(Nothing, "ab".ToCharArray()))
    End Sub

    <Fact>
    Public Sub errorTypeCharsAndAssert()
        Dim seen As New HashSet(Of Char)
        ' Each error type's letter starts the message, except other, which takes the letter passed
        ' in; no two types share a letter.
        For Each t As errorHandle.errorType In [Enum].GetValues(GetType(errorHandle.errorType))
            Dim msg As String = "m"
            raiseError(errorHandle.displayMode.silent, msg, t, "z"c)
            Check.Equal(If(t = errorHandle.errorType.other, "z"c, errorHandle.errorHandle.errorTypeChar(t)), msg(0))
            Check.True(seen.Add(errorHandle.errorHandle.errorTypeChar(t)))
        Next
        Dim oldMode = errorHandle.errorHandle.mode
        errorHandle.errorHandle.mode = errorHandle.displayMode.silent
        Try
            Dim a As String = Nothing, b As String = "kept"
            ' A failed assert puts a message with "c, " and "assert failed" into its argument; a
            ' passing one leaves its argument alone.
            base.assert(False, a) : base.assert(True, b)
            Check.StartsWith("c, ", a) : Check.Contains("assert failed", a) : Check.Equal("kept", b)
        Finally
            errorHandle.errorHandle.mode = oldMode
        End Try
    End Sub

    <Fact>
    Public Sub streamAndBlockErrorPaths()
        Dim b As bytes = Nothing, nostream As IO.Stream = Nothing
        ' A Nothing stream gives -1 from readStream and False from closestream.
        Check.Equal(-1L, readStream(nostream, b, 1)) : Check.False(closestream(nostream))
        Dim dst As IO.Stream = New MemoryStream()
        dst.Write(New Byte() {9, 9, 9}, 0, 3)
        ' Nothing bytes give -1 and write nothing.
        Check.Equal(-1L, writeStream(dst, b, 1))
        ' The write replaces the three 9s already in dst, leaving only 1.
        Check.True(writeStream(dst, New bytes(New Byte() {1})))
        Check.Equal(New Byte() {1}, DirectCast(dst, MemoryStream).ToArray())
        Dim m As New memblock(Of Byte)(New Byte() {1})
        ' Copying Nothing keeps the old data, and a write past the end at index 3 is ignored.
        m.copy(CType(Nothing, Byte())) : m(3) = 7 : Check.Equal(New Byte() {1}, m.data)
        m.clear() : Check.Equal(0, m.size)
        m += New Byte() {2} : Check.Equal(New Byte() {2}, m.data)
        ' += on a Nothing block makes a new block holding the byte.
        m = Nothing : m += CByte(5) : Check.Equal(New Byte() {5}, m.data)
    End Sub

End Class
