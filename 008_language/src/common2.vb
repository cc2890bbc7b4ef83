Imports std
Imports stringFilter.stringfilter

Public Module common2
    ''' <summary>
    ''' replace all str's src with dst
    ''' </summary>
    ''' <param name="str">the string which replacement occur</param>
    ''' <param name="trans">the trans pair (src, dst)</param>
    ''' <param name="carecase">replacement is case sensitive?</param>
    ''' <remarks>only carecase = true, is verified!</remarks>
    Sub strrplc2(ByRef str As String, ByRef trans() As pair(Of String, String), Optional ByVal carecase As Boolean = True)
        ' Pairs are applied in array order, each to the output of the previous one, so ("a","b")
        ' then ("b","c") turns "a" into "c". String.Replace is ordinal and case-sensitive.
        Dim i As Integer
        For i = 0 To trans.Length - 1
            str = str.Replace(trans(i).first, trans(i).second)
        Next
    End Sub
    ''' <summary>
    ''' replace all str's src with dst
    ''' </summary>
    ''' <param name="str">the string which replacement occur</param>
    ''' <param name="trans">the trans pair (src, dst)</param>
    ''' <param name="carecase">replacement is case sensitive?</param>
    ''' <remarks>same as above.</remarks>
    Sub strrplc2(ByRef str As String, ByRef trans As vector(Of pair(Of String, String)), Optional ByVal carecase As Boolean = True)
        strrplc2(str, trans.dataSeries, carecase)
    End Sub
    ''' <summary>
    ''' seperate a string by the specified seperator chars
    ''' </summary>
    ''' <param name="str">the source string</param>
    ''' <param name="seperator">the seperator chars</param>
    ''' <param name="result">the result strings in a vector</param>
    ''' <remarks>
    ''' different from Microsoft.VisualBasic.Strings.Split(), this function
    ''' will return all sub string, even if the seperator chars connect
    ''' each other.
    ''' </remarks>
    Sub strsepar(ByRef str As String, ByRef seperator As String, ByRef result As vector(Of String))
        ' An existing vector is cleared and reused; Nothing gets a new one.
        If result Is Nothing Then
            result = New vector(Of String)
        Else
            result.clear()
        End If

        ' An empty seperator yields the whole string as the only item.
        If isemptystring(seperator) Then
            result.push_back(str)
        Else
            Dim pos As Integer = 0
            Dim front As Integer
            Dim curt As Integer
            Dim j As Integer
            Dim source_len As Integer = strlen(str)
            Dim seperator_len As Integer = strlen(seperator)

            ' Looping while pos equals the length too makes a trailing separator produce a final
            ' empty item; "a,,b," split on "," gives "a", "", "b", "".
            While pos <= source_len
                curt = source_len
                ' Each char of seperator is a separator; the earliest occurrence after pos ends
                ' the current item.
                For j = 0 To seperator_len - 1
                    front = str.IndexOf(seperator(j), pos)
                    If front < curt And front <> -1 Then
                        curt = front
                    End If
                Next
                result.push_back(strmid(str, pos, curt - pos))
                pos = curt + 1
            End While
        End If

        result.freeMemory()
    End Sub
    ''' <summary>
    ''' fix a series of filters to filter name
    ''' </summary>
    ''' <param name="filterSet">if match something it is true, if ruled out, it is false. default if false</param>
    ''' <param name="name"></param>
    ''' <param name="careCase"></param>
    ''' <remarks>it will return the last match fact.</remarks>
    Function fixFilterSet(ByRef filterSet As std.vector(Of String), ByRef name As String, Optional ByVal careCase As Boolean = False) As Boolean
        Return stringFilter.stringfilter.fixFilterList(filterSet, name, careCase)
    End Function
    ''' <summary>
    ''' fix a filter to name
    ''' </summary>
    ''' <param name="filter">filter, '*' and '?' are permited, a leading '-' or '+' is the sign</param>
    ''' <param name="name">the original name</param>
    ''' <param name="careCase">care case</param>
    ''' <remarks>this function specials for filter which is a single string.</remarks>
    Function fixFilter(ByRef filter As String, ByRef name As String, Optional ByVal careCase As Boolean = False) As Boolean
        fixFilter = False

        Dim rt As Integer = stringFilter.stringfilter.fixFilter(filter, name, careCase)
        If rt = fixUndertermind Then
            ' filter must not be empty, since its first char is read. A '-' filter that does not
            ' match returns True, so on its own it admits every name it does not rule out.
            If filter(0) = cutSign Then
                Return True
            Else
                Return False
            End If
        ElseIf rt = fixTrue Then
            Return True
        End If
    End Function

End Module
