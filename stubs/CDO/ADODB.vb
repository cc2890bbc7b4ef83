' Replacement for the ADODB COM library (Windows only): the stream that CDO.MessageClass.GetStream
' hands out and its SaveToFile, with the one save option netUtils uses.
Namespace Global.ADODB

    Public Enum SaveOptionsEnum
        adSaveCreateOverWrite = 2
    End Enum

    Public Class Stream
        Private ReadOnly content() As Byte

        Public Sub New(ByVal content() As Byte)
            Me.content = content
        End Sub

        ''' <summary>Writes the content to fileName; adSaveCreateOverWrite replaces a file that exists.</summary>
        Public Sub SaveToFile(ByVal fileName As String, ByVal options As SaveOptionsEnum)
            Dim mode As IO.FileMode = If(options = SaveOptionsEnum.adSaveCreateOverWrite, IO.FileMode.Create, IO.FileMode.CreateNew)
            Using fs As New IO.FileStream(fileName, mode)
                fs.Write(content, 0, content.Length)
            End Using
        End Sub
    End Class

End Namespace
