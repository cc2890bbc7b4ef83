' Formats a diagnostic message, shows it on the console or in a message box, and appends it to the
' log file when one is open. The short overload forwards to the full one, using the display mode
' set for the whole module. The full overload walks up the call stack past its own frames. It then
' builds a line from the type character, the time, the message and the caller's location. While
' holding the shared mutex, it shows that line unless its type character is listed in
' skipErrorType, and writes it as UTF-16 to the shared file stream.
Imports std
Imports errorHandle

Public Module _errorHandle

    Public Sub raiseError(ByRef errMsg As String,
                          Optional ByVal errType As errorType = errorType.information,
                          Optional ByVal errTypeChar As Char = Nothing,
                          Optional ByVal autologfile As Boolean = False,
                          Optional ByVal additionaljump As Integer = 0)
        ' ===================================================================================
        ' for structure development
        ' due to raiseError sub is called by other code 
        ' therefore we need output de errMsg again
        ' we may print the message in the code which called raiseError
        ' ===================================================================================

        Call raiseError(errorHandle.errorHandle.mode, errMsg, errType, errTypeChar, autologfile, additionaljump)
    End Sub

    Public Sub raiseError(ByVal mode As displayMode,
                          ByRef errMsg As String,
                          Optional ByVal errType As errorType = errorType.information,
                          Optional ByVal errTypeChar As Char = Nothing,
                          Optional ByVal autologfile As Boolean = False,
                          Optional ByVal additionaljump As Integer = 0)

        Dim errTypeName As String = Nothing
        Dim sf As System.Diagnostics.StackFrame = Nothing
        Dim diagnositc As Integer = 1
        sf = New System.Diagnostics.StackFrame(diagnositc, True)
        ' Frame 1 is the direct caller, and every further frame named raiseError, such as the
        ' forwarding overload, is skipped, so the location reported is the first caller outside
        ' these methods.
        Do While sf.GetMethod().Name = "raiseError"
            diagnositc += 1 ' jump the level inside raiseError function
            sf = New System.Diagnostics.StackFrame(diagnositc, True)
        Loop

        ' additionaljump climbs further; assert passes 1 so the code that called assert is
        ' reported instead of assert itself.
        diagnositc += additionaljump
        sf = New System.Diagnostics.StackFrame(diagnositc, True)

        If errType = errorType.other Then
            errTypeName = CStr(errTypeChar)
        Else
            ' The enum value indexes errorTypeChar, so critical (1) gives "c" and information (3)
            ' gives "i".
            errTypeName = CStr(errorHandle.errorHandle.errorTypeChar.Chars(CType(errType, Integer)))
        End If
        ' The bare character is kept for the skipErrorType check, since errTypeName is extended
        ' below.
        Dim typeChar As String = errTypeName

        errTypeName = errTypeName + seperator
        errTypeName = errTypeName + shortTime()

        errTypeName = errTypeName + seperator

        ' errMsg is ByRef, so the caller's string is replaced by the full line, e.g. "i, <time>,
        ' text, @file.vb(12):module.method".
        errMsg = errTypeName + errMsg

        errMsg = errMsg + seperator
        errMsg = errMsg + "@"
        ' Without debug symbols the frame has no file name or line number, so a marker takes their
        ' place.
        If sf.GetFileName() = Nothing Then
            errMsg = errMsg + "##MISSING_PDB##"
        Else
            errMsg = errMsg + sf.GetFileName()
            errMsg = errMsg + "("
            errMsg = errMsg + Convert.ToString(sf.GetFileLineNumber())
            errMsg = errMsg + ")"
        End If

        errMsg = errMsg + ":"
        errMsg = errMsg + sf.GetMethod().Module.Name
        errMsg = errMsg + "."
        errMsg = errMsg + sf.GetMethod().Name

        ' thread safe
        ' single thread concept
        If mutex.WaitOne Then
            ' Released in Finally, so a failed write does not leave other threads waiting.
            Try
                ' skipErrorType only hides messages on screen; e.g. "i" keeps information messages
                ' off the console, yet they are still written to the log below.
                If errorHandle.errorHandle.skipErrorType.Contains(typeChar) = False Then
                    If mode = errorHandle.displayMode.console Then
                        Console.WriteLine(errMsg)
                    ElseIf mode = errorHandle.displayMode.msgbox Then
                        MsgBox(errMsg)
                    End If
                End If

                ' The log is opened on demand only when no stream exists yet and the caller asked
                ' for it.
                If fileStream Is Nothing = True And autologfile = True Then initial(defaultValue.applicationSign())

                If fileStream Is Nothing = False Then ' write into error handle file
                    If fileStream.CanWrite Then
                        Dim aa As Byte() = System.Text.Encoding.Unicode.GetBytes(errMsg)
                        fileStream.Write(aa, 0, aa.Length)
                        ' The newline is written as its own byte block after the message bytes,
                        ' then Flush pushes both to disk.
                        fileStream.Write(newline.newline.unicode().data, 0, newline.newline.unicode().size)
                        fileStream.Flush()
                    End If
                End If

            Finally
                mutex.ReleaseMutex()
            End Try
        End If

    End Sub

End Module
