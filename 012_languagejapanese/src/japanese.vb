''' <summary>
''' Sorts Japanese characters by code point. In these names sbc means the full-width forms (katakana
''' U+30A1 to U+30FE) and dbc the half-width forms (katakana U+FF66 to U+FF9F). Hiragana are U+3041
''' to U+3093 plus 々. The head and tail tests say which katakana may start or end a word. Each
''' katakana word test pairs strform over the whole string with a head test on its first character
''' and a tail test on its last.
''' </summary>
Public Module japanese

    ''' <summary>
    ''' The long mark and small tsu are each kept in both widths, so iskatalong and iskatasokuon,
    ''' and through them kana2pron, accept either form.
    ''' </summary>
    Friend _sbckatalong As Char = base.hextochar("0x30fc")  '「ー」
    Friend _dbckatalong As Char = base.hextochar("0xff70")  '「ｰ」
    Friend _sbckatasokuon As Char = base.hextochar("0x30c3")  '「ッ」
    Friend _dbckatasokuon As Char = base.hextochar("0xff6f")    '「ｯ」

    Public Function sbckatalong() As Char
        Return _sbckatalong
    End Function

    Public Function dbckatalong() As Char
        Return _dbckatalong
    End Function

    Public Function sbckatasokuon() As Char
        Return _sbckatasokuon
    End Function

    Public Function dbckatasokuon() As Char
        Return _dbckatasokuon
    End Function

    Public Function iskatalong(ByVal c As Char) As Boolean
        ' Either width matches, so ー and ｰ both count as the long mark.
        If strsame(CStr(c), CStr(_sbckatalong), True) OrElse strsame(CStr(c), CStr(_dbckatalong), True) Then
            Return True
        End If
        Return False
    End Function

    Public Function iskatasokuon(ByVal c As Char) As Boolean
        If strsame(CStr(c), CStr(_sbckatasokuon), True) OrElse strsame(CStr(c), CStr(_dbckatasokuon), True) Then
            Return True
        End If
        Return False
    End Function

    Public Function iskataassimilatesound(ByVal c As Char) As Boolean
        ' Same test as iskatasokuon. Only the small tsu counts here.
        Return iskatasokuon(c)
    End Function

    ''' <summary>
    ''' A full-width katakana is a head unless it is a small kana, ッ, ・ or ー. A matching Case with
    ''' an empty body leaves the Select and falls through to False.
    ''' </summary>
    Public Function issbckatahead(ByVal c As Char) As Boolean
        If issbckata(c) Then
            Select Case c
                Case hextochar("0x30a1")        'ァ
                Case hextochar("0x30a3")        'ィ
                Case hextochar("0x30a5")        'ゥ
                Case hextochar("0x30a7")        'ェ
                Case hextochar("0x30a9")        'ォ
                Case hextochar("0x30c3")        'ッ
                Case hextochar("0x30e3")        'ャ
                Case hextochar("0x30e5")        'ュ
                Case hextochar("0x30e7")        'ョ
                Case hextochar("0x30ee")        'ヮ
                Case hextochar("0x30f5")        'ヵ
                Case hextochar("0x30f6")        'ヶ
                Case hextochar("0x30fb")        '・
                Case hextochar("0x30fc")        'ー
                Case Else
                    Return True
            End Select
        End If
        Return False
    End Function

    ''' <summary>
    ''' Only ・ and ッ are barred from ending a word, so small kana and ー can close one.
    ''' </summary>
    Public Function issbckatatail(ByVal c As Char) As Boolean
        If issbckata(c) Then
            Select Case c
                Case hextochar("0x30fb")        '・
                Case hextochar("0x30c3")        'ッ
                Case Else
                    Return True
            End Select
        End If
        Return False
    End Function

    Public Function isdbckatahead(ByVal c As Char) As Boolean
        Dim value As Integer = Convert.ToInt32(c)
        If isdbckata(c) Then
            ' isdbckata already needs U+FF66 or above, so only ｱ (U+FF71) to ﾝ (U+FF9D) pass. ｦ,
            ' the small kana, ｯ, ｰ and the voicing marks do not.
            If (value >= Convert.ToInt32("0xff71", 16) AndAlso value <= Convert.ToInt32("0xff9d", 16)) OrElse value <= Convert.ToInt32("0xff64", 16) Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Function isdbckatatail(ByVal c As Char) As Boolean
        If isdbckata(c) Then
            ' From ｦ to ﾝ, every character but ｯ is a tail, so ｰ and the small kana qualify. ﾞ and
            ' ﾟ do not.
            If c >= hextochar("0xff66") AndAlso c <= hextochar("0xff9d") AndAlso c <> hextochar("0xff6f") Then
                Return True
            End If
            Return False
        Else
            Return False
        End If
    End Function

    Public Function iskatahead(ByVal c As Char) As Boolean
        Return issbckatahead(c) OrElse isdbckatahead(c)
    End Function

    Public Function iskatatail(ByVal c As Char) As Boolean
        Return issbckatatail(c) OrElse isdbckatatail(c)
    End Function

    Public Function isdbckata(ByVal c As Char) As Boolean
        ' The half-width punctuation U+FF61 to U+FF65 lies below this range and is not counted as
        ' katakana.
        If c <= hextochar("0xff9f") AndAlso c >= hextochar("0xff66") Then Return True
        Return False
    End Function

    Public Function issbckata(ByVal c As Char) As Boolean
        ' The range also takes in ・, ー, ヽ and ヾ, which the head and tail tests then sort out.
        If c <= hextochar("0x30fe") AndAlso c >= hextochar("0x30a1") Then Return True
        Return False
    End Function

    Public Function iskata(ByVal c As Char) As Boolean
        Return isdbckata(c) OrElse issbckata(c)
    End Function

    Public Function ishira(ByVal c As Char) As Boolean
        ' ゔ, ゕ and ゖ (U+3094 to U+3096) fall outside this range, although kana2pron still reads
        ' them by shifting them to katakana.
        If (c >= hextochar("0x3041") AndAlso c <= hextochar("0x3093")) OrElse c = hextochar("0x3005") Then
            Return True
        Else
            Return False
        End If
    End Function

    Friend Function iskataorspace(ByVal c As Char) As Boolean
        Return iskata(c) OrElse isspace(c)
    End Function

    ''#region 以片假名組成字串
    Public Function issbckataword(ByRef str As String) As Boolean
        ' Once strform accepts the string, a non-empty one must also start with a head and end
        ' with a tail. For example, ッカ fails at ッ and カッ fails at its last ッ. An empty string that
        ' strform accepts counts as a word.
        If strform(str, AddressOf issbckata) Then
            If strlen(str) > 0 Then
                If issbckatahead(str(0)) AndAlso issbckatatail(str(strlen(str) - 1)) Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Public Function isdbckataword(ByRef str As String) As Boolean
        If strform(str, AddressOf isdbckata) Then
            If strlen(str) > 0 Then
                If isdbckatahead(str(0)) AndAlso isdbckatatail(str(strlen(str) - 1)) Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Public Function iskataword(ByRef str As String) As Boolean
        ' The string passes only if it is entirely half-width or entirely full-width. Mixed widths
        ' are handled by ismixkataword.
        Return isdbckataword(str) OrElse issbckataword(str)
    End Function

    Public Function ismixkataword(ByRef str As String) As Boolean
        If strform(str, AddressOf iskata) Then
            If strlen(str) > 0 Then
                ' The head and tail tests accept either width here, so ｶッ is judged by ｶ and ッ.
                If iskatahead(str(0)) AndAlso iskatatail(str(strlen(str) - 1)) Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Friend Function ishiraorspace(ByVal c As Char) As Boolean
        Return ishira(c) OrElse isspace(c)
    End Function

    Public Function ishiraword(ByRef str As String) As Boolean
        ' Unlike the katakana word tests, this applies no head or tail check, and spaces pass
        ' through ishiraorspace.
        Return strform(str, AddressOf ishiraorspace)
    End Function

    Public Function iskana(ByVal c As Char) As Boolean
        Return iskata(c) OrElse ishira(c)
    End Function

    Public Function possibleChar(ByVal c As Char) As Boolean
        ' Kana of either width count here, along with whatever CJKShare treats as hanzi.
        Return iskana(c) OrElse CJKShare.CJKShare.isCJKHanzi(c)
    End Function

    Public Function sbcPossibleChar(ByVal c As Char) As Boolean
        ' Half-width katakana are left out, unlike possibleChar.
        If ishira(c) OrElse issbckata(c) OrElse CJKShare.CJKShare.isCJKHanzi(c) Then Return True
        Return False
    End Function

    Public Function issbcword(ByRef s As String) As Boolean
        Return strform(s, AddressOf sbcPossibleChar)
    End Function

End Module
