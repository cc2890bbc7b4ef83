' Classifies ASCII letters and strings as uppercase, lowercase or alphabetic. The single-character
' tests feed the whole-string checks through strform, and iswords splits text on the characters
' isspace accepts and checks each piece with isword.
Imports common

Namespace language.english
Public Module ___english___

    Public Const vowel As String = "aeiou"
    Public Const consonant As String = "bcdfghjklmnpqrstvwxyz"

    Public Function isupper(ByVal c As Char) As Boolean
        ' Only the plain ASCII range A to Z counts, so accented or full-width letters return
        ' False.
        Return (c <= "Z" And c >= "A")
    End Function

    Public Function islower(ByVal c As Char) As Boolean
        Return (c <= "z" And c >= "a")
    End Function

    Public Function isalpha(ByVal c As Char) As Boolean
        Return (isupper(c) Or islower(c))
    End Function

    Public Function isupperword(ByRef str As String) As Boolean
        Return strform(str, AddressOf isupper)
    End Function

    Public Function islowerword(ByRef str As String) As Boolean
        Return strform(str, AddressOf islower)
    End Function

    Public Function isword(ByRef str As String) As Boolean
        Return strform(str, AddressOf isalpha)
    End Function

    ''' <summary>
    ''' Returns True when every run of characters between spaces passes isword. A string that
    ''' isemptystring treats as empty returns False.
    ''' </summary>
    Public Function iswords(ByRef str As String) As Boolean
        Dim l As Integer
        Dim i As Integer
        Dim last As Integer

        If Not isemptystring(str) Then
            Dim t As String

            last = 0

            l = str.Length - 1

            For i = 0 To l
                If isspace(str(i)) Then

                    ' Consecutive spaces produce zero-length pieces, and those are skipped.
                    If i - last > 0 Then
                        t = str.Substring(last, i - last)

                        If Not isword(t) Then
                            ' Leaving the loop early keeps i below str.Length, which is the
                            ' failure signal tested after the loop.
                            Exit For

                        End If
                    End If

                    last = i + 1

                End If
            Next

            ' A loop that runs to the end leaves i at str.Length (l + 1). For "ab cd", "ab" is
            ' checked at i = 2 and last becomes 3, and the loop ends with i = 5.
            If i < str.Length Then
                Return False

            End If

            ' The piece after the last space is checked here. For "ab cd" this is "cd". A string
            ' made only of spaces reaches True without checking any piece.
            If str.Length - last > 0 Then
                t = str.Substring(last)

                If Not isword(t) Then
                    Return False
                End If
            End If

            Return True

        End If

        Return False
    End Function

End Module
End Namespace
