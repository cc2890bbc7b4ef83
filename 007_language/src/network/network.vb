' URL scheme prefixes for HTTP and HTTPS, plus the browser's blank page address.
Namespace network
    Public Module network
        Public Const httpAddressHeader As String = "http://"
        Public Const httpsAddressHeader As String = "https://"
        Public Const ieBlankPage As String = "about:blank"
    End Module
End Namespace
