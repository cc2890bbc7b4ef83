' Maps each UTF-16 code unit to its numeric value, 0 to 65535, which matches charCount of 65536.
Namespace language.CJKShare.trieSolution
    Public Module trieSolution
        Public Const charCount As Integer = 65536 'charToIndex函数总能够从0开始计算，数量决定于charToIndex函数的值域

        Public Function charToIndex(ByRef c As Char) As UInteger
            Return Convert.ToInt32(c)
        End Function
    End Module
End Namespace
