Imports language.japanese

Public Class JapaneseTests
    ' L36
    <Fact>
    Public Sub kanaChecks()
        ' Full-width and half-width katakana both count; hiragana does not.
        Check.True(iskata("ア"c) AndAlso iskata("ｱ"c) AndAlso Not iskata("あ"c))
        Check.True(ishira("あ"c) AndAlso Not ishira("ア"c))
        Check.True(issbckataword("カタカナ"))
        ' A word may not start or end with the small "ッ".
        Check.False(issbckataword("ッカ"))
        Check.False(issbckataword("カッ"))
        Check.True(isdbckataword("ｶﾀｶﾅ"))
        ' isdbckataword needs every character half-width; ismixkataword accepts both widths but no
        ' hiragana.
        Check.False(isdbckataword("ｶﾀカナ"))
        Check.True(ismixkataword("ｶﾀカナ"))
        Check.False(ismixkataword("ｶﾀかな"))
        ' Spaces are allowed inside a hiragana word.
        Check.True(ishiraword("ひら がな"))
        Check.False(ishiraword("ひらカ"))
        ' Kanji and full-width katakana pass; half-width katakana does not.
        Check.True(issbcword("東京タワーです"))
        Check.False(issbcword("東京ﾀﾜｰ"))
    End Sub

    ' L37
    <Fact>
    Public Sub easyIMEReadsDictionaryWords()
        Dim dict As String = IO.Path.GetTempFileName()
        Try
            IO.File.WriteAllText(dict, "東京" & vbTab & "トウキョウ" & vbLf & "大阪" & vbTab & "おおさか" & vbLf)
            Dim ime As New easyIME()
            ime.initial(dict)
            Dim s As String = "東京ｶﾞｲﾄﾞ"
            ' The dictionary supplies 東京, and the half-width "ｶﾞｲﾄﾞ" turns into full width. Unlike
            ' the CJKShare reader, s is left as it was.
            Check.Equal("トウキョウガイド", ime.any2kana(s))
            Check.Equal("東京ｶﾞｲﾄﾞ", s)
            ' Level 0 keeps every sound; level 1 shortens the reading to "tukyu", and the default
            ' shortens it further to "tuku".
            Check.Equal("toukyou", ime.any2pron("東京", 0))
            Check.Equal("tukyu", ime.any2pron("東京", 1))
            Check.Equal("tuku", ime.any2pron("東京"))
            Check.Equal("oosaka", ime.any2pron("大阪", 0))
            Check.Equal("fyuujon", ime.any2pron("フュージョン", 0))
        Finally
            IO.File.Delete(dict)
        End Try
    End Sub

    ' L38
    <Fact>
    Public Sub pron2normCreatesEngineOnce()
        ' Reads the private shared field ife by reflection. The same object before and after a
        ' second call shows it is created once and reused.
        Dim ife = GetType(___pron2norm___).GetField("ife", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Check.Equal("とうきょう", pron2norm("とうきょう"))
        Dim first = ife.GetValue(Nothing)
        Check.NotNull(first)
        Check.Equal("かな", pron2norm("かな"))
        Check.Same(first, ife.GetValue(Nothing))
    End Sub

    ' ー repeats the last sound before it, ッ doubles the next one, a small-kana pair reads as one.
    <Fact>
    Public Sub kanaReadingRules()
        Check.Equal("raamen", kana2pron("ラーメン"))
        Check.Equal("kyoo", kana2pron("キョー"))
        ' A leading "ー" has no sound before it to repeat, so it stays.
        Check.Equal("ーa", kana2pron("ーア"))
        Check.Equal("kappu", kana2pron("カップ"))
        Check.Equal("maccha", kana2pron("マッチャ"))
        Check.Equal("sha", kana2pron("シャ"))
        ' A full-size "ヤ" after "シ" is read on its own.
        Check.Equal("shiya", kana2pron("シヤ"))
        Check.Equal("kya", kana2pron("きゃ"))
    End Sub

    <Fact>
    Public Sub dbc2sbcFoldsVoicedMarks()
        ' Each half-width kana with its voiced mark becomes one full-width kana. "ﾝ" has no voiced
        ' form, so its mark stays as a separate full-width "゛", and " AB" is unchanged.
        Dim s As String = "ﾊﾟﾊﾞｳﾞﾝﾞ AB"
        dbc2sbc(s)
        Check.Equal("パバヴン゛ AB", s)
    End Sub
End Class
