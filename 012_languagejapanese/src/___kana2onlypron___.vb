Partial Public Module ___kana2onlypron___


End Module
