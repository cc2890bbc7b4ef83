Partial Public Module ___kana2lastpron___

End Module
