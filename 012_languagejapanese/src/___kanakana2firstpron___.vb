Partial Public Module ___kanakana2firstpron___

    ''' <summary>
    ''' The first sound (letter) of a two-katakana pair's reading; Nothing when the pair has none.
    ''' </summary>
    Public Function kanakana2firstpron(ByVal kk As String) As String
        Return strleft(kanakana2pron(kk), 1)
    End Function

End Module
