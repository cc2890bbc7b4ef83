Partial Public Module ___kanakana2shortpron___


End Module
