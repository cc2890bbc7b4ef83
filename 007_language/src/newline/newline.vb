' Line-break values built on first use and cached. They are CRLF as a string, the same CRLF
' encoded as four UTF-16 bytes, and a SQL expression joining CR and LF characters.
Namespace newline
    Public Module newline
        Private _unicode As bytes = Nothing
        Private _incode As String = Nothing
        Private _sql As String = Nothing

        Public Function incode() As String
            If _incode Is Nothing Then
                _incode = vbCrLf
            End If
            Return _incode
        End Function
        Public Function unicode() As bytes
            If _unicode Is Nothing Then
                ' raiseError writes these bytes after each log entry, matching the log's UTF-16
                ' text.
                _unicode = New bytes(System.Text.Encoding.Unicode.GetBytes(incode()))
            End If
            Return _unicode
        End Function
        Public Function sql() As String
            If _sql Is Nothing Then
                _sql = "char(13)+char(10)"
            End If
            Return _sql
        End Function
    End Module
End Namespace
