' Holds the state shared by raiseError: the display mode, the mutex that serialises output, the
' type characters kept off screen, and the append-mode log stream. initial with a name reopens the
' log, initial with a mode sets where messages appear, and finalize closes the stream.
Imports std
Imports System.Threading
Imports System.IO

Namespace errorHandle


    Public Module errorHandle
        ''' <summary>
        ''' Indexed by errorType values 0 to 4, so the character order must follow the enum order.
        ''' </summary>
        Public Const errorTypeChar = "aceis"
        Public Const seperator = ", "
        Public Const fileNameSuffix = ".errorHandle.log"
        Public fileStream As FileStream
        Public mode As displayMode
        Public mutex As New Threading.Mutex
        Public _skipErrorType As String = ""

        Public Property skipErrorType() As String
            Get
                Return _skipErrorType
            End Get
            Set(ByVal value As String)
                _skipErrorType = value
            End Set
        End Property

        Public Sub initial(ByRef fileName As String)
            ' Failures while closing or opening are ignored, so fileStream may be left disposed or
            ' Nothing.
            On Error Resume Next

            ' close file stream (if already initial)
            If fileStream Is Nothing = False Then
                fileStream.Close()
                fileStream.Dispose()
            End If

            ' fileName is ByRef, so the caller's variable also gains the suffix.
            fileName = fileName + fileNameSuffix

            fixFileName(fileName)

            ' Append keeps earlier entries, and FileShare.Read lets others read the log while it
            ' is open.
            fileStream = New FileStream(fileName, FileMode.Append, FileAccess.Write, FileShare.Read)
        End Sub

        Public Sub initial(ByVal newMode As displayMode)
            mode = newMode
        End Sub

        Public Sub finalize()
            If fileStream Is Nothing = False Then
                fileStream.Close()
                fileStream.Dispose()
            End If
        End Sub
    End Module

    Public Enum displayMode As Integer
        console = 0
        msgbox = 1
    End Enum

    Public Enum errorType As Integer
        application = 0 ' for developer's bug
        critical = 1  ' programme shut down
        exclamation = 2 ' important work failed
        information = 3 ' general runtime process information
        system = 4 ' api call failed
        other = 5 ' other user defined
    End Enum

End Namespace
