Partial Public Module ___kana2onlypron___

    ' The readings of the katakana U+30A1 (ァ) to U+30F6 (ヶ), in that order.
    Private ReadOnly kanaprons() As String = ("a a i i u u e e o o ka ga ki gi ku gu ke ge ko go " &
        "sa za shi ji su zu se ze so zo ta da chi ji tsu tsu zu te de to do na ni nu ne no " &
        "ha ba pa hi bi pi fu bu pu he be pe ho bo po ma mi mu me mo ya ya yu yu yo yo " &
        "ra ri ru re ro wa wa i e o n vu ka ke").Split(" "c)

    ''' <summary>
    ''' The reading of one katakana on its own, in Latin letters; Nothing for any other character.
    ''' </summary>
    Public Function kana2onlypron(ByVal c As Char) As String
        Dim i As Integer = AscW(c) - &H30A1
        If i >= 0 AndAlso i < kanaprons.Length Then Return kanaprons(i)
        Return Nothing
    End Function

End Module
