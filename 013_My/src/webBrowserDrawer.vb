Imports System.IO
Imports System.Drawing
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Threading

Partial Public Class webBrowserDrawer

''' <summary>
''' Default upper bound for one capture, in milliseconds (three minutes).
''' </summary>
Public Const defaultWaitTime As Int32 = 180000
''' <summary>
''' Interval in milliseconds between checks on the drawing thread.
''' </summary>
Public Const defaultSleepTime As Int32 = 1000
Private WithEvents webBrowser As silentWebBrowser = Nothing
''' <summary>
''' Held for a whole save, so only one capture at a time uses the shared fields below.
''' </summary>
Private mutex As New Mutex
''' <summary>
''' The drawing thread is aborted only while this is held.
''' </summary>
Private drawMutex As New Mutex
Private url As String
Private bmp As Bitmap
Private format As ImageFormat
Private size As Size

''' <summary>
''' Stops and disposes the browser, then pumps messages until disposal completes. Errors are
''' ignored, and a control that is already disposing is left alone.
''' </summary>
Protected Friend Sub killWebBrowser(ByRef webBrowser As silentWebBrowser)
    On Error Resume Next
    If Not webBrowser Is Nothing Then
        If Not webBrowser.Disposing Then
            webBrowser.Stop()
            webBrowser.Dispose()
            Do Until webBrowser.IsDisposed
                Application.DoEvents()
            Loop
        End If
    End If
End Sub

''' <summary>
''' Creates or truncates the file and writes the image into it through the stream overload. Under
''' Resume Next a failing constructor leaves fs Nothing, which the next check reports.
''' </summary>
Public Sub save(ByRef url As String, ByRef fileName As String, ByRef format As ImageFormat, ByRef size As System.Drawing.Size, Optional ByVal waitTime As Int32 = defaultWaitTime)
    On Error Resume Next
    _errorHandle.raiseError("save webpage to file, url = " & url & ", fileName = " & fileName & ", format = " & format.ToString, errorHandle.errorType.information, ControlChars.NullChar, False, 0)
    Dim fs As New FileStream(fileName, FileMode.Create)
    If fs Is Nothing Then
        _errorHandle.raiseError("failed to create fileStream, check fileName, " & fileName, errorHandle.errorType.critical, ControlChars.NullChar, False, 0)
        Exit Sub
    End If
    save(url, fs, format, size, waitTime)
    fs.Close()
End Sub

''' <summary>
''' Runs __draw on a separate STA thread, which the WebBrowser control needs, and waits up to
''' waitTime for it, checking once a second. Any bitmap produced by then is written in the given
''' format, and the stream is flushed and rewound to 0. A Nothing stream becomes a new MemoryStream,
''' handed back through the ByRef argument.
''' </summary>
Public Sub save(ByRef url As String, ByRef stream As Stream, ByRef format As ImageFormat, ByRef size As System.Drawing.Size, Optional ByVal waitTime As Int32 = defaultWaitTime)
    On Error Resume Next
    Dim threadInstance As New Thread(New ThreadStart(AddressOf __draw))
    Dim startTime As Int64
    If stream Is Nothing Then
        stream = New MemoryStream
    Else
        stream.SetLength(0)
    End If
    _errorHandle.raiseError("save webpage to stream, url = " & url & ", format = " & format.ToString, errorHandle.errorType.information, ControlChars.NullChar, False, 0)

    threadInstance.TrySetApartmentState(ApartmentState.STA) '在STA模式下创建线程
    If mutex.WaitOne Then
        ' The request goes into fields for the drawing thread before that thread starts.
        copy(Me.format, format)
        copy(Me.size, size)
        copy(Me.url, url)
        startTime = ticksToMilliseconds(Now.Ticks)
        threadInstance.Start()
        Do While threadInstance.IsAlive And ticksToMilliseconds(Now.Ticks) - startTime < waitTime
            sleep(defaultSleepTime)
        Loop

        ' A thread still running after waitTime is aborted, and bmp is written only if it was set
        ' by then.
        If threadInstance.IsAlive Then
            If drawMutex.WaitOne Then
                threadInstance.Abort()
                drawMutex.ReleaseMutex()
            End If
        End If

        If bmp Is Nothing Then
        Else
            bmp.Save(stream, format)
            bmp.Dispose()
        End If
        ' Both fields are cleared so the next call starts without the previous browser or bitmap.
        webBrowser = Nothing
        bmp = Nothing

        mutex.ReleaseMutex()
    End If

    stream.Flush()
    stream.Seek(0, SeekOrigin.Begin)
End Sub

''' <summary>
''' Saves as JPEG.
''' </summary>
Public Sub save(ByRef url As String, ByRef stream As Stream, ByRef size As System.Drawing.Size, Optional ByVal waitTime As Int32 = defaultWaitTime)
    save(url, stream, ImageFormat.Jpeg, size, waitTime)
End Sub

Public Sub save(ByRef url As String, ByRef fileName As String, ByRef size As System.Drawing.Size, Optional ByVal waitTime As Int32 = defaultWaitTime)
    save(url, fileName, ImageFormat.Jpeg, size, waitTime)
End Sub

''' <summary>
''' Cancelling new windows keeps pop-ups from opening outside the captured control.
''' </summary>
Private Sub webBrowser_NewWindow(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles webBrowser.NewWindow
    On Error Resume Next

    e.Cancel = True
End Sub

End Class
