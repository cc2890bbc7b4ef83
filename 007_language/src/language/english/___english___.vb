' Character and string tests for ASCII English letters. The word tests pass the letter predicates
' to strform, and iswords checks words separated by space characters.
Imports base

Namespace language.english
    Public Module ___english___
        Public Const vowel As String = "aeiou"
        Public Const consonant As String = "bcdfghjklmnpqrstvwxyz"

        Public Function isupper(ByVal c As Char) As Boolean
            ' Only ASCII A-Z and a-z count; accented and full-width letters fail.
            Return c <= "Z" And c >= "A"
        End Function
        Public Function islower(ByVal c As Char) As Boolean
            Return c <= "z" And c >= "a"
        End Function
        Public Function isalpha(ByVal c As Char) As Boolean
            Return isupper(c) Or islower(c)
        End Function


        Public Function isupperword(ByRef str As String) As Boolean
            Return strform(str, AddressOf isupper)
        End Function  '全大写
        Public Function islowerword(ByRef str As String) As Boolean
            Return strform(str, AddressOf islower)
        End Function  '全小写
        Public Function isword(ByRef str As String) As Boolean
            Return strform(str, AddressOf isalpha)
        End Function          '全单词字符

        Public Function iswords(ByRef str As String) As Boolean
            If Not isemptystring(str) Then
                Dim i, begin As Integer
                begin = 0
                ' Each run between isspace characters is checked with isword. Empty runs from
                ' repeated spaces are skipped, and the first bad run ends the loop early.
                For i = 0 To str.Length - 1
                    If isspace(str(i)) Then
                        If i - begin > 0 Then
                            If Not isword(str.Substring(begin, i - begin)) Then
                                Exit For
                            End If
                        End If

                        begin = i + 1
                    End If
                Next
                ' i below str.Length can only mean an early exit. Otherwise the run after the last
                ' space is still unchecked. For "ab  cd", "ab" is checked in the loop and "cd"
                ' here; a string of only spaces returns True.
                If i < str.Length Then
                    Return False
                ElseIf str.Length - begin > 0 AndAlso Not isword(str.Substring(begin)) Then
                    Return False
                Else
                    Return True
                End If
            Else
                ' Returns False whenever isemptystring reports the input empty.
                Return False
            End If

        End Function            '多个单词，由分隔符隔开
    End Module
End Namespace
