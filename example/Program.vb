' The README's example: std's containers and base's string helpers in a small console program.
Module Program
    Sub Main()
        Dim words As New std.vector(Of String)
        For Each w As String In {"kitten", "sitting", "mitten", "fitting"}
            words.push_back(w)
        Next

        ' map: the edit distance (levenshtein) of each word from "kitten"
        Dim dist As New std.map(Of String, Integer)
        For i As Integer = 0 To words.size() - 1
            dist(words(i)) = editdist("kitten", words(i))
            Console.WriteLine(words(i) & ": " & dist(words(i)))
        Next

        ' heap: the smallest value is always on top
        Dim h As New std.heap(Of Integer), x As Integer, order As String = ""
        For Each i As Integer In {5, 3, 8, 1, 9}
            h.insert(i)
        Next
        While h.pop(x) = std.heap(Of Integer).head
            order &= x & " "
        End While
        Console.WriteLine("heap order: " & order.Trim())

        ' base: strings
        Dim s As String = "  Hello, World" & vbTab
        kickLeftRightBlank(s)
        Console.WriteLine(strleft(s, 5) & "|" & strmid(s, 7) & "|" & strrept("ab", 3) & "|" & memorySizeDisplay(1536))
    End Sub
End Module
