' Replacement for the CDO COM library (Windows only): the members that netUtils.saveWebToMHT calls.
' CreateMHTMLBody fetches the page over HTTP with System.Net and builds a MIME multipart/related
' (MHTML) body; GetStream hands that body on as an ADODB.Stream (ADODB.vb beside this file).
Imports System.Net
Imports System.Text

Namespace Global.CDO

    ''' <summary>What CreateMHTMLBody leaves out of the page; with cdoSuppressAll only the page itself.</summary>
    Public Enum CdoMHTMLFlags
        cdoSuppressAll = 31
    End Enum

    ''' <summary>Settings of a message; the callers set no field.</summary>
    Public Class Configuration
    End Class

    Public Class MessageClass
        Public Configuration As Configuration
        Private body() As Byte

        ''' <summary>Fetches url and makes it the one part of a multipart/related body.</summary>
        Public Sub CreateMHTMLBody(ByVal url As String, ByVal flags As CdoMHTMLFlags, _
                                   ByVal userName As String, ByVal password As String)
            body = Nothing
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            If Not String.IsNullOrEmpty(userName) Then request.Credentials = New NetworkCredential(userName, password)
            Dim page() As Byte
            Dim contentType As String
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Using s As New IO.MemoryStream
                    response.GetResponseStream().CopyTo(s)
                    page = s.ToArray()
                End Using
                contentType = response.ContentType
            End Using
            If String.IsNullOrEmpty(contentType) Then contentType = "text/html"
            Dim boundary As String = "----=_NextPart_" & Guid.NewGuid().ToString("N")
            Dim mht As New StringBuilder
            mht.Append("MIME-Version: 1.0" & vbCrLf)
            mht.Append("Date: " & DateTime.UtcNow.ToString("r") & vbCrLf)
            mht.Append("Content-Type: multipart/related; type=""text/html""; boundary=""" & boundary & """" & vbCrLf & vbCrLf)
            mht.Append("This is a multi-part message in MIME format." & vbCrLf & vbCrLf)
            mht.Append("--" & boundary & vbCrLf)
            mht.Append("Content-Type: " & contentType & vbCrLf)
            mht.Append("Content-Transfer-Encoding: base64" & vbCrLf)
            mht.Append("Content-Location: " & url & vbCrLf & vbCrLf)
            mht.Append(Convert.ToBase64String(page, Base64FormattingOptions.InsertLineBreaks) & vbCrLf & vbCrLf)
            mht.Append("--" & boundary & "--" & vbCrLf)
            body = Encoding.ASCII.GetBytes(mht.ToString())
        End Sub

        ''' <summary>The body built by CreateMHTMLBody, or Nothing before one is built.</summary>
        Public Function GetStream() As ADODB.Stream
            If body Is Nothing Then Return Nothing
            Return New ADODB.Stream(body)
        End Function
    End Class

End Namespace
