' Tests and converts full-width Latin letters. It maps them to ASCII by subtracting the fixed
' code-point gap between each full-width letter and its ASCII counterpart.
Namespace language.english.sbc
    Public Module ___english___
        ''' <summary>
        ''' The gap is the same for every letter of one case: Ａ is U+FF21 and A is U+0041, giving
        ''' 0xFEE0.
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
            Return isupper(c) Or islower(c)
        End Function
        Public Sub sbc2dbc(ByRef str As String)
            Dim result As String = ""
            Dim i, size As Integer
            size = strlen(str)

            For i = 0 To size - 1
                If isupper(str(i)) Then
                    result += Convert.ToChar(Convert.ToInt32(str(i)) - sbcUpperA2dbcUpperA)
                ElseIf islower(str(i)) Then
                    result += Convert.ToChar(Convert.ToInt32(str(i)) - sbcLowerA2dbcLowerA)
                Else
                    result += str(i)
                End If
            Next
            ' Other characters are copied unchanged, and the result replaces the caller's string
            ' through ByRef; e.g. "Ｈｉ!" becomes "Hi!".
            str = result
        End Sub

    End Module
End Namespace
