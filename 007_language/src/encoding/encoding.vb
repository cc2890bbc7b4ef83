Imports System.Text
Namespace encoding
    ''' <summary>
    ''' Each accessor fills its field on the first call and returns that same object on every later
    ''' call.
    ''' </summary>
    Public Module encoding
        ''' <summary>
        ''' The fields live for the whole process and are never reset, so once filled each one gives
        ''' every later caller the same object.
        ''' </summary>
        Private _unicode As System.Text.Encoding = Nothing
        Private _utf8 As System.Text.Encoding = Nothing
        Private _utf7 As System.Text.Encoding = Nothing
        Private _beunicode As System.Text.Encoding = Nothing
        Private _ascii As System.Text.Encoding = Nothing
        Private _gb2312 As System.Text.Encoding = Nothing
        Private _utf32 As System.Text.Encoding = Nothing

        ''' <summary>
        ''' Unlike the other accessors, this one looks up its encoding by the value of name.gb2312
        ''' rather than a built-in property, which is why it alone can throw.
        ''' </summary>
        Public Function gb2312() As System.Text.Encoding
            If _gb2312 Is Nothing Then
                ' GetEncoding throws when the code page is unavailable; the field then stays
                ' Nothing, so the next call tries again.
                _gb2312 = System.Text.Encoding.GetEncoding(name.gb2312)
            End If
            Return _gb2312
        End Function
        Public Function utf32() As System.Text.Encoding
            If _utf32 Is Nothing Then
                ' Encoding.UTF32 is the little-endian form of UTF-32, four bytes per code point.
                _utf32 = System.Text.Encoding.UTF32
            End If
            Return _utf32
        End Function
        Public Function ascii() As System.Text.Encoding
            If _ascii Is Nothing Then
                ' With Encoding.ASCII, characters above 127 encode to a question mark, so such
                ' text does not survive a round trip.
                _ascii = System.Text.Encoding.ASCII
            End If
            Return _ascii
        End Function
        Public Function unicode() As System.Text.Encoding
            If _unicode Is Nothing Then
                ' Here "unicode" means UTF-16 little-endian, with two bytes per character in the
                ' Basic Multilingual Plane.
                _unicode = System.Text.Encoding.Unicode
            End If
            Return _unicode
        End Function
        Public Function beunicode() As System.Text.Encoding
            If _beunicode Is Nothing Then
                ' This is the same UTF-16 as unicode() with the byte order reversed, so "A"
                ' becomes 00 41 instead of 41 00.
                _beunicode = System.Text.Encoding.BigEndianUnicode
            End If
            Return _beunicode
        End Function
        Public Function utf8() As System.Text.Encoding
            If _utf8 Is Nothing Then
                ' Encoding.UTF8 supplies a byte order mark as its preamble, which writers may emit
                ' before the text.
                _utf8 = System.Text.Encoding.UTF8
            End If
            Return _utf8
        End Function
        Public Function utf7() As System.Text.Encoding
            If _utf7 Is Nothing Then
                _utf7 = System.Text.Encoding.UTF7
            End If
            Return _utf7
        End Function
    End Module
End Namespace
