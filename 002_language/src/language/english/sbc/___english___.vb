' Detects full-width Latin letters and converts them to their ASCII counterparts. Each offset is
' the fixed distance between the full-width block and the ASCII range, and sbc2dbc subtracts it
' from each full-width letter while copying every other character unchanged.
Imports common

Namespace language.english.sbc
Public Module ___english___

    ''' <summary>
    ''' Both blocks keep alphabetical order, so one difference covers all 26 letters: U+FF21 minus
    ''' U+0041 is 65248.
    ''' </summary>
    Public ReadOnly sbcUpperA2dbcUpperA As Integer = Convert.ToInt32("Ａ"c) - Convert.ToInt32("A"c)
    Public ReadOnly sbcLowerA2dbcLowerA As Integer = Convert.ToInt32("ａ"c) - Convert.ToInt32("a"c)

    Public Function isupper(ByVal c As Char) As Boolean
        Return c <= "Ｚ"c And c >= "Ａ"c
    End Function

    Public Function islower(ByVal c As Char) As Boolean
        Return c <= "ｚ"c And c >= "ａ"c
    End Function

    Public Function isalpha(ByVal c As Char) As Boolean
        Return (isupper(c) Or islower(c))
    End Function

    ''' <summary>
    ''' str is ByRef and is replaced with the converted copy. For example, "Ａb1" becomes "Ab1".
    ''' </summary>
    Public Sub sbc2dbc(ByRef str As String)
        Dim i As Integer
        Dim l As Integer
        Dim s As String = ""

        l = strlen(str)

        For i = 0 To l - 1
            If isupper(str(i)) Then
                s &= Convert.ToChar(Convert.ToInt32(str(i)) - sbcUpperA2dbcUpperA)
            ElseIf islower(str(i)) Then
                s &= Convert.ToChar(Convert.ToInt32(str(i)) - sbcLowerA2dbcLowerA)
            Else
                s &= str(i)
            End If
        Next

        str = s
    End Sub

End Module
End Namespace
