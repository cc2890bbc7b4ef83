Partial Public Module ___kanakana2firstpron___


End Module
