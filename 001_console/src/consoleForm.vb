Imports cscommon

''' <summary>
''' The console window: shows the text that other programs send to port.console as output frames,
''' and sends each line its user types, as an input frame, to server_address:server_port.
''' </summary>
Public Class console
    Inherits Form

    Public env As New envmgr
    Public out As outmgr(Of RichTextBox)
    Friend server As cserver
    Friend WithEvents output As New RichTextBox
    Friend WithEvents input As New TextBox

    Public Function port() As Integer
        Return cscommon.port.console
    End Function

    Public Sub New()
        env.setenv(defenvname.serverAddress, defenvvalue.serverAddress)
        env.setenv(defenvname.serverPort, Convert.ToString(defenvvalue.serverPort))
        env.setenv(defenvname.inputBuffLen, Convert.ToString(defenvvalue.inputBuffLen))
        env.setenv(defenvname.forecolor, Convert.ToString(defenvvalue.forecolor))
        env.setenv(defenvname.backcolor, Convert.ToString(defenvvalue.backcolor))
        env.setenv(defenvname.outputBuffLen, Convert.ToString(defenvvalue.outputBuffLen))
        env.setenv(defenvname.cmdprefix, defenvvalue.cmdprefix)
        env.setenv(defenvname.fontfamily, defenvvalue.fontfamily)
        env.setenv(defenvname.fontsize, Convert.ToString(defenvvalue.fontsize))
        env.setenv(defenvname.retryTimes, Convert.ToString(defenvvalue.retryTimes))

        Text = "console"
        ClientSize = New Drawing.Size(640, 400)
        output.Multiline = True
        output.ReadOnly = True
        output.ScrollBars = RichTextBoxScrollBars.Vertical
        output.Dock = DockStyle.Fill
        input.Dock = DockStyle.Bottom
        input.MaxLength = Convert.ToInt32(env.getenv(defenvname.inputBuffLen))
        Controls.Add(output)
        Controls.Add(input)
        ActiveControl = input

        out = New outmgr(Of RichTextBox)(output)
        out.env = env
        server = New cserver(Me)
    End Sub

    Private Sub console_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Output is shown through the window's handle, so the output manager starts once it exists.
        out.start()
    End Sub

    Friend Sub input_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles input.KeyDown
        If protocol.isSpecialKey(e) Then
            send(protocol.packSpecialKey(e))
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Enter Then
            send(env.getenv(defenvname.cmdprefix) & input.Text)
            input.Clear()
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Sends text as the text property of an input frame to server_address:server_port, on its
    ''' own thread so that the window goes on while the server is slow or away.
    ''' </summary>
    Friend Sub send(ByVal text As String)
        Dim props As New std.vector(Of std.pair(Of String, String))
        props.push_back(std.pair.make_pair(protocol.propname.text, text))
        Dim data As netTransData = Nothing
        protocol.pack(data, protocol.c2s.input, props)
        Dim host As String = env.getenv(defenvname.serverAddress)
        Dim serverPort As Integer = Convert.ToInt32(env.getenv(defenvname.serverPort))
        Dim retryTimes As Integer = Convert.ToInt32(env.getenv(defenvname.retryTimes))
        Dim t As New Threading.Thread(Sub() talk(host, serverPort, data, retryTimes))
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Sends data and waits for the server's reply, retried up to retryTimes.
    ''' </summary>
    Friend Shared Function talk(ByVal host As String, ByVal serverPort As Integer, _
                                ByVal data As netTransData, ByVal retryTimes As Integer) As Boolean
        Dim talker As New tcpTalk
        talker.host = host
        talker.port = serverPort
        talker.sendData = data
        For i As Integer = 0 To retryTimes
            If talker.talk() Then Return True
        Next
        _errorHandle.raiseError("cannot send input to " & host & ":" & Convert.ToString(serverPort), _
                                errorHandle.errorType.warning)
        Return False
    End Function
End Class
