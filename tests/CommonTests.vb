Imports System.IO
Imports std

' 003_language: common, common2, stringFilter, configParser, configuration, htmlUtils, easyIME, winapi.
Public Class CommonTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own uniquely named folder under the temp path, so files written
    ''' by tests running side by side never collide.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "t003_" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Creates the folder before any test calls write; Dispose removes it along with everything
    ''' inside it.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Writes the text into the test folder and returns the full path, which the parser under test
    ''' then opens.
    ''' </summary>
    Private Function write(ByVal name As String, ByVal text As String) As String
        Dim f As String = Path.Combine(dir, name)
        File.WriteAllText(f, text)
        Return f
    End Function

    ''' <summary>
    ''' Picks the strsepar overload according to whether a quote string is given, and returns the
    ''' entities as an array; v starts as Nothing and the call fills it.
    ''' </summary>
    Private Shared Function sep(ByVal s As String, ByVal seperator As String, Optional ByVal surround As String = Nothing,
                                Optional ByVal ignoreEmpty As Boolean = False) As String()
        Dim v As vector(Of String) = Nothing
        If surround Is Nothing Then common.strsepar(s, seperator, v, ignoreEmpty) Else common.strsepar(s, seperator, v, surround, ignoreEmpty)
        Return v.dataSeries()
    End Function

    ' L18
    <Fact>
    Public Sub strrplc2AndStrseparSplitAndReplace()
        ' The pairs run one after another over the whole string. "ab" becomes "bb" after a->b,
        ' then "cc" after b->c, rather than the "bc" a single pass would give.
        Dim trans As New vector(Of pair(Of String, String))
        trans.push_back(pair.make_pair("a", "b"))
        trans.push_back(pair.make_pair("b", "c"))
        Dim s As String = "ab"
        common.strrplc2(s, trans)
        Check.Equal("cc", s)
        ' Inside quotes the separator is kept, and the quotes themselves are dropped from the
        ' entity.
        Check.Equal(New String() {"name", "a b", "c"}, sep("name ""a b"" c", " ", """"))
        ' Each character of ",;" separates on its own, and the plain overload keeps the empty
        ' entity after a trailing ";".
        Check.Equal(New String() {"a", "b", ""}, sep("a,b;", ",;"))
    End Sub

    <Fact>
    Public Sub strseparQuotesAndEmptyEntities()
        ' Two spaces in a row give an empty entity between them unless ignoreEmpty is True.
        Check.Equal(New String() {"a", "", "b"}, sep("a  b", " ", """"))
        Check.Equal(New String() {"a", "b"}, sep("a  b", " ", """", True))
        ' A pair of quotes with nothing inside also counts as an empty entity.
        Check.Equal(New String() {"a", "", "b"}, sep("a """" b", " ", """"))
        Check.Equal(New String() {"a", "b"}, sep("a """" b", " ", """", True))
        Dim v As vector(Of String) = Nothing
        ' Passing False as the last argument keeps the quotes in the entity.
        common.strsepar("""x y"" z", " ", v, """", False, False)
        Check.Equal(New String() {"""x y""", "z"}, v.dataSeries())
        ' With a quote string, a trailing separator adds no empty entity, unlike the plain
        ' overload.
        Check.Equal(New String() {"a", "b"}, sep("a b ", " ", """"))
        ' An unclosed quote runs to the end of the string and is dropped.
        Check.Equal(New String() {"ab"}, sep("""ab", " ", """"))
        ' Text just before an opening quote is an entity of its own.
        Check.Equal(New String() {"ab", "cd", "e"}, sep("ab""cd"" e", " ", """"))
        Check.Equal(New String() {"a", "b"}, sep("a,,b", ",", Nothing, True))
        ' Empty input still gives one empty entity, and an empty separator leaves the whole string
        ' as one entity.
        Check.Equal(New String() {""}, sep("", ","))
        Check.Equal(New String() {"a b"}, sep("a b", ""))
    End Sub

    <Fact>
    Public Sub common2ReplacesInPlaceAndSplits()
        Dim s As String = "aBc"
        ' Passing False lets "b" match "B"; the call without it leaves "aBc" untouched.
        common2.strrplc2(s, New pair(Of String, String)() {pair.make_pair("b", "xy")}, False)
        Check.Equal("axyc", s)
        s = "aBc"
        common2.strrplc2(s, New pair(Of String, String)() {pair.make_pair("b", "xy")})
        Check.Equal("aBc", s)
        Dim v As vector(Of String) = Nothing
        common2.strsepar("a,b;", ",;", v)
        Check.Equal(New String() {"a", "b", ""}, v.dataSeries())
        ' Text a pair writes is not searched again: doubling a quote ends.
        s = "a""b"
        ' The replacement runs on another task with a five-second limit. A replacement that kept
        ' finding its own output therefore fails the test instead of hanging it.
        Check.True(Threading.Tasks.Task.Run(Sub() common2.strrplc2(s, {pair.make_pair("""", """""")})).Wait(5000))
        Check.Equal("a""""b", s)
    End Sub

    ' L19
    <Fact>
    Public Sub fixFilterListLastDecidingFilterWins()
        Dim filters As New vector(Of String)
        filters.push_back("*.txt")
        filters.push_back("-a*")
        ' "B.TXT" matches "*.txt" without regard to case, and "-a*" decides nothing, so it passes.
        ' "A.TXT" is then turned down by "-a*", the later filter.
        Check.True(stringFilter.stringfilter.fixFilterList(filters, "B.TXT"))
        Check.False(stringFilter.stringfilter.fixFilterList(filters, "A.TXT"))
        ' With True, case counts: no filter decides on "B.TXT", and the list returns False.
        Check.False(stringFilter.stringfilter.fixFilterList(filters, "B.TXT", True))
        Check.True(common.fixFilterSet(filters, "b.txt", True))
    End Sub

    <Fact>
    Public Sub fixFilterSignsWildcardsAndCase()
        ' A minus filter that matches gives fixFalse; one that does not match decides nothing.
        Check.Equal(stringFilter.fixFalse, stringFilter.stringfilter.fixFilter("-a*", "abc"))
        Check.Equal(stringFilter.fixUndertermind, stringFilter.stringfilter.fixFilter("-a*", "bc"))
        Check.Equal(stringFilter.fixTrue, stringFilter.stringfilter.fixFilter("+a?c", "AbC"))
        ' "?" takes exactly one character, so "a?c" does not reach "ac".
        Check.Equal(stringFilter.fixUndertermind, stringFilter.stringfilter.fixFilter("a?c", "ac"))
        Check.Equal(stringFilter.fixUndertermind, stringFilter.stringfilter.fixFilter("a?c", "AbC", True))
        ' "*" can pass over earlier matches of the next character: in "abcb" it takes "abc" before
        ' the last "b".
        Check.Equal(stringFilter.fixTrue, stringFilter.stringfilter.fixFilter("*b", "abcb"))
        Check.Equal(stringFilter.fixTrue, stringFilter.stringfilter.fixFilter("a**c*e", "abcdcxe"))
        ' The pattern must cover the whole string; "ab" matches only a prefix of "abc", so it
        ' decides nothing.
        Check.Equal(stringFilter.fixUndertermind, stringFilter.stringfilter.fixFilter("ab", "abc"))
        ' A trailing "*" also matches nothing.
        Check.True(stringFilter.stringfilter.fixFilterLite("log*", "log"))
        Check.True(stringFilter.stringfilter.fixFilterLite("*", ""))
        Check.Equal(stringFilter.fixFalse, stringFilter.stringfilter.fixFilter("-tmp*", "tmp"))
        ' The Boolean form passes a string that no filter rejects: "-a*" lets "b" through, while a
        ' plus filter that misses, "a*" on "b", fails.
        Check.True(common.fixFilter("-a*", "b"))
        Check.False(common.fixFilter("-a*", "ab"))
        Check.False(common.fixFilter("a*", "b"))
        Check.True(common.fixFilter("A*", "ab"))
        Check.False(common.fixFilter("A*", "ab", True))
        Check.True(common2.fixFilter("-a*", "b"))
    End Sub

    ' L20
    <Fact>
    Public Sub configParserReadsIniSections()
        ' "orphan=1" sits before any section header, and the host line has spaces around the key,
        ' the "=" and the value.
        Dim f As String = write("db.ini", "; comment" & vbLf & "orphan=1" & vbLf & "[db]" & vbLf & " host = local host " & vbLf &
                                "port=1433" & vbLf)
        Dim c As New configParser()
        Check.True(c.open(f))
        Dim v As Object = Nothing
        ' Spaces around the key and value are trimmed, while the space inside "local host" stays.
        Check.True(c.getparameter(Of String)("db", "host", v))
        Check.Equal("local host", v)
        Check.Equal("1433", c.parameter(Of Integer)("db", "port"))
        ' A missing key gives the default passed in, here 7.
        Check.Equal(7, c.parameter(Of Integer)("db", "user", 7))
        ' A missing section returns False and still sets v to the default.
        Check.False(c.getparameter(Of String)("web", "host", v, "none"))
        Check.Equal("none", v)
        ' The key before the first header is not found under an empty section name.
        Check.Equal(0, c.parameter(Of Integer)("", "orphan"))
        Check.False(New configParser().open(Path.Combine(dir, "missing.ini")))
    End Sub

    ' L21
    <Fact>
    Public Sub configurationReadsBlocksAndIncludes()
        Dim inc As String = write("inc.conf", "extra x  y" & vbLf)
        ' Lines starting with "#" or ";" and blank lines are skipped. The values after a key split
        ' on spaces and tabs, and a repeated key adds to its list.
        Dim f As String = write("main.conf", "# comment" & vbLf & "; comment" & vbLf & vbLf & "  name a" & vbTab & "b c  " & vbLf &
                                "empty" & vbLf & "!begin block" & vbLf & "line one" & vbLf & "# skipped" & vbLf & "line  two" & vbLf &
                                "!end" & vbLf & "!include " & inc & vbLf & "name d" & vbLf)
        Dim c As New configuration()
        c.read(f)
        Check.Equal(New String() {"a", "b", "c", "d"}, c("name").dataSeries())
        ' Between "!begin block" and "!end", lines are kept whole with their inner spaces, though
        ' the "#" line is still skipped.
        Check.Equal(New String() {"line one", "line  two"}, c.data("block").dataSeries())
        ' "!include" reads the named file into the same configuration, and the two spaces between
        ' x and y give no empty value.
        Check.Equal(New String() {"x", "y"}, c("extra").dataSeries())
        ' A key with no values is still present, yet first gives the default for it, just as it
        ' does for an absent key.
        Check.True(c.contain("empty"))
        Check.False(c.contain("none"))
        Check.Null(c("none"))
        Check.Equal("a", c.first("name"))
        Check.Equal("dflt", c.first("empty", "dflt"))
        Check.Equal("dflt", c.first("none", "dflt"))
        ' A file another reader holds open is still read.
        Using New FileStream(inc, FileMode.Open, FileAccess.Read, FileShare.Read)
            c = New configuration()
            c.read(inc)
        End Using
        Check.Equal(New String() {"x", "y"}, c("extra").dataSeries())
        c = New configuration()
        ' A missing file makes read leave the configuration empty, and the test goes on without an
        ' exception.
        c.read(Path.Combine(dir, "missing.conf"))
        Check.False(c.contain("name"))
    End Sub

    ' L22
    <Fact>
    Public Sub htmlUtilsStripsScriptsTagsAndFindsLinks()
        ' The "<" inside the script body would look like the start of a tag unless scripts are
        ' removed as whole elements.
        Dim page As String = "<HTML><SCRIPT>if (1 < 2) x();</SCRIPT><a href=""x.html"">X</a> <b>bold</b><a href=""y.html"">Y</a></HTML>"
        Dim s As String = page
        ' kickAll drops script elements together with their contents, and every tag, keeping only
        ' the text between them.
        htmlUtils.htmlUtils.kickAll(s)
        Check.Equal("X boldY", s)
        s = page
        htmlUtils.htmlUtils.kickScript(s)
        Check.Equal("<HTML><a href=""x.html"">X</a> <b>bold</b><a href=""y.html"">Y</a></HTML>", s)
        s = "a<b>c<i>d</i></b>e"
        ' Nested tags are removed one by one, leaving the text inside each.
        htmlUtils.htmlUtils.kickTags(s)
        Check.Equal("acde", s)
        Dim links As vector(Of String) = Nothing
        ' Links come out as href values in page order.
        htmlUtils.htmlUtils.alllinks(page, links)
        Check.Equal(New String() {"x.html", "y.html"}, links.dataSeries())
        ' A Nothing page leaves links empty.
        htmlUtils.htmlUtils.alllinks(Nothing, links)
        Check.Equal(0, links.size())
    End Sub

    ' L23
    <Fact>
    Public Sub easyIMEReadsDictionaryLongestMatchFirst()
        ' The line for "人" has a third field after another tab.
        Dim f As String = write("dict.txt", "中" & vbTab & "zhong" & vbLf & "中国" & vbTab & "zhongguo" & vbLf & "国" & vbTab & "guo" & vbLf &
                                "人" & vbTab & "ren" & vbTab & "extra" & vbLf)
        Dim ime As New language.CJKShare.easyIME(f)
        Dim s As String = "中国人a国中"
        ' The longest dictionary word wins, so "中国" reads "zhongguo" rather than "zhong" plus
        ' "guo". "人" stays as it is, so the three-field line gave no entry, and "a" passes
        ' through.
        Check.Equal("zhongguo人aguozhong", ime.any2pron(s))
        ' any2pron consumes its argument, leaving s empty.
        Check.Equal("", s)
        ' Without a dictionary the result is empty, not a copy of the input.
        Check.Equal("", New language.CJKShare.easyIME().any2pron("中"))
    End Sub

    ' L26: only the managed loader runs without kernel32.
    Private Delegate Function byteToIndexD(ByRef b As Byte) As UInteger

    <Fact>
    Public Sub winapiLoadsManagedMethod()
        Dim m As [Delegate] = Nothing
        Dim dll As String = GetType(common).Assembly.Location
        ' The method is looked up in the assembly file that holds common, and the returned
        ' delegate is cast to byteToIndexD; the byte 200 maps to 200.
        Check.True(winapi.loadmethod(Of byteToIndexD)(dll, "LANGUAGE.trieSolution", "triesolution", "byteToIndex", m, Nothing))
        Check.Equal(CUInt(200), DirectCast(m, byteToIndexD)(CByte(200)))
        m = Nothing
        ' An unknown class name makes loadmethod return False.
        Check.False(winapi.loadmethod(Of byteToIndexD)(dll, "language", "none", "byteToIndex", m, Nothing))
    End Sub
End Class
