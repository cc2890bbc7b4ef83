' Holds the shared state behind raiseError: the error categories and their letters, the display
' mode, the skip list, the log stream and the mutex that serialises writers. Callers set the
' display mode and open the log with the initial overloads, and they close the log with finalize.
Namespace errorHandle
Public Enum errorType
    application
    critical
    exclamation
    information
    system
    other
End Enum

Public Enum displayMode
    console
    msgbox
End Enum

Public Module errorHandle
    ''' <summary>
    ''' Indexed by the errorType value, so this order must track the enum.
    ''' </summary>
    Public Const errorTypeChar As String = "aceis"
    Public Const seperator As String = ", "
    Public Const fileNameSuffix As String = ".errorHandle.log"
    Public fileStream As System.IO.FileStream
    Public _skipErrorType As String = ""

    Public mutex As System.Threading.Mutex = New System.Threading.Mutex()
    Public mode As displayMode

    Public Sub initial(ByRef fileName As String)

        ' Errors are swallowed. If opening fails, fileStream keeps the old closed stream, and
        ' writes are then skipped.
        On Error Resume Next

        If Not fileStream Is Nothing Then
            fileStream.Flush()
            fileStream.Close()
        End If

        ' fileName is ByRef, so the caller's variable also gains the suffix.
        fileName &= fileNameSuffix
        common.fixFileName(fileName)

        ' Append mode keeps earlier logs, and FileShare.Read lets other processes read the file
        ' while it is open.
        fileStream = New System.IO.FileStream(fileName, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.Read)

    End Sub

    Public Sub initial(ByVal newMode As displayMode)
        mode = newMode
    End Sub

    Public Property skipErrorType() As String
        Get
            Return _skipErrorType
        End Get
        Set(ByVal Value As String)
            _skipErrorType = Value
        End Set
    End Property

    ''' <summary>
    ''' The stream is closed but not cleared, so later writes are skipped rather than reopening the
    ''' file.
    ''' </summary>
    Public Sub finalize()
        If fileStream IsNot Nothing Then
            fileStream.Close()
        End If
    End Sub
End Module
End Namespace
