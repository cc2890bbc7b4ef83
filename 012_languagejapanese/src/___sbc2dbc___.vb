Partial Public Module ___sbc2dbc___


End Module
