' Builds timestamped error lines and sends them to the console or a message box and to an optional
' log file. The work is done in the second raiseError overload; the first one only supplies the
' display mode stored in the errorHandle module. The output stream, the skip list and the mutex
' all live in that module and are shared here, so a call to errorHandle.initial decides whether
' anything is written to disk. A filtered type is still logged.
Imports common, errorHandle, defaultValue, newline

Public Module _errorHandle

    Public Sub raiseError(ByRef errMsg As String, Optional ByVal errType As errorHandle.errorType = errorType.information, Optional ByVal errTypeChar As Char = Chr(0), Optional ByVal autologfile As Boolean = False, Optional ByVal additionaljump As Integer = 0)

        ' Uses the mode last set through errorHandle.initial(displayMode), which is console (the
        ' first enum value) until it is changed.
        raiseError(errorHandle.mode, errMsg, errType, errTypeChar, autologfile, additionaljump)

    End Sub

    Public Sub raiseError(ByVal mode As errorHandle.displayMode, ByRef errMsg As String, Optional ByVal errType As errorHandle.errorType = errorType.information, Optional ByVal errTypeChar As Char = Chr(0), Optional ByVal autologfile As Boolean = False, Optional ByVal additionaljump As Integer = 0)

        Dim log As Byte()
        Dim prefix As String = Nothing

        ' The position of each errorType value matches its letter in "aceis", so the letters
        ' cannot be looked up for other, which has to take its letter from errTypeChar instead.
        If errType = errorHandle.errorType.other Then
            prefix = errTypeChar
        Else
            prefix = errorTypeChar(errType)
        End If

        ' The letter is captured before the prefix grows, because the skip list is checked against
        ' this single letter.
        Dim typeChar As Char = prefix(0)

        prefix &= seperator & shortTime() & seperator

        ' errMsg is ByRef, so the caller's string is rewritten. For example, information with
        ' "disk full" becomes "i, <shortTime()>, disk full, @##CANNOTTRACE##".
        errMsg = prefix & errMsg
        errMsg &= seperator
        errMsg &= "@"
        errMsg &= "##CANNOTTRACE##"

        If mutex.WaitOne Then
            ' Released in Finally, so a failed write does not leave other threads waiting.
            Try

                ' The skip list only suppresses the display; the file write below still happens.
                If _skipErrorType.IndexOf(typeChar) = -1 Then

                    If mode = errorHandle.displayMode.console Then
                        Console.WriteLine(errMsg)

                    ElseIf mode = errorHandle.displayMode.msgbox Then
                        MsgBox(errMsg)

                    End If

                End If

                ' With autologfile set, the first call opens a log named after applicationSign().
                If fileStream Is Nothing And autologfile Then
                    errorHandle.initial(applicationSign())
                End If

                If Not fileStream Is Nothing Then
                    ' A closed stream reports CanWrite as False, so the write is skipped after
                    ' finalize or after a failed reopen.
                    If fileStream.CanWrite Then
                        ' The text is written as UTF-16 bytes, followed by the matching Unicode
                        ' newline bytes.
                        log = System.Text.Encoding.Unicode.GetBytes(errMsg)

                        fileStream.Write(log, 0, log.Length)
                        fileStream.Write(newline.unicode.data, 0, newline.unicode.size)

                        fileStream.Flush()

                    End If
                End If

            Finally
                mutex.ReleaseMutex()
            End Try

        End If

    End Sub

End Module
