' Tests whether a character is a CJK unified ideograph between U+4E00 and U+9FBB inclusive. It
' maps such characters to zero-based indexes.
Imports System.Math
Namespace language.CJKShare

    Public Module CJKShare

        Public ReadOnly hanziUpbound As UInteger = Convert.ToUInt32("0x9FBB", 16)
        Public ReadOnly hanziLowerbound As UInteger = Convert.ToUInt32("0x4E00", 16)
        Public Function isCJKHanzi(ByVal c As Char) As Boolean
            Dim val As UInteger = Convert.ToUInt32(c)
            Return val >= hanziLowerbound And val <= hanziUpbound
        End Function
        Public Function isCJKWord(ByRef s As String) As Boolean
            Return True
        End Function
        Public Function CJKHanziToIndex(ByRef c As Char) As UInteger
            ' E.g. U+4E01 gives 1; characters below U+4E00 overflow this unsigned subtraction.
            Return Convert.ToUInt32(c) - hanziLowerbound
        End Function
    End Module
End Namespace
