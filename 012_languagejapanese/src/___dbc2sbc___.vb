Partial Public Module ___dbc2sbc___

    ' The full-width forms of the half-width characters U+FF61 to U+FF9F, in that order.
    Private Const dbcfull As String = "。「」、・ヲァィゥェォャュョッーアイウエオカキクケコサシスセソタチツテトナニヌネノハヒフヘホマミムメモヤユヨラリルレロワン゛゜"
    ' The kana that take the voiced mark ﾞ and the semi-voiced mark ﾟ, and what they become.
    Private Const voiceable As String = "カキクケコサシスセソタチツテトハヒフヘホウ"
    Private Const voiced As String = "ガギグゲゴザジズゼゾダヂヅデドバビブベボヴ"
    Private Const semivoiceable As String = "ハヒフヘホ"
    Private Const semivoiced As String = "パピプペポ"

    ''' <summary>
    ''' Turns the half-width katakana in s into full-width, in place. A voicing mark after a kana
    ''' that takes it is folded into that kana (ｶﾞ gives ガ, ﾊﾟ gives パ); any other character stays.
    ''' </summary>
    Public Sub dbc2sbc(ByRef s As String)
        Dim r As New System.Text.StringBuilder()
        Dim c As Char
        Dim j As Integer

        For i As Integer = 0 To strlen(s) - 1
            c = s(i)
            j = -1
            If r.Length > 0 AndAlso c = ChrW(&HFF9E) Then
                j = voiceable.IndexOf(r(r.Length - 1))
                If j <> -1 Then r(r.Length - 1) = voiced(j)
            ElseIf r.Length > 0 AndAlso c = ChrW(&HFF9F) Then
                j = semivoiceable.IndexOf(r(r.Length - 1))
                If j <> -1 Then r(r.Length - 1) = semivoiced(j)
            End If
            If j = -1 Then
                If c >= ChrW(&HFF61) AndAlso c <= ChrW(&HFF9F) Then c = dbcfull(AscW(c) - &HFF61)
                r.Append(c)
            End If
        Next
        s = r.ToString()
    End Sub

End Module
