Partial Public Module ___kana2lastpron___

    ''' <summary>
    ''' The last sound (letter) of a katakana's reading, which ー repeats; Nothing for any other
    ''' character.
    ''' </summary>
    Public Function kana2lastpron(ByVal c As Char) As String
        Return strright(kana2onlypron(c), 1)
    End Function

End Module
