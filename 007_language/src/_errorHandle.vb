' Formats a message with a type letter, a short time and the caller's source location. It then
' shows the message on the console or in a message box, and appends it to a UTF-16 log file. The
' errorHandle module holds the shared state: display mode, log stream, a mutex that serializes
' output, and the type letters to hide. Call initial(displayMode) to pick the display. Call
' initial(fileName) to open a log, or pass autologfile to open one named after the application on
' first use; finalize closes it.
Option Explicit On
Option Strict On
Imports base
Imports System.Text.Encoding
Imports newline.newline
Imports errorHandle.errorHandle
Imports errorHandle

'!
'! 错误处理函数模块
'!
Public Module _errorHandle
    '!
    '! 常规的错误处理
    Public Sub raiseError(ByRef errMsg As String, Optional ByVal errType As errorHandle.errorType = errorHandle.errorType.information, Optional ByVal errTypeChar As Char = Chr(0), Optional ByVal autologfile As Boolean = False, Optional ByVal additionaljump As Integer = 0)
        ' Uses the module-wide mode set by initial(displayMode). errMsg is passed by reference, so
        ' the caller's string is rewritten with the formatted text.
        raiseError(mode, errMsg, errType, errTypeChar, autologfile, additionaljump)
    End Sub

    Public Sub raiseError(ByVal mode As errorHandle.displayMode, ByRef errMsg As String, Optional ByVal errType As errorHandle.errorType = errorHandle.errorType.information, Optional ByVal errTypeChar As Char = Chr(0), Optional ByVal autologfile As Boolean = False, Optional ByVal additionaljump As Integer = 0)
        Dim prefix As String = Nothing
        Dim buff() As Byte  '编码缓冲区

        Dim currentStack As System.Diagnostics.StackFrame = Nothing
        Dim frameCount As Integer = 1
        ' Frame 0 is this method. The loop below walks past every raiseError frame, so the
        ' reported location is the first caller outside both overloads.
        currentStack = New System.Diagnostics.StackFrame(frameCount, True)

        Do While currentStack.GetMethod.Name = "raiseError"
            frameCount += 1
            currentStack = New System.Diagnostics.StackFrame(frameCount, True)
        Loop

        ' additionaljump moves further up the stack for callers that wrap raiseError in their own
        ' helper; a value of 1 reports the helper's caller.
        frameCount += additionaljump
        currentStack = New System.Diagnostics.StackFrame(frameCount, True)

        If errType = errorHandle.errorType.other Then
            prefix = errTypeChar
        Else
            ' The letter is taken by enum value from errorTypeChar, e.g. warning (6) gives 'w';
            ' only errorType.other uses the caller's errTypeChar.
            prefix = errorTypeChar(errType)
        End If

        prefix &= seperator
        prefix &= shortTime()
        prefix &= seperator

        ' The result has the shape "w, <time>, disk full, @a.vb(42):app.exe.save"; without debug
        ' symbols the file and line part becomes ##MISSING_PDB##.
        errMsg = prefix & errMsg
        errMsg &= seperator
        errMsg &= "@"
        If currentStack.GetFileName = Nothing Then
            errMsg &= "##MISSING_PDB##"
        Else
            errMsg &= currentStack.GetFileName
            errMsg &= "("
            errMsg &= System.Convert.ToString(currentStack.GetFileLineNumber)
            errMsg &= ")"
        End If
        errMsg &= ":"
        errMsg &= currentStack.GetMethod.Module.Name
        errMsg &= "."
        errMsg &= currentStack.GetMethod.Name

        If mutex.WaitOne Then
            ' Released in Finally, so a failed write does not leave other threads waiting.
            Try

                ' Display is skipped when the type's letter appears in skipErrorType; for
                ' errorType.other the letter checked is 'o', not errTypeChar. Silent mode shows
                ' nothing but still logs below.
                If skipErrorType.IndexOf(errorTypeChar(errType).ToString()) = -1 Then
                    'console stream
                    If mode = Global.errorHandle.displayMode.console Then
                        Console.WriteLine(errMsg)
                    Else
                        'message box stream
                        If mode = Global.errorHandle.displayMode.msgbox Then
                            MsgBox(errMsg)
                        End If
                    End If


                End If

                ' A log is opened only when asked for and none exists yet; its name is the
                ' application sign plus fileNameSuffix.
                If fileStream Is Nothing And autologfile Then

                    initial(applicationSign())
                End If

                If Not fileStream Is Nothing Then
                    If fileStream.CanWrite() Then
                        ' Each entry is written as UTF-16 bytes followed by the UTF-16 CRLF, then
                        ' flushed, so the file is current after every call.
                        buff = System.Text.Encoding.Unicode.GetBytes(errMsg)
                        fileStream.Write(buff, 0, buff.Length)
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

Namespace errorHandle
    Public Module errorHandle
        ''' <summary>
        ''' Order matches errorType values 0 to 9: application a, critical c, exclamation e,
        ''' information i, system s, other o, warning w, general g, exception x, unsupported u.
        ''' </summary>
        Public Const errorTypeChar As String = "aceisowgxu"
        Public Const seperator As String = ", "
        Public Const fileNameSuffix As String = ".errorHandle.log"
        '文件流
        Public fileStream As System.IO.FileStream = Nothing
        Public mode As displayMode
        ''' <summary>
        ''' The mutex is unnamed, so it serializes output only among threads of this process.
        ''' </summary>
        Public mutex As New System.Threading.Mutex
        ''' <summary>
        ''' Holds letters from errorTypeChar, e.g. "iw" hides information and warning messages on
        ''' screen; file logging is unaffected.
        ''' </summary>
        Public skipErrorType As String = ""

        Public Sub initial(ByRef fileName As String)
            ' Errors in any step are skipped. If opening fails, the previous, already closed
            ' stream stays in the field, and raiseError's CanWrite check then writes nothing.
            On Error Resume Next
            If Not fileStream Is Nothing Then
                fileStream.Flush()
                fileStream.Close()
                fileStream.Dispose()
            End If
            ' fileName is ByRef, so the caller's variable also gets the suffix. Append mode keeps
            ' earlier entries, and FileShare.Read lets others read the open log.
            fileName &= fileNameSuffix
            fixFileName(fileName)
            fileStream = New System.IO.FileStream(fileName, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
        End Sub

        Public Sub initial(ByVal newMode As displayMode)
            errorHandle.mode = newMode
        End Sub

        Public Sub finalize()
            ' The field keeps the closed stream, so later calls skip file output and autologfile
            ' does not reopen the log.
            If Not fileStream Is Nothing Then
                fileStream.Close()
                fileStream.Dispose()
            End If
        End Sub
    End Module

    Public Enum displayMode As Integer
        console = 0
        msgbox = 1
        silent = 2
    End Enum

    Public Enum errorType As Integer
        application = 0
        critical = 1
        exclamation = 2
        information = 3
        system = 4
        other = 5
        warning = 6
        general = 7
        exception = 8
        unsupported = 9
    End Enum
End Namespace
