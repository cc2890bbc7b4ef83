Partial Public Module ___dbc2sbc___


End Module
