' Holds an ordered list of byte fields and turns them into one byte stream and back for TCP/IP
' transfer. export escapes each field with convertBytes and ends it with a 0 separator: a 0
' becomes 255 0 and a 255 becomes 255 255. import walks the stream with convertBytesBack, which
' decodes one field per call and advances its ByRef start, and inserts each decoded field. Fields
' can also be added and read as UTF-8 text, and display renders a truncated summary.
Imports System.Text
Imports System.Web.HttpUtility
Imports CDO
Imports ADODB


''' ---------------------------------------------------------------------------------------
''' <summary>
''' dataset of network transimission for TCP/IP 
''' </summary>
''' <remarks></remarks>
''' ---------------------------------------------------------------------------------------
Public Class netTransData
    ''' <summary>
    ''' 0 ends a field on the wire and 255 escapes the next byte, so both must be escaped inside
    ''' field data.
    ''' </summary>
    Public Const stopChar As Byte = 0   ''''all bytes will be encoded
    Public Const escapeChar As Byte = 255
    ''' <summary>
    ''' Byte budget of the display text, shared among all fields.
    ''' </summary>
    Public Const displayRange As Integer = 3000
    Protected Friend _field As std.vector(Of bytes)

    ''' <summary>
    ''' Escapes value in place and returns False only for Nothing. The scratch buffer is twice the
    ''' input length because each byte becomes at most two bytes. For example, [65, 0, 255] becomes
    ''' [65, 255, 0, 255, 255], which uses 5 of the 6 bytes reserved.
    ''' </summary>
    Protected Friend Function convertBytes(ByRef value As bytes) As Boolean
        If value Is Nothing Then Return False
        Dim length As Integer = value.size
        Dim buff As New bytes
        buff.size = length << 1
        Dim i, index As Integer
        i = 0
        For index = 0 To length - 1
            Select Case value.data(index)
                Case stopChar
                    buff.data(i) = escapeChar
                    i = i + 1
                    buff.data(i) = stopChar
                    i = i + 1
                Case escapeChar
                    buff.data(i) = escapeChar
                    i = i + 1
                    buff.data(i) = escapeChar
                    i = i + 1
                Case Else
                    buff.data(i) = value.data(index)
                    i = i + 1
            End Select
        Next
        ' Trims the buffer to the bytes actually written before it is copied back into value.
        buff.size = i
        value.copy(buff)
        buff = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Decodes one field from start up to, not including, [end] and stops after the first unescaped 0.
    ''' start is ByRef and is left just past that separator, so repeated calls walk field by field.
    ''' A lone 255 as the last byte is dropped.
    ''' </summary>
    Protected Friend Function convertBytesBack(ByRef value() As Byte, ByRef start As Integer, ByVal [end] As Integer) As bytes
        If value Is Nothing Then Return Nothing
        Dim buff As New bytes
        ' Decoded output is never longer than the input, so the whole array length is enough room.
        buff.size = value.Length
        Dim i As Integer
        i = 0
        For start = start To [end] - 1
            If start >= value.Length Then Exit For
            Select Case value(start)
                Case escapeChar
                    ' The escaped byte is stored as is, and Next then steps past it. For example,
                    ' [65, 255, 0, 66, 0] with start 0 returns [65, 0, 66] and leaves start at 5.
                    start = start + 1
                    If start >= [end] OrElse start >= value.Length Then Exit For
                    buff.at(i) = value(start)
                    i = i + 1
                Case stopChar
                    ' Steps past the separator here because Exit For skips the loop's own
                    ' increment.
                    start = start + 1
                    Exit For
                Case Else
                    buff.at(i) = value(start)
                    i = i + 1
            End Select
        Next
        buff.size = i
        Return buff
    End Function

    ''all field zone must be initiated firstly, value is nothing if it is not initiated
    Public Function available() As Boolean
        Dim i As Integer
        For i = 0 To _field.size - 1
            If _field.data(i) Is Nothing Then Exit For
        Next
        If i < _field.size Then Return False Else Return True
    End Function

    ''can only insertion one-field's value
    Public Function insert(ByRef value As bytes) As Boolean
        If value Is Nothing Then Return False
        _field.insert(value)
        Return True
    End Function

    ''' <summary>
    ''' Stores the value's ToString text as UTF-8 bytes, so numbers and other IConvertible values
    ''' travel as text.
    ''' </summary>
    Public Function insert(Of valueT As IConvertible)(ByRef value As valueT) As Boolean
        Dim buff As New bytes(Encoding.UTF8.GetBytes(CObj(value).ToString()))
        Return insert(buff)
    End Function

    Public Function take(ByVal index As Integer) As bytes
        Dim value As bytes = Nothing
        take(index, value)
        Return value
    End Function

    ''' <summary>
    ''' An index outside 0 to fieldCount - 1 gives False with buff set to Nothing. Otherwise buff is
    ''' a new bytes built from the stored field.
    ''' </summary>
    Public Function take(ByVal index As Integer, ByRef buff As bytes) As Boolean
        buff = Nothing
        If index >= _field.size() Or index < 0 Then Return False
        buff = New bytes(_field.data(index))
        Return True
    End Function

    Public Function take(ByVal index As Integer, ByRef value As Object) As Boolean
        Dim buff As bytes = take(index)
        If buff Is Nothing Then Return False
        ' The field is read back as UTF-8 text; a field with no data reads as "".
        If Not buff.data Is Nothing Then
            value = Encoding.UTF8.GetString(buff.data, 0, buff.size)
        Else
            value = ""
        End If
        Return True
    End Function

    ''' <summary>
    ''' This resolves to the Object overload, so the field is read as UTF-8 text and handed back as
    ''' valueT. A bad index gives Nothing.
    ''' </summary>
    Public Function take(Of valueT)(ByVal index As Integer) As valueT
        Dim value As valueT = Nothing
        If take(index, value) Then Return value
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads and writes slots directly with no range check here. A slot set to Nothing makes
    ''' available False.
    ''' </summary>
    Default Public Property data(ByVal index As Integer) As bytes
        Get
            Return _field.data(index)
        End Get
        Set(ByVal value As bytes)
            _field.set(index, value)
        End Set
    End Property

    ''' <summary>
    ''' Appends the encoded fields to buff from start and leaves size as the total length used. With
    ''' start 0, the fields "A" and [0] give [65, 0, 255, 0, 0] and size 5. With no fields, a given
    ''' buff is untouched and size equals start.
    ''' </summary>
    Public Function export(ByRef buff() As Byte, ByRef start As Integer, ByRef size As Integer) As Boolean
        Dim escaped As bytes = New bytes
        If buff Is Nothing Then
            ' A missing buffer is given start bytes so the fields can be written from start.
            ReDim Preserve buff(start - 1)
        End If
        size = start
        Dim i As Integer
        For i = 0 To _field.size - 1
            escaped.copy(_field.data(i))
            convertBytes(escaped)
            ' The upper bound size + escaped.size leaves one slot for the separator byte.
            ReDim Preserve buff(size + escaped.size)
            Array.Copy(escaped.data, 0, buff, size, escaped.size)
            size = size + escaped.size
            buff(size) = stopChar
            size = size + 1
        Next
        Return True
    End Function

    Public Function export(ByRef buff() As Byte, ByRef size As Integer) As Boolean
        Return export(buff, 0, size)
    End Function

    ''' <summary>
    ''' Decodes buff(start) to buff(start + size - 1) and appends the fields to any already held.
    ''' Returns False when buff is Nothing or the range overruns it. The trailing separator of
    ''' exported data adds no empty field, but a lone 0 gives an empty one.
    ''' </summary>
    Public Function [import](ByRef buff() As Byte, ByVal start As Integer, ByVal size As Integer) As Boolean
        If buff Is Nothing OrElse start + size > buff.Length Then Return False
        ' From here size is an end index, not a count.
        size = size + start
        While start < size
            insert(convertBytesBack(buff, start, size))
        End While
        Return True
    End Function

    Public Function [import](ByRef buff() As Byte) As Boolean
        Return [import](buff, 0, buff.Length)
    End Function

    Public ReadOnly Property fieldCount() As Integer
        Get
            Return _field.size
        End Get
    End Property

    ''' <summary>
    ''' Clears this instance first, then inserts every field of value; a Nothing value leaves it
    ''' empty.
    ''' </summary>
    Public Sub clone(ByRef value As netTransData)
        _field.clear()
        If value Is Nothing Then Exit Sub
        Dim i As Integer
        For i = 0 To value._field.size() - 1
            insert(value._field.data(i))
        Next
    End Sub

    ''' <summary>
    ''' reset replaces the list with a new one, while clear empties the existing list.
    ''' </summary>
    Public Sub reset()
        _field = New std.vector(Of bytes)
    End Sub

    Public Sub New()
        reset()
    End Sub

    Public Sub New(ByRef value As netTransData)
        reset()
        clone(value)
    End Sub

    Public Sub clear()
        _field.clear()
    End Sub

    ''' <summary>
    ''' Builds "{fieldCount}N" followed by "...|{size}text" for each field. Each field's bytes are
    ''' cut to its share of displayRange before decoding.
    ''' </summary>
    Public Function display() As String
        Dim retval As String = Nothing
        Dim buff As bytes = Nothing
        Dim range As Integer
        Dim i As Integer
        Dim text As String = Nothing
        ' Assigning the division to an Integer rounds it, so 7 fields give 3000 / 7 = 428.57,
        ' rounded to 429 bytes each.
        If _field.size < 2 Then range = displayRange Else range = displayRange / _field.size
        retval = "{fieldCount}" & _field.size.ToString
        For i = 0 To _field.size - 1
            buff = take(i)
            convertString(Encoding.UTF8.GetString(buff.data, 0, min(buff.size, range)), text)
            retval += "...|" & "{" & buff.size.ToString & "}" & text
        Next
        Return retval
    End Function

End Class
