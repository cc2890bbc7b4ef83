' Loads an INI file into a two-level map from section name to key to value string, and answers
' lookups from it. open reads the file line by line and tracks the current section. It passes each
' setting line to insert, which uses separate to split the key from the value. getparameter and
' parameter fall back to a default value and report a missing section or key through raiseError.
Imports base
Imports _errorHandle

Public Class configParser
Public Const remark As Char = ";" 'comment
Public Const sectionLeft As Char = "["
Public Const sectionRight As Char = "]"

''' <summary>
''' Every character of this string acts as a separator, and the first one found in a line splits it.
''' </summary>
Public seperator As String = "="

Protected Friend data As New std.map(Of String, std.map(Of String, String))


''' <summary>
''' Key is the text before the first separator character with trailing blanks trimmed, and value is
''' the text after it with leading blanks trimmed, so "port = 80" gives "port" and "80". Without a
''' separator, both stay as passed in.
''' </summary>
Protected Friend Function separate(ByRef keyValue As String, ByRef key As String, ByRef value As String, ByRef seperator As String) As Boolean
Dim i As integer = 0
For i = 0 To keyValue.Length - 1
    If seperator.IndexOf(keyValue(i)) <> -1 Then
        key = keyValue.Substring(0, i)
        value = keyValue.Substring(i + 1)
        kickRightBlank(key)
        kickLeftBlank(value)
        Exit For
    End If
Next
End Function

''' <summary>
''' Settings that come before any section header have an empty section and are dropped here. A
''' section's map is created when the first of its keys arrives.
''' </summary>
Protected Friend Function insert(ByRef section As String, ByRef keyValue As String, ByRef seperator As String) As Boolean
If isEmptyString(section) Then
    Return False
End If

Dim key As String = ""
Dim value As String = ""
separate(keyValue, key, value, seperator)

Dim table As std.map(Of String, std.map(Of String, String)).node = data.find(section)
If table Is Nothing Then
    table = data.insert(section, New std.map(Of String, String))
End If

Dim paras As std.map(Of String, String) = table.value
paras.insert(key, value)
End Function

'file format: INI
Public Function open(ByRef fileName As String) As Boolean
Dim sr As System.IO.StreamReader = Nothing
Dim currentSection As String = ""

Try
    sr = New System.IO.StreamReader(New System.IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read))
Catch ex As System.IO.IOException
    Return False
End Try

Dim str As String = ""
Do While sr.EndOfStream = False
    str = sr.ReadLine
    kickLeftRightBlank(str)
    
    ' Lines are already trimmed, so blank lines and lines starting with ';' are skipped. A line
    ' that both starts with '[' and ends with ']' sets the section, so "[net]" gives "net".
    If str.Length() > 0 AndAlso str(0) <> remark Then
        If str(0) = sectionLeft And Right(str, 1) = sectionRight Then
            currentSection = str.Substring(1, str.Length() - 2)
        Else
            insert(currentSection, str, seperator)
        End If
    End If
Loop

closeStream(sr)
Return True
End Function

Public Function close() As Boolean
data.clear()
End Function

''' <summary>
''' value starts as the default, so it keeps the default on either failure. On success it gets the
''' stored string unconverted, whatever valueT is.
''' </summary>
Overloads Public Function getparameter(Of valueT)(ByRef section As String, ByRef key As String, ByRef value As Object, ByRef defaultValue As valueT) As Boolean
value = defaultValue

Dim table As std.map(Of String, std.map(Of String, String)).node = data.find(section)
If table Is Nothing Then
    raiseError("no section found in configuration, section = " & section & ", key = " & key & ", will use default value [" & Convert.ToString(defaultValue) & "] if available", errorHandle.errorType.exclamation, Nothing, False, 0)
    Return False
End If

Dim paras As std.map(Of String, String) = table.value
Dim para As std.map(Of String, String).node = paras.find(key)
If para Is Nothing Then
    raiseError("no key found in configuration, section = " & section & ", key = " & key & ", will use default value [" & Convert.ToString(defaultValue) & "] if available", errorHandle.errorType.exclamation, Nothing, False, 0)
    Return False
End If

value = para.value
Return True
End Function

Overloads Public Function getparameter(Of valueT)(ByRef section As String, ByRef key As String, ByRef value As Object) As Boolean
' Left unassigned, this holds the default of valueT, which is Nothing for reference types.
Dim defaultValue As valueT
Return getparameter(Of valueT)(section, key, value, defaultValue)
End Function

Overloads Public Function parameter(Of valueT)(ByRef section As String, ByRef key As String, ByRef defaultValue As valueT) As Object
Dim value As Object = Nothing
getparameter(Of valueT)(section, key, value, defaultValue)
Return value
End Function

Overloads Public Function parameter(Of valueT)(ByRef section As String, ByRef key As String) As Object
Dim value As Object = Nothing
Dim defaultValue As valueT
getparameter(Of valueT)(section, key, value, defaultValue)
Return value
End Function

Public Sub New()
close()
End Sub

''' <summary>
''' If the file can't be opened, data stays empty.
''' </summary>
Public Sub New(ByRef fileName As String)
open(fileName)
End Sub
End Class
