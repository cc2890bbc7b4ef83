' Exposes a file opened through Visual Basic's numbered-file functions as a System.IO.Stream. open
' takes a free file number and opens the file in binary mode. Read and Write then move one byte at
' a time with FileGet and FilePut, at a position held in the offset field. Seek and Position
' change that field without touching the file.
Option Explicit On
Option Strict On
Option Infer Off

Public Class binaryStream
    Inherits System.IO.Stream

#Region "可访问性"

    Overloads Overrides ReadOnly Property CanRead() As Boolean
        Get
            ' FreeFile never hands out 0, so closed marks a stream with no file opened.
            Return filepoint <> closed
        End Get
    End Property
    Overloads Overrides ReadOnly Property CanSeek() As Boolean
        Get
            Return True
        End Get
    End Property
    Overloads Overrides ReadOnly Property CanWrite() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region


#Region "清缓冲区"
    ''' <summary>
    ''' Nothing is buffered here; each byte goes straight to FilePut.
    ''' </summary>
    Overloads Overrides Sub Flush()

    End Sub
#End Region

#Region "长度"
    Overloads Overrides ReadOnly Property Length() As Long
        Get
            Return LOF(filepoint)
        End Get
    End Property
#End Region

#Region "当前数据偏差"
    Overloads Overrides Property Position() As Long
        Get
            Return offset
        End Get
        Set(ByVal value As Long)
            ' Any value is accepted; a position at or past the end makes Read return 0.
            offset = value
        End Set
    End Property
#End Region

#Region "读取"
    Overloads Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim b As Byte
        Dim readCount As Integer = 0
        ' Example: at position 98 of a 100-byte file, a request for 5 bytes copies 2, returns 2
        ' and leaves the position at 100.
        If Me.CanRead Then
            Dim i As Integer
            If buffer.Length < count Then
                ReDim buffer(count - 1)
            End If
            For i = 0 To count - 1
                ' The file is read from the stream's position; record numbers count from 1.
                If Me.offset + i >= LOF(Me.filepoint) Then
                    Exit For
                End If
                FileGet(Me.filepoint, b, Me.offset + i + 1)
                buffer(offset + i) = b
            Next
            ' After a full loop i equals count; after Exit For it equals the number of bytes
            ' copied.
            readCount = i
            Me.offset += readCount
        Else
            readCount = 0
        End If
        Return readCount
    End Function
#End Region

#Region "位置迁移"
    Overloads Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
        Select Case origin
            Case System.IO.SeekOrigin.Begin
                Me.offset = offset
            Case System.IO.SeekOrigin.Current
                Me.offset += offset
            Case System.IO.SeekOrigin.End
                ' offset is added to the length, as for any Stream: offset -10 on a 100-byte file
                ' gives position 90.
                Me.offset = LOF(Me.filepoint) + offset
        End Select
        Return Me.offset
    End Function
#End Region

#Region "修改流的大小"
    ''' <summary>
    ''' Does nothing, so the length changes only by writing past the end.
    ''' </summary>
    Overloads Overrides Sub SetLength(ByVal value As Long)

    End Sub
#End Region

#Region "写入"
    Overloads Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Dim i As Integer
        For i = 0 To count - 1
            ' Written at the stream's position; record numbers count from 1, as in Read.
            FilePut(Me.filepoint, buffer(offset + i), Me.offset + i + 1)
        Next
        ' Write has no end check, so writing past LOF extends the file.
        Me.offset += count
    End Sub
#End Region

#Region "内部句柄指针"
    Public Const closed As Integer = 0
    Protected Friend filepoint As Integer = closed
#End Region

#Region "内部指针偏差"
    Protected Friend offset As Long = 0
#End Region

#Region "新建、打开"
    Sub New()

    End Sub

    Sub New(ByRef filename As String, ByVal openAccess As OpenAccess, ByVal openShare As OpenShare)
        open(filename, openAccess, openShare)
    End Sub
    Sub open(ByRef filename As String, ByVal openAccess As OpenAccess, ByVal openShare As OpenShare)
        ' FreeFile returns the next unused number, which CanRead then treats as open; the position
        ' restarts at 0.
        filepoint = FreeFile()
        FileOpen(filepoint, filename, OpenMode.Binary, openAccess, openShare)
        offset = 0
    End Sub
#End Region
End Class
