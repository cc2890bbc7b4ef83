Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class webBrowserDrawer

''' <summary>
''' Thread body of save: a browser of the given size loads url, and once the document is complete
''' it is drawn into bmp under drawMutex, so that save never aborts the thread mid-drawing.
''' </summary>
Private Sub __draw()
    Try
        webBrowser = New silentWebBrowser
        webBrowser.ScrollBarsEnabled = False
        webBrowser.Size = size
        webBrowser.Navigate(url)
        Do Until webBrowser.ReadyState = WebBrowserReadyState.Complete
            Application.DoEvents()
            sleep(defaultSleepTime \ 10)
        Loop
        If drawMutex.WaitOne Then
            bmp = New Bitmap(size.Width, size.Height)
            webBrowser.DrawToBitmap(bmp, New Rectangle(Point.Empty, size))
            drawMutex.ReleaseMutex()
        End If
        killWebBrowser(webBrowser)
    Catch ex As Exception
        _errorHandle.raiseError("failed to draw webpage, url = " & url & ", " & ex.Message, errorHandle.errorType.exception, ControlChars.NullChar, False, 0)
    End Try
End Sub

End Class
