Partial Public Module ___kanakana2shortpron___

    ''' <summary>
    ''' The short reading of a two-katakana pair: its reading without the closing vowel (キャ gives
    ''' ky), for a pair that kanakana2pron reads.
    ''' </summary>
    Public Function kanakana2shortpron(ByVal kk As String) As String
        Dim p As String = kanakana2pron(kk)
        Return strleft(p, strlen(p) - 1)
    End Function

End Module
