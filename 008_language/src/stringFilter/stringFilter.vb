Namespace stringFilter
    ''' <summary>
    ''' fixFilter returns fixTrue, fixFalse or fixUndertermind; fixFilterList reduces those to a
    ''' Boolean.
    ''' </summary>
    Public Module stringfilter
        Public Const fixTrue As Integer = 1
        Public Const fixFalse As Integer = 2
        Public Const fixUndertermind As Integer = 0
        Public Const cutSign As Char = "-"c
        Public Const addSign As Char = "+"c
        Public Const multiCharSign As Char = "*"c
        Public Const singleCharSign As Char = "?"c

        ''' <summary>
        ''' fix a series of filters to name, the last filter which decides is the result
        ''' </summary>
        ''' <param name="filterSet">the filters</param>
        ''' <param name="name">the original name</param>
        ''' <param name="careCase">care case</param>
        Public Function fixFilterList(ByRef filterSet As std.vector(Of String), ByRef name As String, Optional ByVal careCase As Boolean = False) As Boolean
            ' Undetermined results keep the earlier verdict, so the last deciding filter wins and
            ' no match at all gives False. With "*.txt" then "-a*", "abc.txt" gives False and
            ' "b.txt" gives True.
            fixFilterList = False
            Dim i As Integer
            Dim rt As Integer
            For i = 0 To filterSet.size - 1
                rt = fixFilter(filterSet(i), name, careCase)
                If rt = fixFalse Then
                    fixFilterList = False
                ElseIf rt = fixTrue Then
                    fixFilterList = True
                End If
            Next
        End Function

        ''' <summary>
        ''' match name with a filter without sign, '*' and '?' are permited
        ''' </summary>
        ''' <param name="defination">the filter</param>
        ''' <param name="name">the original name</param>
        ''' <param name="careCase">care case</param>
        Public Function fixFilterLite(ByVal defination As String, ByVal name As String, Optional ByVal careCase As Boolean = False) As Boolean
            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim definationLen As Integer = strlen(defination)
            Dim nameLen As Integer = strlen(name)
            ' The appended NUL lets the loops below read one char past the logical end without
            ' going out of range.
            defination &= vbNullChar
            name &= vbNullChar

            While i < definationLen And j < nameLen
                If defination(i) = multiCharSign Then
                    i += 1
                    ' A run of '*' acts as one.
                    While defination(i) = multiCharSign
                        i += 1
                    End While
                    Dim matched As Boolean = False
                    ' Backtracking: for each occurrence in name of the char after the '*', the
                    ' rest of the filter is tried from there, and the first success wins. A '?'
                    ' after the '*' stands for any char of name.
                    While j <= nameLen
                        If careCase Then
                            While j <= nameLen
                                If name(j) = defination(i) OrElse defination(i) = singleCharSign Then Exit While
                                j += 1
                            End While
                        Else
                            While j <= nameLen
                                If Char.ToLower(name(j)) = Char.ToLower(defination(i)) OrElse defination(i) = singleCharSign Then Exit While
                                j += 1
                            End While
                        End If
                        j += 1
                        ' Substring(j - 1) starts at the found char, so the recursive call matches
                        ' it against defination(i) again.
                        matched = fixFilterLite(defination.Substring(i), name.Substring(j - 1), careCase)
                        If matched Then Exit While
                    End While
                    If Not matched Then Exit While
                    ' A successful recursive match consumed both rests, so both indices move to
                    ' their ends to pass the final check.
                    i = definationLen
                    j = nameLen
                    Exit While
                End If
                ' '?' consumes exactly one char of name.
                If defination(i) = singleCharSign Then
                    i += 1
                    j += 1
                Else
                    ' And binds tighter than Or, so this reads as (careCase And equal) Or (Not
                    ' careCase And equal ignoring case).
                    If Not (careCase And defination(i) = name(j) Or Not careCase And Char.ToLower(defination(i)) = Char.ToLower(name(j))) Then
                        Exit While
                    End If
                    i += 1
                    j += 1
                End If
            End While

            ' A '*' left at the end of the filter matches no chars.
            While i < definationLen AndAlso defination(i) = multiCharSign
                i += 1
            End While

            ' A match requires both strings to be used up.
            If i < definationLen Or j < nameLen Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' fix a filter with sign to name
        ''' </summary>
        ''' <param name="defination">the filter, a leading '-' rules out, a leading '+' matches</param>
        ''' <param name="name">the original name</param>
        ''' <param name="careCase">care case</param>
        ''' <returns>fixTrue, fixFalse or fixUndertermind</returns>
        Public Function fixFilter(ByRef defination As String, ByRef name As String, Optional ByVal careCase As Boolean = False) As Integer
            ' defination must not be empty. A '-' filter can only rule out; it never returns
            ' fixTrue.
            If defination(0) = cutSign Then
                If fixFilterLite(defination.Substring(1), name, careCase) Then
                    Return fixFalse
                End If
                Return fixUndertermind
            End If

            Dim start As Integer = 0
            ' A leading '+' is optional and is skipped before matching.
            If defination(0) = addSign Then
                start = 1
            End If
            If fixFilterLite(defination.Substring(start), name, careCase) Then
                Return fixTrue
            End If
            Return fixUndertermind
        End Function
    End Module
End Namespace
