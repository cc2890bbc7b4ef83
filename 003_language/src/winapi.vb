' Declares kernel32 entry points and wraps them to load native libraries, bind exported functions
' to delegates and open files with exclusive access. unmanagedFileLoader holds one SafeFileHandle
' from CreateFile and disposes the old handle before each new open and on reset. The generic
' loadmethod finds a static method in a managed assembly by namespace, class and name and binds it
' to a delegate type. The other loadmethod loads a native library with LoadLibrary, falls back to
' the ANSI form, and binds an export found with GetProcAddress. Both report failure through
' _errorHandle and a false result.
imports System
imports std
imports System.IO
imports Microsoft.Win32.SafeHandles
imports System.Runtime.InteropServices.Marshal

public module winapi
    ''' <summary>
    ''' Auto lets the runtime pick the character set for the file name; the A variant below forces
    ''' ANSI.
    ''' </summary>
    declare auto function loadlibrary lib "kernel32.dll" alias "LoadLibrary" (byval fileName as string) as intptr
    declare ansi function loadlibraryA lib "kernel32.dll" alias "LoadLibraryA" (byval fileName as string) as intptr
    declare ansi function getprocAddress lib "kernel32.dll" alias "GetProcAddress" (byval libHandle as intptr, byval procName as string) as intptr
    declare auto function freelibrary lib "kernel32.dll" alias "FreeLibrary" (byval libHandle as IntPtr) as boolean
    Declare Function getlastError Lib "kernel32.dll" Alias "GetLastError" ()As Integer
    
    public class unmanagedFileLoader
        public const INVALID_HANDLE_VALUE as Short = -1
        public const FILE_ATTRIBUTE_ARCHIVE as Integer = &H20
        public const FILE_ATTRIBUTE_NORMAL as Integer = &H80
        public const FILE_ATTRIBUTE_ENCRYPTED as Integer = &H4000
        public const FILE_ATTRIBUTE_HIDDEN as Integer = &H2 
        public const FILE_ATTRIBUTE_OFFLINE as Integer = &H1000
        public const FILE_ATTRIBUTE_READONLY as Integer = &H1
        public const FILE_ATTRIBUTE_SYSTEM as Integer = &H4
        public const FILE_ATTRIBUTE_TEMPORARY as Integer = &H100
        ''' <summary>
        ''' Access flags combine with Or: GENERIC_READ Or GENERIC_WRITE gives &amp;HC0000000 for the
        ''' readwrite argument of load.
        ''' </summary>
        public const GENERIC_READ as Integer = &H80000000
        public const GENERIC_WRITE as Integer = &H40000000
        public const FILE_SHARE_NONE as Integer = &H0  
        public const FILE_SHARE_DELETE as Integer = &H4
        public const FILE_SHARE_READ as Integer = &H1
        public const FILE_SHARE_WRITE as Integer = &H2
        ''' <summary>
        ''' Creation dispositions passed as createmode; OPEN_EXISTING, for example, fails when the
        ''' file is absent.
        ''' </summary>
        public const CREATE_NEW as Integer = 1
        public const CREATE_ALWAYS as Integer = 2
        public const OPEN_EXISTING as Integer = 3
        public const OPEN_ALWAYS as Integer = 4
        public const TRUNCATE_EXISTING as Integer = 5
        ''' <summary>
        ''' On failure the returned SafeFileHandle has IsInvalid set, which load checks.
        ''' </summary>
        public declare auto function CreateFile lib "kernel32.dll" Alias "CreateFile" (ByVal lpFileName As String, _
                ByVal dwDesiredAccess As Integer, _
                ByVal dwShareMode As Integer, _
                ByVal lpSecurityAttributes As IntPtr, _
                ByVal dwCreationDisposition As Integer, _
                ByVal dwFlagsAndAttributes As Integer, _
                ByVal hTemplateFile As IntPtr _
            ) As SafeFileHandle
        
        ''' <summary>
        ''' Opens at once; the resulting handle is then read through filehandle.
        ''' </summary>
        public sub new(byval Path as string, byval readwrite as integer, byval createmode as integer)
            call load(Path, readwrite, createmode)
        end sub
        
        public sub new()
        end sub
        
        public overloads function load(byval Path as string, byval readwrite as integer, byval createmode as integer) as SafeFileHandle
            ' An empty path leaves the current handle as it is and returns it.
            if Not isemptystring(Path) then
                ' With share mode none, no other open of the file succeeds while this handle stays
                ' open.
                ' A handle already held is closed first, so a second load does not leave it open.
                Call reset()
                handle = CreateFile(Path, readwrite, FILE_SHARE_NONE, IntPtr.Zero, createmode, 0, IntPtr.Zero)
                ' A failed open leaves handle as Nothing, so callers test the result for Nothing
                ' rather than IsInvalid.
                if handle.IsInvalid then
                    Call reset()
                end if
            end if
            return handle
        end function
        
        public overloads function filehandle() as SafeFileHandle
            return handle
        end function
        
        ''' <summary>
        ''' The handle handed out by load or filehandle is the one disposed here, so callers must
        ''' not use it after reset or another load.
        ''' </summary>
        public overloads sub reset()
            If handle IsNot Nothing Then
                handle.Dispose()
                handle = Nothing
            End If
        end sub
    
        protected friend handle as SafeFileHandle = Nothing
    end class
    
    ''' <summary>
    ''' Only the first type matching both namespace and name is used; CreateDelegate needs a static
    ''' method, and GetMethod must find exactly one public method named procName whose signature
    ''' fits delegateType. method is assigned only on a match and is not cleared first, so it should
    ''' be Nothing on entry for the result to reflect this call.
    ''' </summary>
    public function loadmethod(Of delegateType)(byref fileName As string, byref name_space as string, byref className as string, byref procName as string, byref method as [delegate], byref returnType as Type) as boolean
        ' Errors are skipped rather than thrown, so a missing file, type or method shows up only
        ' as method staying Nothing and the warning below.
        on error Resume Next
        
        dim [assembly] as system.Reflection.Assembly = nothing
        dim types() as Type = nothing
        dim currentType as Type = nothing
        dim result as Boolean = false
        
        [assembly] = System.Reflection.Assembly.LoadFrom(fileName)
        types = [assembly].GetTypes()
        for each currentType in types
            if strsame(currentType.Namespace, name_space, false) and strsame(currentType.Name, className, false)then 
                method = [Delegate].CreateDelegate(GetType(delegateType), currentType.GetMethod(procName))
                exit for
            end if
        next
        
        if method is nothing then
            call _errorHandle.raiseError("failed to load managed dll from " & fileName & ", namespace = " & name_space & ", procname = " & procName, errorHandle.errorType.warning)
            result = false
        else
            result = true
        end if
        return result
    end function
    
    Public Function loadmethod(byref fileName As string, byref procName as string, byref method as [delegate], byref delegateType as Type, byref libHandle As intptr) As Boolean
        On Error Resume Next
        
        dim result as Boolean = false
        dim funcHandle as intptr = intptr.Zero
        
        ' The auto form is tried first; a zero handle leads to one retry with the ANSI form before
        ' the load counts as failed.
        libHandle = loadlibrary(fileName)
        if libHandle = intptr.Zero then
            libHandle = loadlibraryA(fileName)
        end if
        if libHandle = intptr.Zero then
            call _errorHandle.raiseError("dll file is not loadable [missing or bad formatted], dllName = " & fileName, errorHandle.errorType.critical)
            result = false
        else
            ' libHandle stays loaded and is returned even when the lookup fails, so releasing it
            ' with freelibrary is left to the caller.
            funcHandle = getprocAddress(libHandle, procName)
            if funcHandle = intptr.zero then
                call _errorHandle.raiseError("method no found, procName = " & procName & ", dllName = " & fileName, errorHandle.errorType.critical)
                result = false
            else
                ' delegateType must be a non-generic delegate type whose signature and calling
                ' convention match the export.
                method = GetDelegateForFunctionPointer(funcHandle, delegateType)
                result = true
            end if
        end if
        return result
    End Function
end module
