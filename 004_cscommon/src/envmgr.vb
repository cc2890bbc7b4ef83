' Keeps the console's settings in envmgr as a string-to-string map, and names the known settings
' and their defaults in two constant classes whose members pair up by name. Values are stored as
' text, so numeric defaults must be converted to strings before setenv.
Imports std
Imports nettalk
Imports base

Public Class envmgr
    Protected friend _env As New map(Of String, String)
    Public Function getenv(ByRef name As String) As String
        ' Looks the name up once; an unset name yields Nothing rather than an empty string.
        Dim node As map(Of String, String).node = _env.find(name)
        If (Not node Is Nothing) Then
            Return node.value()
        Else
            Return Nothing
        End If
    End Function

    Public Sub setenv(ByRef name As String, ByRef value As String)
        ' Assigning through data inserts a new name or overwrites an existing one.
        _env.data(name) = value
    End Sub

    Public ReadOnly Property envs() As map(Of String, String)
        Get
            Return _env
        End Get
    End Property
End Class

Public Class defenvname
    Public Const serverAddress As String = "server_address"
    Public Const serverPort As String = "server_port"
    Public Const inputBuffLen As String = "input_buff_length"
    Public Const forecolor As String = "forecolor"
    Public Const backcolor As String = "backcolor"
    Public Const outputBuffLen As String = "output_buff_length"
    Public Const cmdprefix As String = "cmd_prefix"
    Public Const fontfamily As String = "font_family"
    Public Const fontsize As String = "font_size"
    Public Const retryTimes As String = "retry_times"
End Class

Public Class defenvvalue
    Public Const serverAddress As String = "localhost"
    ''' <summary>
    ''' Defaults to the port the server listens on, defined in the port class.
    ''' </summary>
    Public Const serverPort As Integer = port.server
    Public Const inputBuffLen As Integer = 1024
    Public Const outputBuffLen As Integer = 65536
    Public Const forecolor As Integer = &HFFC0C0C0
    Public Const backcolor As Integer = &HFF000000
    Public Const cmdprefix As String = ""
    Public Const fontfamily As String = "宋体"
    Public Const fontsize As Single = 9
    Public Const retryTimes As Integer = 4
End Class
