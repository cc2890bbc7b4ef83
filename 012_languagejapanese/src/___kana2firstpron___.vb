Partial Public Module ___kana2firstpron___

    ''' <summary>
    ''' The first sound (letter) of a katakana's reading; Nothing for any other character.
    ''' </summary>
    Public Function kana2firstpron(ByVal c As Char) As String
        Return strleft(kana2onlypron(c), 1)
    End Function

End Module
