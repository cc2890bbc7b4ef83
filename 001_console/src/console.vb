Imports cscommon  'For using envmgr in outmgr
Imports nettalk

Public Class outmgr(Of c As Windows.Forms.Control)
    Public env As envmgr
    Public out As c
    ''' <summary>
    ''' Each pair is a from/to string for strrplc2. Every line-ending form is folded into
    ''' vbNullChar, then vbNullChar becomes vbCrLf, with vbCrLf listed before the lone vbLf and
    ''' vbCr. If the pairs are applied in listed order, "a" &amp; vbLf &amp; "b" &amp; vbCr &amp;
    ''' "c" ends as "a" &amp; vbCrLf &amp; "b" &amp; vbCrLf &amp; "c".
    ''' </summary>
    Protected Friend Shared n2nr As New std.vector(Of std.pair(Of String, String))
    Shared Sub New()
        n2nr.push_back(std.pair.make_pair(vbCrLf, vbNullChar))
        n2nr.push_back(std.pair.make_pair(vbLf, vbNullChar))
        n2nr.push_back(std.pair.make_pair(vbCr, vbNullChar))
        n2nr.push_back(std.pair.make_pair(vbNullChar, vbCrLf))
    End Sub

    Public Class def
        ''' <summary>
        ''' Used as a Timers.Timer interval, so it is in milliseconds.
        ''' </summary>
        Public Const idletime As Double = 100
    End Class

    Public Delegate Sub invokeDelegate(ByRef s As String)


    Protected Friend WithEvents [_timer] As New Timers.Timer

    Protected Friend [_buff] As New threadsafe.circle(Of Char)
    Public ReadOnly Property buff() As threadsafe.circle(Of Char)
        Get
            Return [_buff]
        End Get
    End Property

    Public ReadOnly Property timer() As Timers.Timer
        Get
            Return Me._timer
        End Get
    End Property
    ''' <summary>
    ''' Only queues the text; nothing reaches the control until the next timer tick drains the
    ''' buffer. It returns True whenever it returns, because a failed push is reported through
    ''' base.assert instead.
    ''' </summary>
    Public Function output(ByRef s As String) As Boolean
        common.strrplc2(s, n2nr, True)
        base.assert(Me._buff.push_back(s.ToCharArray(), 0, -1, True), "_buff.push() returns false.")
        Return True
    End Function
    ''' <summary>
    ''' Kept as a field so Control.Invoke can marshal each drained chunk onto the control's thread.
    ''' </summary>
    Public invokeMethod As New invokeDelegate(AddressOf invokeMethodImpl)
    Public idletime As Double = outmgr(Of c).def.idletime


    Protected Friend Sub initial()
        Me.env = Nothing
    End Sub

    Public Sub New()
        Me.initial()
    End Sub
    Public Sub New(ByRef output As c)
        Me.initial()
        Me.out = output
    End Sub
    Public Sub New(ByVal sleeptime As Double)
        Me.initial()
        Me.idletime = sleeptime
    End Sub
    Public Sub New(ByRef output As c, ByVal sleeptime As Double)
        Me.initial()
        Me.out = output
        Me.idletime = sleeptime
    End Sub

    ''' <summary>
    ''' The interval is copied from idletime here, so a later change to idletime takes effect only
    ''' after restart.
    ''' </summary>
    Public Function start() As Boolean
        If Me.out Is Nothing Then
            base.assert(False, "no output control existing")
            Return False
        End If
        Me._timer.Interval = Me.idletime
        Me._timer.Start()
        Return True
    End Function
    Public Sub [stop]()
        Me._timer.Stop()
    End Sub
    Public Sub restart()
        Me.stop()
        Me.start()
    End Sub
    ''' <summary>
    ''' Runs on the control's own thread because the Elapsed handler calls it through
    ''' Control.Invoke. It appends the text, then, only when env is set, reapplies foreground and
    ''' back colours, the length clip and the font from env values. On Error Resume Next means a
    ''' failed conversion or font creation skips just that statement and the rest still run.
    ''' </summary>
    Protected Friend Sub invokeMethodImpl(ByRef s As String)
        'invoke
        On Error Resume Next
        Me.out.Text &= s
        If Me.env IsNot Nothing Then
            Dim color As Integer = System.Drawing.Color.GhostWhite.ToArgb
            Dim tempcolor As System.Drawing.Color
            Dim tempfont As System.Drawing.Font
            ' Env values are stored as strings and read here as Int32 ARGB numbers.
            color = System.Convert.ToInt32(Me.env.getenv(defenvname.forecolor))
            tempcolor = System.Drawing.Color.FromArgb(color)
            If Me.out.ForeColor <> tempcolor Then Me.out.ForeColor = tempcolor

            color = System.Convert.ToInt32(Me.env.getenv(defenvname.backcolor))
            tempcolor = System.Drawing.Color.FromArgb(color)
            If Me.out.BackColor <> tempcolor Then Me.out.BackColor = tempcolor

            'Clip
            color = System.Convert.ToInt32(Me.env.getenv(defenvname.outputBuffLen))
            ' outputBuffLen caps how many characters stay shown. With 1200 characters and a limit
            ' of 1000, Substring(200) keeps the newest 1000.
            If Me.out.Text.Length > color Then
                Me.out.Text = Me.out.Text.Substring(Me.out.Text.Length - color)
            End If


            Dim font_family As String = Me.env.getenv(defenvname.fontfamily)
            Dim font_size As Single = defenvvalue.fontsize
            font_size = System.Convert.ToSingle(Me.env.getenv(defenvname.fontsize))

            tempfont = New System.Drawing.Font(font_family, font_size)
            ' The new Font is assigned only when it differs from the current one; otherwise
            ' nothing holds it, so it is disposed at once.
            If Me.out.Font.Equals(tempfont) = False Then Me.out.Font = tempfont Else tempfont.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' Without a SynchronizingObject, Timers.Timer raises Elapsed on a pool thread, which is why
    ''' the text goes through Invoke rather than touching the control directly.
    ''' </summary>
    Protected Friend Sub _timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles [_timer].Elapsed
        base.assert((Me.out IsNot Nothing), "no output control, but passed check in start()?")
        Dim chars As Char()

        chars = Nothing
        If Not Me._buff.empty() Then
            Me._buff.pop_front(chars, 0, -1, False)
            Me.out.Invoke(Me.invokeMethod, New Object() {New String(chars)})
        End If

    End Sub
End Class

#Region "server"
''' <summary>
''' Hosts a tcpServer on the owner's port. Each request it receives is passed through
''' cscommon.protocol.handleevents back into this class's handleevents.
''' </summary>
Friend Class cserver
    Protected Friend WithEvents [server] As tcpServer

#Region "Default event handler"
    ''' <summary>
    ''' Runs on its own thread, started by start(). If the server cannot start, the warning is
    ''' logged and main.unload() is called.
    ''' </summary>
    Public Sub serverAngel()
        _errorHandle.raiseError("console.cserver will be started on port " & System.Convert.ToString(Me.server.port), errorHandle.errorType.information, ChrW(0), False, 0)
        If Me.server.start() = False Then
            _errorHandle.raiseError("console.cserver failed, start unloading...", errorHandle.errorType.warning, ChrW(0), False, 0)
            main.unload()
        End If
    End Sub
    Public Function [stop]() As Boolean
        _errorHandle.raiseError("console.cserver will be stop, waiting for all the connections to be shutdown.", errorHandle.errorType.information, ChrW(0), False, 0)
        Me.server.stop()
        Return True
    End Function
    ''' <summary>
    ''' Every call creates a new tcpServer. Because server is WithEvents, assigning it rewires the
    ''' receiveEx handler to the new instance.
    ''' </summary>
    Public Sub start()
        Me.server = New tcpServer
        Me.server.port = Me._owner.port()
        Dim serverThread As New System.Threading.Thread(AddressOf Me.serverAngel)
        serverThread.Start()
    End Sub
    ''' <summary>
    ''' cmd and props are ByRef and are rewritten in place as the reply: cmd becomes "ok", "fail" or
    ''' "unknown", and props holds any reply values. It always returns True. For example, setenv
    ''' with envname=fontsize and envvalue=12 stores "12", clears props and sets cmd to "ok".
    ''' </summary>
    Protected Friend Function handleevents(ByRef cmd As String, _
                                          ByRef props As std.vector(Of std.pair(Of String, String)), _
                                          ByRef address As cscommon.protocol.IPAddress, _
                                          ByVal firstConnect As Boolean) As Boolean
        If strsame(cmd, "setenv") Then
            base.assert(props IsNot Nothing, "props is nothing.")
            Dim i As Integer
            Dim envname, envvalue As String

            envname = Nothing
            envvalue = Nothing

            ' When a key appears more than once, the last matching pair wins, because each match
            ' overwrites the earlier copy.
            For i = 0 To props.size() - 1
                If strsame(props.data(i).first, "envname") Then
                    copy(envname, props.data(i).second)
                ElseIf strsame(props.data(i).first, "envvalue") Then
                    copy(envvalue, props.data(i).second)
                End If
            Next

            base.assert(envname IsNot Nothing AndAlso envvalue IsNot Nothing, "envname or envvalue property no found.")

            Me._owner.env.setenv(envname, envvalue)

            props.clear()
            copy(cmd, "ok")
        ElseIf strsame(cmd, "getenv") Then
            base.assert(props IsNot Nothing, "props is nothing.")
            Dim i As Integer
            Dim envname, envvalue As String

            envname = Nothing
            envvalue = Nothing
            For i = 0 To props.size() - 1
                If strsame(props.data(i).first, "envname") Then
                    copy(envname, props.data(i).second)
                End If
            Next

            base.assert(envname IsNot Nothing, "envname property no found.")

            envvalue = Me._owner.env.getenv(envname)
            props.clear()

            ' A missing variable still gets an envvalue pair in the reply, but its value is
            ' Nothing and cmd is "fail".
            If envvalue Is Nothing Then
                copy(cmd, "fail")
            Else
                copy(cmd, "ok")
            End If

            props.push_back(std.pair.make_pair("envvalue", envvalue))

        ElseIf strsame(cmd, "output") Then
            base.assert(props IsNot Nothing, "props is nothing.")
            Dim i As Integer
            Dim text As String

            text = Nothing

            For i = 0 To props.size() - 1
                If strsame(props.data(i).first, "text") Then
                    copy(text, props.data(i).second)
                End If
            Next

            base.assert(text IsNot Nothing, "text property no found.")

            ' The text is only queued in the owner's outmgr buffer and appears on a later timer
            ' tick.
            base.assert(Me._owner.out.output(text), "_owner.out.output() returns false.")

            props.clear()
            copy(cmd, "ok")
        ElseIf strsame(cmd, "getallenvs") Then
            ' Fills props with one pair per env entry, walking the map from begin() until the node
            ' is Nothing.
            base.assert(props Is Nothing OrElse props.size = 0, "props is not empty.")

            If props Is Nothing Then
                props = New std.vector(Of std.pair(Of String, String))
            Else
                props.clear()
            End If

            Dim it As std.map(Of String, String).node

            it = Me._owner.env.envs.begin()

            While it IsNot Nothing
                props.push_back(std.pair.make_pair(it.key(), it.value()))
                it = it + 1
            End While

            copy(cmd, "ok")
        ElseIf strsame(cmd, "setallenvs") Then
            base.assert(props IsNot Nothing, "props is nothing.")

            Dim i As Integer

            ' Every incoming pair is taken as a name/value, with no check of the key names.
            For i = 0 To props.size() - 1
                Me._owner.env.setenv(props.data(i).first, props.data(i).second)
            Next

            props.clear()
            copy(cmd, "ok")
        Else
            ' Unrecognised commands get an empty props list and cmd "unknown".
            props.clear()
            copy(cmd, "unknown")
        End If
        Return True
    End Function
    Protected Friend Sub server_receiveEx(ByRef handle As tcpServer.talkHandle, ByVal firstConnect As Boolean) Handles server.receiveEx
        cscommon.protocol.handleevents(handle, AddressOf Me.handleevents, firstConnect)
    End Sub
#End Region

    ''' <summary>
    ''' Supplies the port, the env store and the output manager that the request handlers use.
    ''' </summary>
    Protected Friend [_owner] As console
    Public ReadOnly Property owner() As console
        Get
            Return Me._owner
        End Get
    End Property
    Public Sub New(ByRef owner As console)
        Me._owner = owner
    End Sub
End Class
#End Region
