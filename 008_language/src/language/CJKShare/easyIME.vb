' Loads a tab-separated dictionary into a byte trie keyed by each entry's unicode-encoded text. It
' then converts text by repeatedly matching an entry at the front of the string and appending its
' pronunciation. Unmatched chars pass through unchanged. any2pron returns an empty string until
' initial has run.
Imports std
Imports System.IO
Imports encoding

Namespace language.CJKShare
    ''' <summary>
    ''' a simple dictionary based converter from text to pronunciation
    ''' </summary>
    Public Class easyIME
        Friend trie As std.trie(Of Byte, String) = Nothing

        Public Sub initial(ByRef dict As String)
            Dim file As StreamReader = Nothing
            Dim oneline As String = Nothing
            Dim entity As vector(Of String) = Nothing

            ' Each byte has its own one of 256 branches.
            trie = New std.trie(Of Byte, String)(language.trieSolution.charCount, AddressOf language.trieSolution.byteToIndex)
            file = New StreamReader(New FileStream(dict, FileMode.Open, FileAccess.Read, FileShare.Read))

            While file.EndOfStream = False
                oneline = file.ReadLine()
                strsepar(oneline, vbTab, entity)
                ' Lines that do not split into exactly two fields are skipped.
                If entity.size = 2 Then
                    trie.insert(encoding.encoding.unicode().GetBytes(entity(0)), entity(1))
                End If
            End While

            closestream(file)
        End Sub

        Public Function any2pron(ByRef s As String) As String
            any2pron = ""
            Dim n As std.trie(Of Byte, String).node = Nothing

            If trie IsNot Nothing Then
                ' s is ByRef and is consumed from the front, so the caller's string is empty on
                ' return.
                While isemptystring(s) = False
                    n = trie.findfront(encoding.encoding.unicode().GetBytes(s), Nothing)
                    If n IsNot Nothing Then
                        any2pron = any2pron & n.value

                        ' The match length is counted in bytes; halving it gives chars, at two
                        ' bytes per char.
                        s = strmid(s, n.length >> 1, -1)
                    Else
                        any2pron = any2pron & s(0)
                        s = strmid(s, 1, -1)
                    End If
                End While
            End If
        End Function

        Sub New()
            trie = Nothing
        End Sub
        Sub New(ByRef dict As String)
            trie = Nothing
            initial(dict)
        End Sub
    End Class
End Namespace
