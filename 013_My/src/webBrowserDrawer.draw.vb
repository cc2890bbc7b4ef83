Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class webBrowserDrawer

''' <summary>
''' Thread body of save: a browser of the given size loads url, and once the document is complete
''' it is drawn into bmp under drawMutex, so that save never aborts the thread mid-drawing.
''' </summary>
Private Sub __draw()
    On Error Resume Next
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
        webBrowser.DrawToBitmap(bmp, New Rectangle(0, 0, size.Width, size.Height))
        drawMutex.ReleaseMutex()
    End If
    killWebBrowser(webBrowser)
End Sub

End Class
