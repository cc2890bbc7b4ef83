' Strips script blocks and markup from HTML text and pulls link targets out of it, handing the
' text removal to kickBetween.
Imports std
Imports base

Namespace htmlUtils
Public Module htmlUtils
Public Const linkRegex As String = "href=""(?<url>.*?)"""
Public Const scriptStart As String = "<SCRIPT"
Public Const scriptEnd As String = "</SCRIPT>"

Sub kickScript(ByRef content As String)
kickBetween(content, scriptStart, scriptEnd)
End Sub

Sub kickTags(ByRef content As String)
kickBetween(content, "<", ">")
End Sub

Sub kickAll(ByRef content As String)
' Scripts are removed first, while their <SCRIPT and </SCRIPT> markers are still there to match.
kickScript(content)
kickTags(content)
End Sub

Sub alllinks(ByRef content As String, ByRef links As vector(Of String))
Dim matches As System.Text.RegularExpressions.MatchCollection = Nothing
Dim match As System.Text.RegularExpressions.Match = Nothing
Dim regex As System.Text.RegularExpressions.Regex = Nothing

If links Is Nothing Then
    links = New vector(Of String)
Else
    links.clear()
End If

If Not content Is Nothing Then
    ' Only a case-sensitive href="..." with double quotes matches. The lazy group stops at the
    ' first closing quote, so <a href="a.html"> yields a.html.
    regex = New System.Text.RegularExpressions.Regex(linkRegex, System.Text.RegularExpressions.RegexOptions.Compiled)
    matches = regex.Matches(content)

    For Each match In matches
        links.push_back(match.Groups("url").ToString)
    Next
End If
End Sub
End Module
End Namespace
