Imports std
Imports std.vector
Imports std.common
Imports System.Text
Imports std.errorHandle

''' <summary>
''' Holds an ordered list of byte fields and serialises them as escaped fields, each followed by a
''' stop byte, so the list can cross a byte stream and be split back into the same fields.
''' </summary>
Public Class netTransData
    ' data style:
    ' data1,data2,data3[end]


    Public Const stopChar As Byte = &H0
    ''' <summary>
    ''' A 0 byte inside a field is written as FF 00 and an FF byte as FF FF, so a bare 0 in the
    ''' stream can only mark the end of a field.
    ''' </summary>
    Public Const escapeChar As Byte = &HFF

    ''' <summary>
    ''' Total number of bytes display shows across all fields; it is split evenly between the
    ''' fields.
    ''' </summary>
    Public Const displayRange As Integer = 3000
    ''' <summary>
    ''' Fields in insertion order; a field's index is its position in this vector.
    ''' </summary>
    Private _field As vector(Of bytes)

    ''' <summary>
    ''' Escapes value in place and returns False only for Nothing. The buffer is sized for the worst
    ''' case, where every byte doubles. Example: 41 00 FF becomes 41 FF 00 FF FF.
    ''' </summary>
    Private Function convertBytes(ByRef value As bytes) As Boolean



        If value Is Nothing Then
            convertBytes = False
        Else
            Dim size As Integer = value.size


            ' copy value to buff
            Dim buff As New bytes
            buff.size = size * 2
            ' copy or convert and copy to buff
            Dim index As Integer
            Dim buffCnt As Integer = 0
            For index = 0 To size - 1
                If value.data(index) = stopChar Then
                    buff.data(buffCnt) = escapeChar
                    buffCnt += 1
                    buff.data(buffCnt) = stopChar
                    buffCnt += 1
                ElseIf value.data(index) = escapeChar Then
                    buff.data(buffCnt) = escapeChar
                    buffCnt += 1
                    buff.data(buffCnt) = escapeChar
                    buffCnt += 1


                Else
                    buff.data(buffCnt) = value.data(index)
                    buffCnt += 1

                End If

            Next
            ' end copy
            buff.size = buffCnt
            ' value is ByRef, so the escaped bytes end up in the caller's object, which is how
            ' export's reused buffer receives the escaped form.
            value.copy(buff)
            ' should be released automaticly
            buff = Nothing

            Return True
        End If

    End Function

    ''' <summary>
    ''' Decodes one field from start and leaves start just past its stop byte, so import can call it
    ''' repeatedly. A byte after FF is taken literally and a bare 0 ends the field. Reaching end
    ''' without a stop byte also ends the field, leaving start equal to end. A trailing FF with
    ''' nothing after it is dropped. Example: 41 FF 00 42 00 yields 41 00 42 and moves start on by
    ''' 5.
    ''' </summary>
    Private Function convertBytesBack(ByRef value() As Byte, ByRef start As Integer, ByVal [end] As Integer) As bytes
        Dim buff As bytes

        If value Is Nothing Then
            convertBytesBack = Nothing
        Else
            buff = New bytes
            ' Upper bound only: a decoded field is never longer than the input array.
            buff.size = value.Length
            Dim cnt As Integer = 0
            For start = start To [end] - 1
                If value(start) = escapeChar Then
                    start += 1
                    If start >= [end] Then Exit For
                    buff.set_at(cnt, value(start))
                    cnt += 1
                ElseIf value(start) = stopChar Then
                    start += 1
                    Exit For
                Else
                    buff.set_at(cnt, value(start))
                    cnt += 1
                End If
            Next
            buff.size = cnt
            Return buff
        End If


    End Function

    ''' <summary>
    ''' True when no field slot is Nothing, which includes having no fields at all. The loop leaves
    ''' cnt below size only if it stopped at an empty slot.
    ''' </summary>
    Public Function available() As Boolean
        ' only if all field are used
        ' return true
        Dim cnt As Integer
        For cnt = 0 To _field.size - 1
            If _field.data(cnt) Is Nothing Then
                Exit For
            End If
        Next
        If cnt < _field.size Then
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Nothing is refused, so insert never adds an empty slot.
    ''' </summary>
    Public Function insert(ByRef value As bytes) As Boolean
        If value Is Nothing Then
            Return False
        Else
            _field.insert(value)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Stores the value's string form as UTF-16 little-endian bytes, the same encoding that
    ''' take(index, Object) decodes.
    ''' </summary>
    Public Function insert(Of valueT As System.IConvertible)(ByRef value As valueT) As Boolean


        Dim buff As New bytes(System.Text.Encoding.Unicode.GetBytes(Convert.ToString(value)))
        Return insert(buff)

    End Function
    
    Public Function take(ByVal index As Integer) As bytes
        Dim buff As bytes = Nothing

        take(index, buff)
        Return buff
    End Function

    ''' <summary>
    ''' Returns a new bytes built from the stored field. An index outside 0 to fieldCount - 1 gives
    ''' False and leaves buff Nothing.
    ''' </summary>
    Public Function take(ByVal index As Integer, ByRef buff As bytes) As Boolean
        buff = Nothing
        If index >= _field.size Or index < 0 Then
            Return False
        Else
            buff = New bytes(_field.data(index))

            Return True
        End If

    End Function

  
    ''' <summary>
    ''' Decodes the field as UTF-16 text; a field whose data array is Nothing reads as an empty
    ''' string.
    ''' </summary>
    Public Function take(ByVal index As Integer, ByRef value As Object) As Boolean
        Dim buff As bytes = take(index)
        If buff Is Nothing Then
            Return False
        ElseIf buff.data Is Nothing Then
            ' empty string
            value = ""
            Return True
        Else
            value = System.Text.Encoding.Unicode.GetString(buff.data, 0, buff.size)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Falls back to the default value of valueT when the index is out of range.
    ''' </summary>
    Public Function take(Of valueT)(ByVal index As Integer) As valueT
        Dim value As valueT
        If take(index, value) Then
            Return value
        Else
            Return Nothing
        End If
    End Function

    ' we treat this class just like a array of bytes
    ' so, set function defined here
    Default Public Property data(ByVal index As Integer) As bytes
        Get
            ' No bounds check here; an invalid index is left to the vector.
            Return _field.data(index)
        End Get
        Set(ByVal value As bytes)
            _field.set(index, value)
        End Set
    End Property

    ''' <summary>
    ''' Appends every field to buff from offset start, escaped and followed by a stop byte. On
    ''' return, size is the end offset rather than the count written from start. Example: one field
    ''' 41 00 written from start 0 becomes 41 FF 00 00, and size is 4.
    ''' </summary>
    Public Function [export](ByRef buff() As Byte, ByRef start As Integer, ByRef size As Integer) As Boolean
        'for each data in field
        '   copy data to buff, begin at start, leave indicate char( 0 )
        '   now start indicate end of data , size indicate the size of this data + size + 1
        Dim cnt As Integer
        Dim escaped As bytes = New bytes()


        If buff Is Nothing Then
            ReDim Preserve buff(start - 1)
        Else

            'continue
        End If

        size = start

        For cnt = 0 To _field.size - 1
            ' escaped is reused for every field; copying into it first keeps the stored field
            ' unescaped.
            escaped.copy(_field.data(cnt))
            convertBytes(escaped)
            ' Grows buff to hold the escaped bytes plus the stop byte, which goes at index size +
            ' escaped.size.
            ReDim Preserve buff(size + escaped.size)
            Array.Copy(escaped.data, 0, buff, size, escaped.size)
            size += escaped.size
            buff(size) = stopChar
            size += 1

        Next
        Return True
    End Function

    Public Function [export](ByRef buff() As Byte, ByRef size As Integer) As Boolean

        Return [export](buff, 0, size)
    End Function


    ''' <summary>
    ''' Decodes buff(start) to buff(start + size - 1) and appends the fields to the existing ones,
    ''' without clearing first. Example: 41 00 42 00 adds fields 41 and 42, and 00 00 adds two empty
    ''' fields.
    ''' </summary>
    Public Function [import](ByRef buff() As Byte, ByVal start As Integer, ByVal size As Integer) As Boolean
        If buff Is Nothing OrElse start + size > buff.Length Then
            Return False
        Else
            ' size now holds the end offset; each convertBytesBack call moves start past one
            ' field.
            size += start
            While start < size
                insert(convertBytesBack(buff, start, size))
            End While

            Return True
        End If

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
    ''' Replaces this object's fields with those of value, inserting the same bytes objects rather
    ''' than new ones. Cloning from Nothing or from itself leaves the fields unchanged.
    ''' </summary>
    Public Sub clone(ByRef value As netTransData)
        ' we treat this class as a vector of bytes
        If value Is Nothing OrElse value Is Me Then
            ' do nothing
        Else
            ' the fields held before are replaced, not kept
            clear()
            Dim cnt As Integer
            For cnt = 0 To value._field.size - 1
                insert(value._field.data(cnt))
                ' safe
                ' just insert it!


            Next

        End If


    End Sub


    ''' <summary>
    ''' Swaps in a new vector, unlike clear, which empties the current one.
    ''' </summary>
    Public Sub reset()
        _field = New vector(Of bytes)
    End Sub

    Public Sub New()
        reset()
    End Sub

    Public Sub New(ByRef value As netTransData)
        reset()
        clone(value)
    End Sub

    ' clear all fields
    Public Sub clear()
        _field.clear()
    End Sub


    ''' <summary>
    ''' Builds a summary shaped like {fieldCount}2...|{4}text...|{6}text, where each field shows at
    ''' most its share of displayRange in bytes. Example: with 4 fields each shows up to 750 bytes,
    ''' about 375 UTF-16 characters. With 7 fields, 3000 / 7 is rounded to 429 when stored as
    ''' Integer.
    ''' </summary>
    Public Function display() As String

        Dim cnt As Integer

        Dim buff As bytes = Nothing
        Dim text As String = Nothing
        Dim singleLength As Integer
        ' calc the single length
        If _field.size < 2 Then
            singleLength = displayRange
        Else
            singleLength = displayRange / _field.size
        End If

        display = "{fieldCount}" + _field.size.ToString()

        For cnt = 0 To _field.size - 1
            buff = take(cnt)
            convertString(Encoding.Unicode.GetString(buff.data, 0, min(buff.size, singleLength)), text)
            display += "...|"

            display += "{" + buff.size.ToString() + "}" + text
        Next

        Return display
    End Function

End Class
