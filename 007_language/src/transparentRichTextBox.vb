' RichTextBox that paints with a transparent background. It takes over painting, allows a
' transparent BackColor, adds an extended window style and leaves background painting empty.
Imports System.Windows.Forms

Public Class transparentRichTextBox
    Inherits RichTextBox

    Public Sub New()
        Me.SetStyle(ControlStyles.UserPaint, True)

        '如果要使背景设置生效，这一句是必需的
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            ' Read from the base each time the window handle is created, so the extra style
            ' applies whenever the window is rebuilt.
            Dim myCp As CreateParams = MyBase.CreateParams
            myCp.ExStyle = myCp.ExStyle Or &H20
            Return myCp
        End Get
    End Property

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        '覆盖了父类的OnPaintBackground()方法
        '注释掉或者使之为空，使之不产生任何操作，就可以使得背景透明
    End Sub

End Class
