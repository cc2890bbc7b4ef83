Imports std
Imports stringFilter

Public Module common2

    ''' <summary>
    ''' Each position is tried against every pair in array order, so a later pair sees the text an
    ''' earlier pair just wrote there. After a replacement the scan goes on from the last character
    ''' written, so the written text is not searched again. Example: "abc" with ("b","xy") becomes
    ''' "a" + "xy" + the last 3-1-1=1 character, giving "axyc".
    ''' </summary>
    Public Sub strrplc2(ByRef str As String, ByRef trans() As pair(Of String, String), Optional ByVal carecase As Boolean = True)
        If trans Is Nothing = False Then
            Dim vlen As New vector(Of Integer)

            For i As Integer = 0 To trans.Length - 1
                vlen.push_back(strlen(trans(i).first))
            Next


            Dim s As Integer = 0
            ' strlen(str) is read again on each pass because a replacement can change the length.
            Do While s < strlen(str)
                For i As Integer = 0 To trans.Length - 1
                    If strsame(str, s, trans(i).first, 0, vlen.data(i), carecase) Then
                        str = strleft(str, s) + trans(i).second + strright(str, strlen(str) - s - vlen.data(i))
                        If strlen(trans(i).second) > 0 Then s += strlen(trans(i).second) - 1
                    End If
                Next
                s += 1
            Loop
        End If

    End Sub


    Public Sub strrplc2(ByRef str As String, ByRef trans As vector(Of pair(Of String, String)), Optional ByVal carecase As Boolean = True)
        strrplc2(str, trans.dataSeries, carecase)
    End Sub

    ''' <summary>
    ''' Every character of seperator is a separator on its own. Each piece ends at the earliest of
    ''' them found after the piece's start.
    ''' </summary>
    Public Sub strsepar(ByRef str As String, ByRef seperator As String, ByRef result As vector(Of String))
        ' slow implementation
        ' strsepar("abcdefg",",",..)="abcdefg"
        '--------------------------------------------------------------------


        If result Is Nothing Then
            result = New vector(Of String)
        Else
            result.clear()
        End If

        If isemptystring(seperator) Then
            result.push_back(str)
        Else
            Dim lastpos As Integer = 0
            Dim length As Integer = strlen(str)
            Dim nextpos As Integer
            Dim slength As Integer = strlen(seperator)
            Dim j As Integer
            Dim p As Integer

            ' Using <= lets a trailing separator, or an empty str, still add a final piece.
            While lastpos <= length
                nextpos = length
                For j = 0 To slength - 1
                    p = str.IndexOf(seperator(j), lastpos)

                    If p < nextpos And p <> -1 Then nextpos = p
                Next

                result.push_back(strmid(str, lastpos, nextpos - lastpos))
                lastpos = nextpos + 1
            End While
        End If

        result.freeMemory()
    End Sub

    Public Function fixFilterSet(ByRef filterSet As vector(Of String),
                                 ByRef name As String,
                                 Optional careCase As Boolean = False) As Boolean
        Return stringFilter.stringfilter.fixFilterList(filterSet, name, careCase)
    End Function

    Public Function fixFilter(ByRef filter As String,
                              ByRef name As String,
                              Optional careCase As Boolean = False) As Boolean
        Dim result As Boolean = False
        Select Case stringFilter.stringfilter.fixFilter(filter, name, careCase)
            Case fixUndertermind
                ' An undetermined result still counts as a match when the filter starts with "-".
                ' fixFalse gives False.
                If filter.Chars(0) = cutSign Then
                    result = True
                Else
                    result = False
                End If
            Case fixTrue
                result = True
            Case Else
                result = False
        End Select
        Return result
    End Function

    Public Sub assert(ByVal v As Boolean, Optional ByRef msg As String = Nothing)
        If v Then

        Else
            ' The jump of 1 reports the caller of assert rather than assert itself.
            ' Application.Exit returns to the caller, so code after a failed assert still runs.
            If msg Is Nothing = False Then raiseError(msg, errorHandle.errorType.critical, Nothing, False, 1)
            Windows.Forms.Application.Exit()
        End If
    End Sub
End Module
