Imports std
Imports std.vector
Imports std.common
Imports std.errorHandle
Imports base
Imports System.Net
Imports System.IO
Imports System.Text


Namespace netUtils
    Public Module netUtils
        Public Const httpAddressHeader As String = "http://"
        Public Const httpsAddressHeader As String = "https://"
        ''' <summary>
        ''' And binds tighter than Or here, so the result is the http test Or (includeHttps And the
        ''' https test). With includeHttps False, an https address counts as unavailable.
        ''' </summary>
        Public Function availableHttpAddress(ByRef address As String, Optional ByVal includeHttps As Boolean = True) As Boolean

            availableHttpAddress = _
                strsame(address, httpAddressHeader, httpAddressHeader.Length, True) Or _
                includeHttps And _
                strsame(address, httpsAddressHeader, httpsAddressHeader.Length, True)
        End Function

        Public Sub checkHttpAddress(ByRef address As String, Optional ByVal includeHttps As Boolean = True)
            If availableHttpAddress(address, includeHttps) Then
                ' address is available
                'do nothing
            Else
                'address is not available
                'add http to address
                address = httpAddressHeader + address
            End If
        End Sub

        ''' <summary>
        ''' Returns True when the link looks dead. cnt reaches checkTimes only if every attempt
        ''' failed; with checkTimes 0 no request is made and the result is True. The caller's
        ''' address may be rewritten through requestHttpWeb.
        ''' </summary>
        Public Function checkHttpDeadlink(ByRef address As String, Optional ByVal useProxy As Boolean = False, _
                                         Optional ByRef proxy As String = Nothing, Optional ByVal checkTimes As Integer = 5) As Boolean
            Dim cnt As Integer
            Dim response As HttpWebResponse = Nothing
            raiseError("check dead link of url = " + address, errorType.information)

            For cnt = 0 To checkTimes - 1
                If requestHttpWeb(address, response, useProxy, proxy) Then
                    'ok, go on
                    Exit For
                Else
                    'failed
                    'try again
                    'if out of range, then all check faild
                    ' return:
                    '       check faild
                End If
                ' response will be release in this loop
            Next

            ' Closes the response from the successful attempt, if there was one.
            If response IsNot Nothing Then
                response.Close()
            Else
                'do nothing
            End If

            Return cnt = checkTimes


        End Function

        ''' <summary>
        ''' Any exception is skipped by On Error Resume Next. A failed Create or GetResponse
        ''' therefore leaves response as it was passed in, and the result depends only on whether
        ''' response is set. address is normalised in place by checkHttpAddress.
        ''' </summary>
        Public Function requestHttpWeb(ByRef address As String, ByRef response As HttpWebResponse, _
                   Optional ByVal useProxy As Boolean = False, _
                   Optional ByRef proxy As String = Nothing) As Boolean
            On Error Resume Next
            Dim request As HttpWebRequest = Nothing

            checkHttpAddress(address, True)
            raiseError("request webpage from url = " + address, errorType.information)

            request = DirectCast(WebRequest.Create(address), HttpWebRequest)


            ' set up proxy
            If useProxy And Not isemptystring(proxy) Then
                ' Applied only when useProxy is set and the proxy string is not empty.
                request.Proxy = New WebProxy(proxy)
            End If


            request.KeepAlive = True
            request.UserAgent = navigator.userAgent.ie6InWS2003

            response = DirectCast(request.GetResponse(), HttpWebResponse)

            Return Not response Is Nothing

        End Function

        ''' <summary>
        ''' Retries up to requestTimes times, then reads the whole body as text into result. Without
        ''' an encoding, StreamReader uses its default of UTF-8 with byte-order-mark detection.
        ''' Returns False with result empty when no attempt got a response.
        ''' </summary>
        Public Function readHttpWeb(ByRef address As String, ByRef result As String, _
                                    Optional ByRef encoding As System.Text.Encoding = Nothing, _
                                    Optional ByVal useProxy As Boolean = False, _
                                    Optional ByRef proxy As String = Nothing, _
                                    Optional ByVal requestTimes As Integer = 5) As Boolean
            On Error Resume Next
            Dim cnt As Integer
            Dim response As HttpWebResponse = Nothing
            Dim readstream As StreamReader = Nothing
            result = ""

            For cnt = 0 To requestTimes - 1
                If requestHttpWeb(address, response, useProxy, proxy) Then
                    'ok, go on
                    Exit For
                Else
                    'failed
                    'try again
                    'if out of range, then all request faild
                    ' return:
                    '       request faild
                End If
                ' response will be release in this loop
            Next
            If cnt < requestTimes Then
                ' can get response from server
                raiseError("get response from server, url = " + address, errorType.information)
                ' a failed request above leaves its error in Err; from here Err tells if the body was read whole
                Err.Clear()

                If encoding Is Nothing Then
                    readstream = New StreamReader(response.GetResponseStream)

                Else
                    readstream = New StreamReader(response.GetResponseStream, encoding)

                End If
                copy(result, readstream.ReadToEnd())
                closestream(readstream)
                ' finished
                response.Close()
                ' Under On Error Resume Next, a failure while reading or closing is not thrown but
                ' leaves Err.Number nonzero, which turns the result False.
                Return Err.Number = 0
            End If
            ' no response
            ' output alert
            raiseError("no response from server, url = " + address, errorType.warning)
            If response IsNot Nothing Then
                response.Close()
            Else
                'response have not created
            End If
            Return False

        End Function

        ''' <summary>
        ''' With an encoding, HttpUtility encodes a space as +; without one, Uri.EscapeDataString
        ''' encodes it as %20.
        ''' </summary>
        Public Function urlencode(ByRef s As String, Optional ByRef e As System.Text.Encoding = Nothing) As String
            If e IsNot Nothing Then Return System.Web.HttpUtility.UrlEncode(s, e)
            Return Uri.EscapeDataString(s)

        End Function

        ''' <summary>
        ''' HttpUtility.UrlDecode turns + into a space, while Uri.UnescapeDataString leaves + as it
        ''' is.
        ''' </summary>
        Public Function urldecode(ByRef s As String, Optional ByRef e As System.Text.Encoding = Nothing) As String
            If e IsNot Nothing Then Return System.Web.HttpUtility.UrlDecode(s, e)
            Return Uri.UnescapeDataString(s)

        End Function
    End Module
End Namespace
