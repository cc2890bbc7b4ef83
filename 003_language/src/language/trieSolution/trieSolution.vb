' Makes each byte its own index among the 256 child slots of a trie.
Namespace language.trieSolution
Public Module trieSolution
Public Const charCount As uint32 = 256
    Function byteToIndex(ByRef b As Byte) As UInt32
    Return b
    End Function

End Module
End Namespace
