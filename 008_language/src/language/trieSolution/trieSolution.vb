' Maps each byte directly to its own index among 256 trie branches.
Imports std
Namespace language.trieSolution
    Public Module trieSolution
        Public Const charCount As UInt32 = 256

        Function byteToIndex(ByRef b As Byte) As UInt32
            Return b
        End Function
    End Module
End Namespace
