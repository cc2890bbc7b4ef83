' Tests whether a character falls in the CJK Unified Ideographs range U+4E00 to U+9FBB and maps
' such characters to zero-based offsets. A second module maps any UTF-16 character to its code as
' an index into a table of charCount slots.
Namespace language.CJKShare
    Public Module CJKShare
        Public ReadOnly hanziLowerbound As UInt32 = Convert.ToUInt32("0x4E00", 16)
        Public ReadOnly hanziUpbound As UInt32 = Convert.ToUInt32("0x9FBB", 16)
        Function isCJKHanzi(ByVal c As Char) As Boolean
            Dim target As UInt32
            target = Convert.ToUInt32(c)
            If target < hanziLowerbound OrElse target > hanziUpbound Then Return False
            Return True
        End Function
        Function isCJKWord(ByRef s As String) As Boolean
            Return True
        End Function
        Function CJKHanziToIndex(ByRef c As Char) As UInt32
            ' Offsets start at the lower bound, so U+4E00 gives 0 and U+9FBB gives 0x51BB.
            Return Convert.ToUInt32(c) - hanziLowerbound
        End Function
    End Module
    Namespace trieSolution
        Public Module trieSolution
            Public Const charCount As Integer = &H10000
            Function charToIndex(ByRef c As Char) As UInt32
                ' Each UTF-16 code unit is its own index, so results run from 0 to charCount-1.
                Return Convert.ToInt32(c)
            End Function
        End Module
    End Namespace
End Namespace
