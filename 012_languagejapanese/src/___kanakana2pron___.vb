Partial Public Module ___kanakana2pron___


End Module
