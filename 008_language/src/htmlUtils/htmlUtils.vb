Imports System.Text.RegularExpressions
Imports std

Namespace htmlUtils
    Public Module htmlUtils
        ''' <summary>
        ''' the Regex string for the URL link in the html content
        ''' </summary>
        Public Const linkRegex As String = "href=""(?<url>.*?)"""
        Public Const scriptStart As String = "<SCRIPT"
        Public Const scriptEnd As String = "</SCRIPT>"
        Public Sub kickScript(ByRef content As String)
            kickBetween(content, scriptStart, scriptEnd)
        End Sub
        Public Sub kickTags(ByRef content As String)
            kickBetween(content, "<", ">")
        End Sub
        Public Sub kickAll(ByRef content As String)
            ' Scripts go first; removing tags first would take away the "<SCRIPT" marker
            ' kickScript looks for.
            kickScript(content)
            kickTags(content)
        End Sub
        Public Sub alllinks(ByRef content As String, ByRef links As vector(Of String))
            Dim r As Regex = Nothing
            Dim mc As MatchCollection = Nothing
            Dim m As Match = Nothing

            If links Is Nothing Then
                links = New vector(Of String)
            Else
                ' links is cleared even when content is Nothing, so a null input yields an empty
                ' list.
                links.clear()
            End If

            If content Is Nothing Then
                Return
            End If

            r = New Regex(linkRegex, RegexOptions.Compiled)
            mc = r.Matches(content)
            For Each m In mc
                ' URLs are returned as written, so relative paths and entities such as &amp; are
                ' left as they are.
                links.push_back(m.Groups("url").ToString)
            Next
        End Sub
    End Module
End Namespace
