' Converts text to readings using dictionary entries stored in a byte trie, keyed by the UTF-16
' bytes of each entry's key.
Imports std
Imports base
Imports language.trieSolution

Namespace language.CJKShare
Public Class easyIME
    Protected Friend trie As std.trie(Of Byte, String) = Nothing

    Public Sub initial(ByRef dict As String)
    Dim sr As System.IO.StreamReader = Nothing
    Dim item As String = Nothing
    Dim entity As vector(Of String) = Nothing

    trie = New std.trie(Of Byte, String)(charCount, AddressOf byteToIndex)

    sr = New System.IO.StreamReader(New System.IO.FileStream(
                                                    dict, IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read
                                                    ))

    Do While sr.EndOfStream = False
        item = sr.ReadLine
        ' Each dictionary line is a key and a reading separated by a tab, and lines with any other
        ' number of fields are skipped.
        common.strsepar(item, vbTab, entity)
        if entity.size = 2
            trie.insert(encoding.encoding.unicode.GetBytes(entity.data(0)), entity.data(1))
        End If
    Loop

    closeStream(sr)
    End Sub

    Function any2pron(ByRef s As String) As String
    Dim res As String = ""
    Dim pos As std.trie(Of Byte, String).node = Nothing

    If trie IsNot Nothing
        Do While Not isEmptyString(s)
            ' s is consumed in place. Each matched front part is replaced by its value, and
            ' because pos.length counts bytes, a 4-byte match drops 2 characters. Unmatched
            ' characters pass through unchanged, and before initial runs the result is empty.
            pos = trie.findfront(encoding.encoding.unicode.GetBytes(s), Nothing)
            If pos IsNot Nothing
                res &= pos.value
                s = strmid(s, pos.length >> 1, -1)
            Else
                res &= s(0)
                s = strmid(s, 1, -1)
            End If
        Loop
    End If

    return res
    End Function

    Public Sub New()
    End Sub

    Public Sub New(ByRef dict As String)
    initial(dict)
    End Sub
End Class
End Namespace
