' Reads a line-based configuration format into a map from each name to a list of string values,
' and serves lookups from it under a mutex. readline skips blank and comment lines and splits the
' rest at the first space, tab or line feed through seperate. __read uses this to send each line
' into a block, an include or a list of tokens. read is the locked entry point for loading, and
' data, contain and first take the same mutex for queries.
Imports System.IO
Imports base
Imports _errorHandle

Public Class configuration
    '
    'grammar for configuration file
    'the configuration file consist of name-value pairs seperated by "="
    'like the belows:
    'name1=value1
    'name2=value2
    '......
    'anthorName="custom name"
    'name = value happen to be various value, all these values are seperated by blanks or tabs
    '
    '
    'special names:
    '!end
    '!begin
    '!include include other configuration file
    'anthorName
    '!begin
    'line1
    'line2
    '!end
    'the lines between !begin and !end are the values for the name "anthorName"
    'all these lines must not contains ";" and "#" notation
    'the lines between !begin and !end can contains any characters except for the spaces and TABs
    '
    Public commentChars As String = ";#"
    ''' <summary>
    ''' A line splits at the first of these characters, and the tokens of a value list are split by
    ''' them too.
    ''' </summary>
    Public stopChars As String = " " & vbTab & vbLf
    Protected Friend config As std.map(Of String, std.vector(Of String)) = Nothing
    ''' <summary>
    ''' Guards config during loading and queries; __read takes no lock of its own, so it relies on
    ''' its caller.
    ''' </summary>
    Protected Friend mutex As New Threading.Mutex()
    
    Protected Friend Class command
        Public Const begin As String = "!begin"
        Public Const [end] As String = "!end"
        Public Const include As String = "!include"
    End Class
    
    ''' <summary>
    ''' Called only on trimmed, non-empty lines, so line(0) exists. A line whose first character is
    ''' ';' or '#' counts as a comment.
    ''' </summary>
    Protected Friend Function commentline(ByRef line As String) As Boolean
    Return commentChars.IndexOf(line(0)) <> -1
    End Function
    
    ''' <summary>
    ''' first is the text before the first stop character and second is the text after it, each
    ''' trimmed on its inner side, so "name a b" gives "name" and "a b".
    ''' </summary>
    Protected Friend Sub seperate(ByRef line As String, ByRef first As String, ByRef second As String)
    Dim idx As Integer
    Dim length As Integer = strlen(line)
    For idx = 0 To length - 1
        If stopChars.IndexOf(line(idx)) <> -1 Then
            Exit For
        End If
    Next

    first = strleft(line, idx)
    kickRightBlank(first)
    second = strright(line, length - idx - 1)
    kickLeftBlank(second)
    End Sub
    
    ''' <summary>
    ''' Reads until it finds a non-empty, non-comment line or the stream ends. Returns True only
    ''' when such a line was found, with line, first and second set from it.
    ''' </summary>
    Protected Friend Function readline(ByRef reader As StreamReader, ByRef line As String, ByRef first As String, ByRef second As String) As Boolean
    Dim comment As Boolean = True
    Do While ((Not reader.EndOfStream) And comment)
        line = reader.ReadLine()
        kickLeftRightBlank(line)
        if Not isEmptyString(line)
            comment = commentline(line)
            If Not comment Then
                seperate(line, first, second)
            End If
        end if
    Loop
    
    Return Not comment
    End Function

    ''' <summary>
    ''' Appends each trimmed line whole until a line whose first token is !end, or the end of the
    ''' stream. Comment lines inside the block are skipped by readline.
    ''' </summary>
    Protected Friend Sub beginToEnd(ByRef reader As StreamReader, byref items as std.vector(of String))
    Dim line As String = Nothing
    Dim first As String = Nothing
    Dim second As String = Nothing

    Do While readline(reader, line, first, second)
        If first = command.[end] Then
            Return
        End If

        items.push_back(line)
    Loop
    End Sub
    
    Protected Friend Sub __read(ByRef filename As String)
    on error resume next
    Dim sr As New StreamReader(New FileStream(filename, FileMode.Open, FileAccess.Read))
    Dim line As String = Nothing
    Dim first As String = Nothing
    Dim second As String = Nothing
    Dim items As std.vector(of String) = Nothing

    If sr Is Nothing Then
        raiseError("failed to open configuation file, filename = " & filename & 
                   ", assume empty", errorHandle.errorType.exclamation, Nothing, False, 0)
        return
    end if

    ' "!begin X" collects the following lines under X. "!include path" reads another file into the
    ' same map while the caller's lock is still held. Any other line stores the rest of its tokens
    ' under its first word.
    Do While readline(sr, line, first, second)
        If first = command.begin Then
            beginToEnd(sr, config.data(second))
        else
            If first = command.include Then
                __read(second)
            else
                items = config.data(first)
                copy(line, second)
                ' Peels one token off the front of the remaining text on each pass, appending
                ' tokens in order until nothing is left.
                do while not isemptyString(line)
                    seperate(line, first, second)
                    items.push_back(first)
                    copy(line, second)
                loop
            End If
        End If
    Loop

    closeStream(sr)
    end sub

    ''' <summary>
    ''' The only loading entry that holds the mutex around __read, including the files it includes.
    ''' </summary>
    Sub read(ByRef filename As String)
    ' read, data, contain and first hold the mutex while they touch config.
    If mutex.WaitOne Then
        __read(filename)
        mutex.ReleaseMutex()
    End If
    End Sub
    
    ''' <summary>
    ''' Gives the copy made by copy of the name's list, or Nothing when the name is absent.
    ''' </summary>
    Default Public ReadOnly Property data(ByVal name As String) as std.vector(of String)
        Get
            Dim result As std.vector(of String) = Nothing
            Dim pos As std.map(of String, std.vector(of String)).node = Nothing
            
            if mutex.waitOne
                pos = config.find(name)
                if not pos is nothing 
                    copy(result, pos.value)
                end if
                
                mutex.releaseMutex
            End If
            
            Return result
        End Get
    End Property

    Function contain(ByRef name As String) As Boolean
    Dim result As Boolean = False
    
    If mutex.waitOne()
        result = (config.find(name) IsNot Nothing)
        mutex.releaseMutex
    End If
    
    return result
    End Function
    
    ''' <summary>
    ''' Returns the name's first value, or defaultValue when the name is absent or its list is
    ''' empty, as with a !begin block that has no lines.
    ''' </summary>
    Function first(ByRef name As String, Optional ByRef defaultValue As String = "") as String
    Dim items As std.vector(of String) = Nothing
    Dim result As String = Nothing
    Dim pos As std.map(of String, std.vector(of String)).node = Nothing
    
    If mutex.waitOne()
        pos = config.find(name)
        If pos IsNot Nothing
            items = pos.value
            if items.size > 0 
                result = items.data(0)
            Else
                result = defaultValue
            End If
        Else
            result = defaultValue
        End If
        mutex.releaseMutex
    End If
    
    return result
    End Function

    ''' <summary>
    ''' The map has to exist before read or any query, because the field starts as Nothing.
    ''' </summary>
    Public Sub New()
    config = New std.map(Of String, std.vector(Of String))
    End Sub
End Class
