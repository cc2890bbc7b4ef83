' Runs the standard streams of a Process on background threads and reports their text through the
' outputReceive and errorReceive events. start launches two reader threads and two dispatcher
' threads. The reader threads pull characters from standard output and lines from standard error
' into thread-safe circular buffers. The dispatcher threads poll those buffers every waittime and
' raise events with exited set to false. When the process exits, process_Exited reads what remains
' under the same locks, clears process so every loop ends, and raises one last event per stream
' with exited set to true.
imports std
imports System
imports System.Diagnostics
imports System.Threading
imports base
imports System.Convert

public class procIOHandle
'waittime limit [ms]
    public waittime as int64 = 100
    
    public sub new()
        call initial()
    end sub
    
    ''' <summary>
    ''' Leaves process unset; the caller assigns it, with its standard streams redirected, before
    ''' start.
    ''' </summary>
    protected friend overloads sub initial()
        process = nothing
        _bufflen = maxBuffLen
        _outstream = new threadsafe.circle(of char)
        _errstream = new threadsafe.circle(of char)
    end sub
    
    public overloads sub input(byref s as string)
        assert(not(process is nothing), "process is nothing, cannot input.")
        ' Write adds no line terminator, so callers include their own.
        process.StandardInput.Write(s)
    end sub
    
    public overloads sub start()
        if (process is nothing) then
            _errorHandle.raiseError("process is nothing, cannot start. [exited before start?]", Global.errorHandle.errorType.unsupported)
            return
        end if
        ' Without EnableRaisingEvents the Exited event, and with it the final drain, never
        ' happens.
        process.EnableRaisingEvents = true

        ' Clearing first keeps leftovers from an earlier run out of this run's events.
        _outstream.clear()
        _errstream.clear()
        
        _errorThread = new Thread(new ThreadStart(AddressOf errorHandle))
        _outputThread = new Thread(new ThreadStart(AddressOf outputHandle))
        _errorThread.Start()
        _outputThread.Start()
        
        _errorInThread = new Thread(new ThreadStart(AddressOf errorInHandle))
        _outputInThread = new Thread(new ThreadStart(AddressOf outputInHandle))
        _errorInThread.Start()
        _outputInThread.Start()
    end sub
    
    public overloads sub [stop]()
        ' process_Exited clears process, and then there is nothing left to wait for.
        dim p as Process = process
        ' Copying to a local keeps the check and the wait on one object even if process_Exited
        ' runs between them.
        if not(p is nothing) then p.WaitForExit()
    end sub
    
    private sub process_Exited(byval sender as Object, byval e as System.EventArgs) Handles process.Exited
        ' Errors are skipped, so a failed read still lets the following steps clear process and
        ' raise the final events.
        on error Resume Next
        

        ' The reader threads read under the same locks, so the drain does not read at the same time
        ' and comes after what they have pushed.
        dim stdoutresult as string = nothing
        dim stderrresult as string = nothing
        SyncLock process.StandardOutput
            stdoutresult = process.StandardOutput.ReadToEnd()
        End SyncLock
        SyncLock process.StandardError
            stderrresult = process.StandardError.ReadToEnd()
        End SyncLock
        process.StandardOutput.Close()
        process.StandardError.Close()
        ' Clearing process ends all four thread loops, which test it on every pass.
        process = nothing

        assert(_outstream.push_back(stdoutresult.tochararray(), 0 , -1, true), "_outstream.push_back() returns false.")
        assert(_errstream.push_back(stderrresult.tochararray(), 0 , -1, true), "_errstream.push_back() returns false.")
        
        dim buff as char() = nothing
        assert(_outstream.pop_front(buff), "_outstream.pop_front() returns false.")
        
        ' Output is reported before error, each with exited set to true.
        raiseEvent outputReceive(buff, true)
        assert(_errstream.pop_front(buff), "_errstream.pop_front() returns false.")
        raiseEvent errorReceive(buff, true)
    end sub
    
    protected friend sub errorHandle()
        on error Goto ending

        dim buff as char() = nothing
        ' The loop ends once process is cleared or has exited; any exception jumps to ending and
        ' ends the thread quietly.
        while not(process is nothing) andalso not process.HasExited
            if Not(_errstream.empty()) then
                assert(_errstream.pop_front(buff), "_errstream.pop_front() returns false.")
                RaiseEvent errorReceive(buff, false)
            end if
            call sleep(waittime)
        end while
        ending:
    end sub
    
    protected friend sub outputHandle()
        on error Goto ending
    
        dim buff as char() = nothing
        while not(process is nothing) andalso not process.HasExited
            if Not(_outstream.empty()) then
                assert(_outstream.pop_front(buff), "_outstream.pop_front() returns false.")
                RaiseEvent outputReceive(buff, false)
            end if
            call sleep(waittime)
        end while
        ending:
    end sub
    
    protected friend sub errorInHandle()
        on error Goto ending

        dim oneline as string = nothing
        while not(process is nothing) andalso not process.HasExited
            SyncLock process.StandardError
                ' ReadLine blocks until a full line arrives and strips its terminator, so vbCrLf
                ' is added back before the line is buffered.
                oneline = process.StandardError.ReadLine()
                if not isemptystring(oneline) then
                    oneline &= vbCrLf
                    assert(_errstream.push_back(oneline.toCharArray(), 0, -1, true), "_errstream.push_back() returns false.")
                end if
            End SyncLock
        end while
        ending:
    end sub
    
    protected friend sub outputInHandle()
        on error goto ending

        dim onechar as char = nothing
        while not(process is nothing) andalso not process.HasExited
            SyncLock process.StandardOutput
                ' Read returns -1 at end of stream, and Convert.ToChar throws OverflowException
                ' for it, which jumps to ending; taking the lock per character lets
                ' process_Exited's ReadToEnd run between reads.
                onechar = convert.toChar(process.StandardOutput.Read())
                assert(_outstream.push_back(onechar, true), "_outstream.push_back() returns false.")
            End SyncLock
        end while
        ending:
    end sub
    
    public event outputReceive as outputReceiveEventHandler
    public event errorReceive as errorReceiveEventHandler
    
    public delegate sub errorReceiveEventHandler(byref s as string, byval exited as boolean)
    public delegate sub outputReceiveEventHandler(byref s as string, byval exited as boolean)
    
    public withevents process as Process
    
    property bufflen as integer
        set(byval value as integer)
            ' Keeps values from 0 to 4095 and maps anything else to maxBuffLen: 100 stays 100,
            ' while -1 or 5000 become 4096.
            if (value < 0) or (value >= maxBuffLen) then
                _bufflen = maxBuffLen
            else
                _bufflen = value
            end if
        End Set
        get
            return _bufflen
        end get
    end property
    
    protected friend _bufflen as integer
    public const maxBuffLen as integer = 4096
    
    protected friend _errorThread as Thread
    protected friend _outputThread as Thread
    
    protected friend _errorInThread as Thread
    protected friend _outputInThread as Thread
    
    protected friend _outstream as threadsafe.circle(of char)
    protected friend _errstream as threadsafe.circle(of char)
end class
