Partial Public Module ___kana2firstpron___


End Module
