Imports System.IO

''' <summary>
''' Reads an INI-style file into data, a map from section name to a map of key to value; every value
''' is kept as text.
''' </summary>
Public Class configParser
    Public Const remark As Char = ";"
    Public Const sectionLeft As Char = "["
    Public Const sectionRight As Char = "]"
    ''' <summary>
    ''' in parse keyValue, seperate chars are the left and right part
    ''' </summary>
    Public seperator As String = "="
    Friend data As New std.map(Of String, std.map(Of String, String))
    ''' <summary>
    ''' the default seperator is EQUAL
    ''' </summary>
    ''' <param name="keyValue">the string contains the key = value</param>
    ''' <param name="key">the key parsed</param>
    ''' <param name="value">the value parsed</param>
    Friend Function separate(ByRef keyValue As String, ByRef key As String, ByRef value As String, ByRef seperator As String) As Boolean
        Dim i As Integer
        For i = 0 To keyValue.Length - 1
            ' Every char of seperator counts as a separator and the first one wins, so "a=b=c"
            ' gives key "a" and value "b=c".
            If seperator.IndexOf(keyValue(i)) <> -1 Then
                key = keyValue.Substring(0, i)
                value = keyValue.Substring(i + 1)

                ' Only the blanks next to the separator are trimmed here; open already trimmed
                ' both ends of the line.
                kickRightBlank(key)
                kickLeftBlank(value)

                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' insert a key value pair into the configuration[section]
    ''' </summary>
    ''' <param name="section">name of section</param>
    ''' <param name="keyValue">key = value</param>
    ''' <param name="seperator">the seperator chars</param>
    Friend Function insert(ByRef section As String, ByRef keyValue As String, ByRef seperator As String) As Boolean
        ' Lines read before any section header carry the empty section name and are dropped here.
        If isemptystring(section) Then
            Return False
        End If

        Dim key As String = ""
        Dim value As String = ""
        ' A line with no separator char leaves key and value as the empty strings set above, so it
        ' is stored under the empty key.
        separate(keyValue, key, value, seperator)

        ' A section is created on its first key, so a header with no keys under it never appears
        ' in data.
        Dim node As std.map(Of String, std.map(Of String, String)).node = data.find(section)
        If node Is Nothing Then
            node = data.insert(section, New std.map(Of String, String))
        End If

        Dim paras As std.map(Of String, String) = node.value

        paras.insert(key, value)
    End Function
    ''' <summary>
    ''' open a configuration file
    ''' </summary>
    ''' <param name="fileName">the name of file, must be a name string which can open directly</param>
    ''' <returns>succeed or not</returns>
    Public Function open(ByRef fileName As String) As Boolean
        Dim file As StreamReader = Nothing
        Dim section As String = ""
        Dim line As String = ""

        ' Only IOException is caught, which covers a missing file or folder; other failures such
        ' as denied access propagate to the caller.
        Try
            file = New StreamReader(New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read))
        Catch e As IOException
            Return False
        End Try

        While file.EndOfStream = False
            line = file.ReadLine
            kickLeftRightBlank(line)
            ' A remark is recognised only at the start of the trimmed line; a ';' later in the
            ' line stays in the value.
            If line.Length > 0 AndAlso line(0) <> configParser.remark Then
                ' Both brackets must be present. The name between them is not trimmed, so "[ a ]"
                ' names section " a ", and "[]" names the empty section, whose keys are then
                ' dropped.
                If line(0) = configParser.sectionLeft And Right(line, 1) = configParser.sectionRight Then
                    section = line.Substring(1, line.Length - 2)
                Else
                    insert(section, line, Me.seperator)
                End If
            End If
        End While

        ' data is not cleared first, so opening a second file merges its keys into the sections
        ' already loaded.
        closestream(file)
        Return True
    End Function
    ''' <summary>
    ''' close the configuration file
    ''' </summary>
    Public Function close() As Boolean
        data.clear()
    End Function
    ''' <summary>
    ''' get the parameter of (section, key)
    ''' </summary>
    ''' <param name="value">the parsed value</param>
    ''' <param name="defaultValue">default value if can't find the (section, key)</param>
    ''' <returns>found or not</returns>
    Public Function getparameter(Of valueT)(ByRef section As String, ByRef key As String, ByRef value As Object, ByRef defaultValue As valueT) As Boolean
        ' The default is written first so that every miss leaves it in value.
        value = defaultValue

        Dim table As std.map(Of String, std.map(Of String, String)).node = data.find(section)
        If table Is Nothing Then
            ' A miss is reported through raiseError as well as by returning False.
            raiseError("no section found in configuration, section = " & section & ", key = " & key & ", will use default value [" & Convert.ToString(defaultValue) & "] if available", errorHandle.errorType.application, Chr(0), False, 0)
            Return False
        End If
        Dim para As std.map(Of String, String).node = table.value.find(key)
        If para Is Nothing Then
            raiseError("no key found in configuration, section = " & section & ", key = " & key & ", will use default value [" & Convert.ToString(defaultValue) & "] if available", errorHandle.errorType.application, Chr(0), False, 0)
            Return False
        End If

        ' The stored string is returned as is; valueT only types the default, and no conversion
        ' takes place.
        value = para.value
        Return True
    End Function
    ''' <summary>
    ''' get the parameter of (section, key) without default value
    ''' </summary>
    ''' <param name="value">the parsed value</param>
    ''' <returns>found or not</returns>
    Public Function getparameter(Of valueT)(ByRef section As String, ByRef key As String, ByRef value As Object) As Boolean
        ' Nothing yields the default of valueT, for example 0 for Integer.
        Dim dft As valueT
        dft = Nothing
        Return getparameter(Of valueT)(section, key, value, dft)
    End Function
    ''' <summary>
    ''' get the parameter of (section, key) with default value
    ''' </summary>
    ''' <remarks>
    ''' if it can't find the (section, key), it will return the default value.
    ''' </remarks>
    Public Function parameter(Of valueT)(ByRef section As String, ByRef key As String, ByRef defaultValue As valueT) As Object
        parameter = Nothing
        getparameter(Of valueT)(section, key, parameter, defaultValue)
    End Function
    ''' <summary>
    ''' get the parameter of (section, key) without default value
    ''' </summary>
    ''' <returns>any, you must convert it right type before using in your program</returns>
    ''' <remarks>
    ''' if it can't find the (section, key), it will return the default of valueT.
    ''' </remarks>
    Public Function parameter(Of valueT)(ByRef section As String, ByRef key As String) As Object
        Dim dft As valueT
        Return parameter(Of valueT)(section, key, dft)
    End Function

    Public Sub New()
        close()
    End Sub
    Public Sub New(ByRef fileName As String)
        ' The result of open is ignored; a file that cannot be opened leaves an empty parser.
        open(fileName)
    End Sub
End Class
