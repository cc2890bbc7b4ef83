''' <summary>
''' Widens half-width katakana and hands the text to the base class any2pron, then reads the
''' resulting kana in Latin letters, first letters by default.
''' </summary>
Public Class easyIME
    Inherits CJKShare.easyIME

    Public Function any2kana(ByRef s As String) As String
        Dim ss As String = Nothing
        copy(ss, s)
        dbc2sbc(ss)
        Return MyBase.any2pron(ss)
    End Function

    Public Function any2pron(ByRef s As String, Optional ByVal shortenlevel As Integer = 2) As String
        Return kana2pron(any2kana(s), shortenlevel)
    End Function
End Class
