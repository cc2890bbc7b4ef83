' Bridges environment variables between a System.Diagnostics.Process and a std.map, and runs a
' small line-based protocol over a child's error stream. setenvs copies map entries into the
' process start info, and getenvs rebuilds the map from that start info, carrying the working
' directory under the extra workingpath key. An instance listens to errorReceive on its iohandle
' and collects the text into lines under a mutex. Lines starting with the setenv prefix become
' environmentChanged events, and lines starting with the getallenvs prefix become an
' environmentRequired request whose map is written back to the child's input. start must run after
' iohandle is set and before any text arrives, because it creates that mutex.
imports std
imports System
imports base
imports System.Collections
imports System.Collections.Specialized
imports System.Convert
imports System.Diagnostics
imports System.Threading

public class procEnvHandle
    ''' <summary>
    ''' Values go into StartInfo, so they only shape a process started afterwards; a Nothing map
    ''' leaves the process untouched.
    ''' </summary>
    public shared sub setenvs(byref process as Process, byref envs as std.map(of string, string))
        assert(not(process is nothing), "process has not been set.")
        
        if not(envs is nothing) then
            dim env as std.map(of string, string).node = nothing
            env = envs.begin()
            while not(env is nothing)
                process.StartInfo.EnvironmentVariables(env.key) = env.value
                env = env + 1
            end while
            process.StartInfo.WorkingDirectory = envs.data(extraEnvName.workingpath)
        end if
    end sub
    
    ''' <summary>
    ''' A Nothing map is created and an existing one is cleared, so the result holds only the
    ''' StartInfo variables plus the working directory, which overwrites any variable named
    ''' workingpath.
    ''' </summary>
    public shared sub getenvs(byref process as Process, byref envs as std.map(of string, string))
        assert(not(process is nothing), "process has not been set.")
        
        if (envs is nothing) then
            envs = new std.map(of string, string)()
        else
            envs.clear()
        end if
        
        dim dictEnvs as StringDictionary = process.StartInfo.EnvironmentVariables
        dim dictEntry as DictionaryEntry = new DictionaryEntry()
        
        for each dictEntry in dictEnvs
            envs.data(convert.ToString(dictEntry.Key)) = convert.ToString(dictEntry.Value)
        next
        
        envs.data(extraEnvName.workingpath) = process.StartInfo.WorkingDirectory
    end sub
    
    public class extraEnvName
        public const workingpath as string = "workingpath"
    end class
    
    public class extraEnvValue
        public const workingpath as string = "c:\"
    end class

    public overloads sub start()
        assert(not iohandle is nothing, "iohandle has not been set.")
        ' Each call replaces the mutex with a new one.
        _mutex = new Mutex()
    end sub
    
    public overloads sub [stop]()
    end sub
    
    private sub iohandle_errorReceive(byref s as string, byval exited as boolean) Handles iohandle.errorReceive
        dim lastIndex as integer = 0
        dim oneline as string = nothing
        
        dim cmdArr as std.vector(of string) = nothing
        dim envvar as std.pair(of string, string) = nothing
        
        dim newValue as string = nothing
        
        assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
        
        ' Text arrives in arbitrary chunks, so it is appended to _lastInput and only complete
        ' lines are handled; on the first call Nothing concatenates as an empty string.
        _lastInput &= s
        ' On the final call a line feed is appended, so a last line without one is still handled.
        if exited then
            _lastInput &= ControlChars.Lf
        end if

        ' Each pass takes the text before the first line feed: "ab", line feed, "cd" yields the
        ' line "ab" and keeps "cd" for a later chunk.
        lastIndex = _lastInput.IndexOf(ControlChars.Lf)
        while lastIndex <> -1
            oneline = strleft(_lastInput, lastIndex)
            kickNewlineChar(oneline)
            if strsame(oneline, 0, setenvPrefix, 0, setenvPrefixLen, true) then
                cmdArr = nothing
                envvar = Nothing
                
                ' Skips the prefix and one more character, the separator, so "<prefix> PATH C:\x"
                ' leaves "PATH C:\x".
                newValue = strmid(oneline, setenvPrefixLen + 1)
                kickNewlineChar(newValue)
                
                call common.strsepar(newValue, " ", cmdArr, """", false, true)
                ' Only a split into exactly two parts raises environmentChanged; any other setenv
                ' line is dropped without notice.
                if cmdArr.size() = 2 then
                    envvar = std.pair.make_pair(of string, string)(cmdArr.data(0), cmdArr.data(1))
                    raiseEvent environmentChanged(envvar)
                end if
            elseif strsame(oneline, 0, getallenvsPrefix, 0, getallenvsPrefixLen, true) then
                dim envs as std.map(of string, string) = nothing
                
                raiseEvent environmentRequired(envs)
                
                dim env as std.map(of string, string).node = nothing
                ' With no handler subscribed, envs stays Nothing and nothing is sent back.
                if not(envs is nothing) then env = envs.begin()
                
                while not(env is nothing)
                    ' Each variable goes back as its name, a space, its value and CRLF, one line
                    ' per entry in the map's iteration order.
                    iohandle.input(env.key & " " & env.value & vbCrLf)
                    env = env + 1
                end while
            end if
            ' Drops the handled line and its line feed, so the loop ends when no complete line
            ' remains.
            _lastInput = strmid(_lastInput, lastIndex + 1)
            lastIndex = _lastInput.IndexOf(ControlChars.Lf)
        end while        
        ' Released only after every complete line is handled, so a concurrent call cannot append
        ' to _lastInput mid-parse.
        _mutex.ReleaseMutex()
    end sub
    
    public event environmentChanged as environmentChangedEventHandler
    public event environmentRequired as environmentRequiredEventHandler
    
    public delegate sub environmentChangedEventHandler(byref env as std.pair(of string, string))
    public delegate sub environmentRequiredEventHandler(byref envs as std.map(of string, string))
    
    public readonly setenvPrefixLen as integer = strlen(setenvPrefix)
    public readonly getallenvsPrefixLen as integer = strlen(getallenvsPrefix)
    public const setenvPrefix as string = "___@$#___PROCENVHANDLE_SETENV___#$@___"
    public const getallenvsPrefix as string = "___@$#___PROCENVHANDLE_GETALLENVS___#$@___"
    
    protected friend _lastInput as string = nothing
    protected friend _mutex as Mutex
    public withevents iohandle as procIOHandle
    public readonly property mutex as Mutex
        get
            return _mutex
        end get
    end property
end class
