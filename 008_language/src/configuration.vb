Imports std
Imports System.IO
Imports System.Threading
Imports stringFilter.stringfilter

''' <summary>
''' a configuration rely on the general file format: .ini
''' </summary>
Public Class configuration
    ''' <summary>
    ''' Commands are recognised as the first token of a line.
    ''' </summary>
    Friend Class command
        Public Const begin As String = "!begin"
        Public Const [end] As String = "!end"
        Public Const include As String = "!include"
    End Class
    Public commentChars As String = ";#"
    ''' <summary>
    ''' A key ends at the first space, tab or line feed.
    ''' </summary>
    Public stopChars As String = " " & vbTab & vbLf

    Friend config As map(Of String, vector(Of String)) = Nothing
    Friend mutex As New Mutex
    ''' <summary>
    ''' examine line is a commentline? a char in commentChars is begin of comment
    ''' </summary>
    ''' <param name="line">the line to be examined</param>
    ''' <returns>true if is a commentline</returns>
    Friend Function commentline(ByRef line As String) As Boolean
        ' line must not be empty; readline checks this before calling.
        Return commentChars.IndexOf(line(0)) <> -1
    End Function
    ''' <summary>
    ''' seperate line into key & value at the first stop char
    ''' </summary>
    ''' <param name="line">a key + value line</param>
    ''' <param name="first">key</param>
    ''' <param name="second">value</param>
    Friend Sub seperate(ByRef line As String, ByRef first As String, ByRef second As String)
        Dim sz As Integer = strlen(line)
        Dim pos As Integer
        For pos = 0 To sz - 1
            If stopChars.IndexOf(line(pos)) <> -1 Then Exit For
        Next
        first = strleft(line, pos)
        kickRightBlank(first)
        ' The stop char at pos is dropped; the rest of the line, trimmed on the left, becomes
        ' second.
        second = strright(line, sz - pos - 1)
        kickLeftBlank(second)
    End Sub
    ''' <summary>
    ''' read the next line which is neither empty nor a commentline, and seperate it
    ''' </summary>
    ''' <param name="reader">the input stream, can be configuration file</param>
    ''' <param name="line">the read content line</param>
    ''' <param name="first">the first content</param>
    ''' <param name="second">the second content</param>
    ''' <returns>succeed? if returns false, the end of the stream is reached.</returns>
    Friend Function readline(ByRef reader As StreamReader, ByRef line As String, ByRef first As String, ByRef second As String) As Boolean
        Dim comment As Boolean = True

        ' Blank and comment lines are skipped; the loop stops at the first content line.
        While reader.EndOfStream = False And comment
            line = reader.ReadLine()

            kickLeftRightBlank(line)

            If isemptystring(line) = False Then
                comment = commentline(line)
                If comment = False Then
                    seperate(line, first, second)
                End If
            End If
        End While    'seek the begin of the line

        ' False only when the stream ended before a content line was found.
        Return Not comment
    End Function
    ''' <summary>
    ''' read as long as possible, (begin-end) filter
    ''' </summary>
    ''' <param name="reader">the input stream, can be configuration file</param>
    ''' <param name="items">the read items</param>
    ''' <remarks>please see the read</remarks>
    Friend Sub beginToEnd(ByRef reader As StreamReader, ByRef items As std.vector(Of String))
        Dim line As String = Nothing
        Dim first As String = Nothing
        Dim second As String = Nothing

        ' Lines up to "!end" are stored whole and trimmed, with blank and comment lines skipped;
        ' without "!end", reading goes on to the end of the file.
        While readline(reader, line, first, second)
            If first = command.end Then Exit While
            items.push_back(line)
        End While
    End Sub
    ''' <summary>
    ''' read a configuration file into config, follows include and begin-end pairs
    ''' </summary>
    ''' <param name="filename">the file which contain the wraped configuration(*.ini) file. this parameter can be empty string.</param>
    Friend Sub __read(ByRef filename As String)
        ' Every error in this method is skipped, so a failed open leaves reader as Nothing for the
        ' check below, and a failing line or include does not stop the rest.
        On Error Resume Next

        ' The file is opened for reading only, so a read-only file is read as well.
        Dim reader As New StreamReader(New FileStream(filename, FileMode.Open, FileAccess.Read))
        Dim line As String = Nothing
        Dim first As String = Nothing
        Dim second As String = Nothing
        Dim items As vector(Of String) = Nothing

        If reader Is Nothing Then
            raiseError("failed to open configuation file, filename = " + filename + ", assume empty", errorHandle.errorType.application, Chr(0), False, 0)
            Return
        End If

        'capture (begin - end), add to config, capture include, add to config
        While readline(reader, line, first, second)
            ' "!begin name" collects the following lines under name.
            If first = command.begin Then
                beginToEnd(reader, config(second))
            ElseIf first = command.include Then
                ' Includes are read recursively under the mutex already held by read.
                __read(second)
            Else
                ' Any other key gets each stop-char separated token of the rest appended, so "path
                ' a b" adds "a" and "b" to config("path").
                items = config(first)
                copy(line, second)
                While isemptystring(line) = False
                    seperate(line, first, second)
                    items.push_back(first)
                    copy(line, second)
                End While
            End If
        End While

        closestream(reader)
    End Sub
    ''' <summary>
    ''' read from file to internal store, automatically
    ''' </summary>
    ''' <param name="filename">the file contain the wrapped configuration(*.ini) file</param>
    Sub read(ByRef filename As String)
        ' Reading appends to config without clearing it, so reading the same file twice duplicates
        ' its values.
        If mutex.WaitOne() Then
            __read(filename)
            mutex.ReleaseMutex()
        End If
    End Sub
    ''' <summary>
    ''' retrieve all the values corresponding to the key name, return nothing if not find
    ''' </summary>
    ''' <param name="name">the key name</param>
    Default Public ReadOnly Property data(ByVal name As String) As vector(Of String)
        Get
            ' Nothing is returned when the key is absent.
            data = Nothing
            Dim n As map(Of String, vector(Of String)).node = Nothing

            If mutex.WaitOne Then
                n = config.find(name)
                If n IsNot Nothing Then
                    copy(data, n.value)
                End If
                mutex.ReleaseMutex()
            End If
        End Get
    End Property
    ''' <summary>
    ''' the key(section) exists?
    ''' </summary>
    ''' <param name="name">name of the key(section)</param>
    ''' <returns>exists?</returns>
    Function contain(ByRef name As String) As Boolean
        contain = False

        If mutex.WaitOne Then
            contain = config.find(name) IsNot Nothing
            mutex.ReleaseMutex()
        End If
    End Function
    ''' <summary>
    ''' get the first key/value, if nothing, return defaultValue
    ''' </summary>
    ''' <param name="name">key name</param>
    ''' <param name="defaultValue">default value</param>
    ''' <returns>first key/value</returns>
    Function first(ByRef name As String, Optional ByRef defaultValue As String = "") As String
        Dim items As vector(Of String) = Nothing
        first = Nothing
        Dim n As map(Of String, vector(Of String)).node = Nothing
        If Not mutex.WaitOne Then Return first
        n = config.find(name)
        If n Is Nothing Then
            first = defaultValue
            mutex.ReleaseMutex()
            Return first
        End If

        items = n.value
        ' A key present with no values also yields defaultValue.
        If items.size > 0 Then
            first = items(0)
        Else
            first = defaultValue
        End If
        mutex.ReleaseMutex()
    End Function
    Sub New()
        config = New map(Of String, vector(Of String))
    End Sub
End Class
