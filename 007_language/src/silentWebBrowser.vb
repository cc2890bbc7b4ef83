''' <summary>
''' WebBrowser control that puts the underlying browser object into silent mode as soon as it is
''' attached, so it shows no dialog boxes. It drops its reference on detach.
''' </summary>
Public Class silentWebBrowser
    Inherits System.Windows.Forms.WebBrowser

    Private webBrowser2 As SHDocVw.IWebBrowser2

    Protected Overrides Sub AttachInterfaces(ByVal nativeActiveXObject As Object)
        Me.webBrowser2 = CType(nativeActiveXObject, SHDocVw.IWebBrowser2)
        Me.webBrowser2.Silent = True
        MyBase.AttachInterfaces(nativeActiveXObject)
    End Sub

    Protected Overrides Sub DetachInterfaces()
        Me.webBrowser2 = Nothing
        MyBase.DetachInterfaces()
    End Sub

End Class
