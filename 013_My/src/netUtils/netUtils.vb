' Helpers for HTTP: they ensure an address carries an http or https header, fetch a page with
' retries through HttpWebRequest, test for dead links, save a page as an MHT file through CDO, and
' URL-encode text. requestHttpWeb is the shared step. checkHttpDeadlink and readHttpWeb call it up
' to a set number of times and stop at the first response. It rewrites the caller's address in
' place before requesting it. Failures are absorbed by On Error Resume Next and reported through
' return values and _errorHandle log entries, not exceptions.
Imports System.Net
Imports CDO
Imports ADODB

Namespace netUtils
    Public Module netUtils
        Public Const httpAddressHeader As String = "http://"
        Public Const httpsAddressHeader As String = "https://"

        ''' <summary>
        ''' Compares the start of address with each header through strsame. Or and And evaluate both
        ''' sides, so both comparisons always run.
        ''' </summary>
        Public Function availableHttpAddress(ByRef address As String, Optional ByVal includeHttps As Boolean = True) As Boolean
            Return strsame(address, httpAddressHeader, httpAddressHeader.Length, True) Or _
                    (includeHttps And strsame(address, httpsAddressHeader, httpsAddressHeader.Length, True))
        End Function

        Public Sub checkHttpAddress(ByRef address As String, Optional ByVal includeHttps As Boolean = True)
            If Not availableHttpAddress(address, includeHttps) Then address = httpAddressHeader & address
        End Sub

        ''' <summary>
        ''' Returns True only when all checkTimes requests failed and the loop ran out. A success on
        ''' the third of five tries leaves i = 2 and gives False. A checkTimes of 0 gives True
        ''' without any request.
        ''' </summary>
        Public Function checkHttpDeadlink(ByRef address As String, Optional ByVal useProxy As Boolean = False, Optional ByRef proxy As String = Nothing, Optional ByVal checkTimes As Integer = 5) As Boolean
            Dim response As HttpWebResponse = Nothing
            _errorHandle.raiseError("check dead link of url = " & address, errorHandle.errorType.information, ChrW(0), False, 0)
            Dim i As Integer
            For i = 0 To checkTimes - 1
                If requestHttpWeb(address, response, useProxy, proxy) Then Exit For
            Next
            If Not response Is Nothing Then response.Close()
            Return i = checkTimes
        End Function

        Public Function requestHttpWeb(ByRef address As String, ByRef response As HttpWebResponse, Optional ByVal useProxy As Boolean = False, Optional ByRef proxy As String = Nothing) As Boolean
            ' GetResponse throws for failed connections and HTTP error statuses. The error is
            ' skipped, response keeps the value it had on entry, and False follows when that value
            ' was Nothing.
            On Error Resume Next
            Dim request As HttpWebRequest = Nothing
            checkHttpAddress(address, True)
            _errorHandle.raiseError("request webpage from url = " & address, errorHandle.errorType.information, ChrW(0), False, 0)
            request = WebRequest.Create(address)
            ' The given proxy is used only when useProxy is set and proxy is not empty; otherwise
            ' the system proxy applies.
            If useProxy And Not isemptystring(proxy) Then
                request.Proxy = New WebProxy(proxy)
            Else
                request.Proxy = WebRequest.GetSystemWebProxy()
            End If
            request.KeepAlive = True
            request.UserAgent = navigator.userAgent.ie6InWS2003
            response = CType(request.GetResponse, HttpWebResponse)
            Return Not (response Is Nothing)
        End Function

        Public Function readHttpWeb(ByRef address As String, ByRef result As String, Optional ByRef encoding As System.Text.Encoding = Nothing, Optional ByVal useProxy As Boolean = False, Optional ByRef proxy As String = Nothing, Optional ByVal requestTimes As Integer = 5) As Boolean
            On Error Resume Next
            Dim response As HttpWebResponse = Nothing
            Dim sr As System.IO.StreamReader = Nothing
            ' Starts empty so that every failure path returns "".
            result = ""
            Dim i As Integer
            For i = 0 To requestTimes - 1
                If requestHttpWeb(address, response, useProxy, proxy) Then Exit For
            Next
            ' An i below requestTimes means one of the attempts got a response.
            If i < requestTimes Then
                _errorHandle.raiseError("get response from server, url = " & address, errorHandle.errorType.information, ChrW(0), False, 0)
                ' A failed attempt above leaves its error in Err; from here Err tells whether the
                ' body was read whole.
                Err.Clear()
                ' Without an encoding, the reader uses its default UTF-8 decoding with
                ' byte-order-mark detection.
                If encoding Is Nothing Then
                    sr = New System.IO.StreamReader(response.GetResponseStream)
                Else
                    sr = New System.IO.StreamReader(response.GetResponseStream, encoding)
                End If
                copy(result, sr.ReadToEnd)
                closestream(sr)
                response.Close()
                Return Err.Number = 0
            Else
                _errorHandle.raiseError("no response from server, url = " & address, errorHandle.errorType.exception, ChrW(0), False, 0)
                If Not response Is Nothing Then response.Close()
                Return False
            End If
        End Function

        Public Function saveWebToMHT(ByRef address As String, ByRef outputFile As String) As Boolean
            On Error Resume Next
            Dim message As New MessageClass
            checkHttpAddress(address, True)
            _errorHandle.raiseError("save webpage to mht from url = " & address, errorHandle.errorType.information, ChrW(0), False, 0)
            message.Configuration = New CDO.Configuration
            ' Builds the MHTML body for the page at address with the cdoSuppressAll flag.
            message.CreateMHTMLBody(address, CdoMHTMLFlags.cdoSuppressAll, "", "")
            ' Overwrites outputFile if it already exists.
            message.GetStream().SaveToFile(outputFile, SaveOptionsEnum.adSaveCreateOverWrite)
            ' Failed steps are skipped under Resume Next, so the error number decides the result.
            Return Err.Number = 0 AndAlso Not (message.GetStream() Is Nothing)
        End Function

        Public Function urlencode(ByRef s As String, Optional ByRef e As System.Text.Encoding = Nothing) As String
            ' e is ByRef, so a caller's variable that holds Nothing comes back set to the UTF-8
            ' encoding; urldecode does the same.
            If e Is Nothing Then e = encoding.encoding.utf8()
            Return System.Web.HttpUtility.UrlEncode(s, e)
        End Function

        Public Function urldecode(ByRef s As String, Optional ByRef e As System.Text.Encoding = Nothing) As String
            If e Is Nothing Then e = encoding.encoding.utf8()
            Return System.Web.HttpUtility.UrlDecode(s, e)
        End Function

    End Module
End Namespace
