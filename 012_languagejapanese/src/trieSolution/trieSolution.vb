' Maps full-width characters to one dense index. Hiragana come first from 0, then full-width
' katakana offset by 95, then hanzi offset by 95 + 94. sbcCharCount is the total size.
Namespace trieSolution
Public Module trieSolution
    Public Const sbcKataCharCount As Integer = 94
    Public Const hiraCharCount As Integer = 95
    Public ReadOnly sbcCharCount As Integer = hiraCharCount + sbcKataCharCount + CJKShare.CJKShare.hanziUpbound - CJKShare.CJKShare.hanziLowerbound + 1

    Public Function sbcKataToIndex(ByRef c As Char) As UInteger
        Return Convert.ToUInt32(c) - Convert.ToUInt32("0x30a1", 16)
    End Function

    Public Function hiraToIndex(ByRef c As Char) As UInteger
        Dim u As UInteger = Convert.ToUInt32(c)
        Dim base As UInteger = Convert.ToUInt32("0x3041", 16)
        If u < base Then
            ' 々 (U+3005) lies below U+3041, so it shares index 0 with ぁ.
            u = 0
        Else
            u -= base
        End If
        Return u
    End Function

    Public Function sbcCharToIndex(ByRef c As Char) As UInteger
        Dim u As UInteger
        If ishira(c) Then
            u = hiraToIndex(c)
        ElseIf issbckata(c) Then
            ' For example, カ (U+30AB) gives 0x30AB - 0x30A1 = 10, plus 95, so 105.
            u = sbcKataToIndex(c) + hiraCharCount
        ElseIf CJKShare.CJKShare.isCJKHanzi(c) Then
            u = CJKShare.CJKShare.CJKHanziToIndex(c) + hiraCharCount + sbcKataCharCount
        End If
        ' A character in none of the three groups leaves u at its default, 0.
        Return u
    End Function
End Module
End Namespace
