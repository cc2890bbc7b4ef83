Partial Public Module ___kanakana2pron___

    ' Each item is a two-katakana pair followed by its reading.
    Private ReadOnly kanakanaprons As Dictionary(Of String, String) = ("キャkya キュkyu キョkyo " &
        "ギャgya ギュgyu ギョgyo シャsha シュshu ショsho シェshe ジャja ジュju ジョjo ジェje " &
        "チャcha チュchu チョcho チェche ニャnya ニュnyu ニョnyo ヒャhya ヒュhyu ヒョhyo " &
        "ビャbya ビュbyu ビョbyo ピャpya ピュpyu ピョpyo ミャmya ミュmyu ミョmyo " &
        "リャrya リュryu リョryo ファfa フィfi フェfe フォfo ヴァva ヴィvi ヴェve ヴォvo " &
        "ウィwi ウェwe ウォwo ティti ディdi トゥtu ドゥdu デュdyu ツァtsa ツェtse ツォtso " &
        "フュfyu ヴュvyu テュtyu イェye スィsi ズィzi クァkwa グァgwa ヂャja ヂュju ヂョjo").
        Split(" "c).ToDictionary(Function(x) x.Substring(0, 2), Function(x) x.Substring(2))

    ''' <summary>
    ''' The reading of a two-katakana pair such as キャ; Nothing when the pair has none.
    ''' </summary>
    Public Function kanakana2pron(ByVal kk As String) As String
        Dim p As String = Nothing
        kanakanaprons.TryGetValue(kk, p)
        Return p
    End Function

    ''' <summary>
    ''' The reading of kana text in Latin letters. A pair such as キャ reads as one, any other kana
    ''' on its own; ー repeats the last sound of the kana before it and ッ the first sound of the
    ''' kana after it. shortenlevel 0 gives full readings, 1 short ones (a pair without its vowel,
    ''' a single kana by its first letter) and 2 first letters. Other characters stay as they are.
    ''' </summary>
    Public Function kana2pron(ByVal s As String, Optional ByVal shortenlevel As Integer = 0) As String
        Dim res As New System.Text.StringBuilder()
        Dim k() As Char = If(s, "").ToCharArray()
        Dim last As Char = Nothing
        Dim kk As String = Nothing
        Dim i As Integer = 0

        ' Hiragana read as the katakana 0x60 above them.
        For i = 0 To k.Length - 1
            If k(i) >= ChrW(&H3041) AndAlso k(i) <= ChrW(&H3096) Then k(i) = ChrW(AscW(k(i)) + &H60)
        Next

        i = 0
        Do While i < k.Length
            kk = If(i + 1 < k.Length, k(i) & k(i + 1), "")
            If iskatasokuon(k(i)) AndAlso i + 1 < k.Length AndAlso kana2onlypron(k(i + 1)) IsNot Nothing Then
                kk = If(i + 2 < k.Length, k(i + 1) & k(i + 2), "")
                res.Append(If(kanakana2pron(kk) IsNot Nothing, kanakana2firstpron(kk), kana2firstpron(k(i + 1))))
            ElseIf kanakana2pron(kk) IsNot Nothing Then
                res.Append(If(shortenlevel = 0, kanakana2pron(kk), If(shortenlevel = 1, kanakana2shortpron(kk), kanakana2firstpron(kk))))
                i += 1
                last = k(i)
            ElseIf kana2onlypron(k(i)) IsNot Nothing Then
                res.Append(If(shortenlevel = 0, kana2onlypron(k(i)), kana2firstpron(k(i))))
                last = k(i)
            ElseIf iskatalong(k(i)) AndAlso last <> Nothing Then
                res.Append(kana2lastpron(last))
            Else
                res.Append(k(i))
                last = Nothing
            End If
            i += 1
        Loop
        Return res.ToString()
    End Function

End Module
