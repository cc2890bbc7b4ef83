' Wraps a growable byte array with bounds-checked indexing, copying constructors, concatenation
' and ordering. Every member works on the public data field, and size reads its length, counting
' Nothing as zero. The copy overloads all end in the index/length form, which the constructors and
' Clone reuse.
Option Strict Off
Public Class bytes
    Implements System.ICloneable, System.IComparable

#Region "dat"
    Public data() As Byte
    Function availableIndex(ByVal index As Int32) As Boolean
        Return index >= 0 And index < size
    End Function

#End Region

#Region "constructor / clone"

    ''' <summary>
    ''' Reads outside 0 to size-1 return 0 and writes there are ignored, so this indexer never
    ''' throws for a bad index.
    ''' </summary>
    Default Public Property at(ByVal index As Int32) As Byte
        Get
            If availableIndex(index) = False Then Return 0
            Return data(index)
        End Get
        Set(ByVal value As Byte)
            If availableIndex(index) = False Then Exit Property
            data(index) = value
        End Set
    End Property


    Public Property size() As Int32
        Get
            If data Is Nothing Then Return 0
            Return data.Length
        End Get
        Set(ByVal value As Integer)
            ' Preserve keeps the leading bytes. Setting 0 leaves an empty array, and a larger
            ' value pads the end with zeros.
            ReDim Preserve data(value - 1)
        End Set
    End Property


    Sub New()
        ReDim Preserve data(-1)
    End Sub


    Sub copy(ByRef value() As Byte, ByVal index As Int32, ByVal length As Int32)
        If value Is Nothing Then Exit Sub
        ' If the range runs past the source, nothing is copied and data keeps its old contents,
        ' which in a constructor is Nothing.
        If index + length > value.Length Then Exit Sub
        ReDim data(length - 1)
        Array.Copy(value, index, data, 0, length)
    End Sub
    Sub copy(ByRef value() As Byte)
        If value Is Nothing Then Exit Sub
        copy(value, 0, value.Length)
    End Sub
    Sub copy(ByRef value As bytes)
        If value Is Nothing Then Exit Sub
        copy(value.data)
    End Sub

    Public Sub New(ByRef value As bytes)
        copy(value)
    End Sub

    Public Sub New(ByRef value() As Byte)
        copy(value)
    End Sub

    Public Sub New(ByRef value() As Byte, ByVal index As Int32, ByVal length As Int32)
        copy(value, index, length)
    End Sub

    Sub clear()
        data = Nothing
    End Sub

#End Region

#Region "operator"

    Public Shared Operator +(ByVal left As bytes, ByVal right As bytes) As bytes
        Return left + right.data
    End Operator
    Public Shared Operator +(ByVal left As bytes, ByVal right() As Byte) As bytes
        Dim left_length As Int32
        ' A missing left operand starts from an empty buffer, so the result still holds right.
        If left Is Nothing Then left = New bytes()
        left_length = left.size
        If Not (right Is Nothing) Then
            ' The left object's own array grows and the same object is returned, so a + b changes
            ' a. For example, sizes 3 and 2 give indices 0 to 4, with right copied in from index
            ' 3.
            ReDim Preserve left.data(left_length + right.Length - 1)
            Array.Copy(right, 0, left.data, left_length, right.Length)
        End If
        Return left
    End Operator
    Public Shared Operator +(ByVal left As bytes, ByVal right As Byte) As bytes
        Dim t(0) As Byte
        t(0) = right
        Return left + t
    End Operator
#End Region

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return New bytes(Me)
    End Function

    Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim i As System.Int32
        Dim minLen As System.Int32
        Dim right As bytes = Nothing
        right = obj

        minLen = min(size, right.size)

        ' Stops at the first differing byte: {1,2,3} against {1,5} stops at i=1 and returns 2-5 =
        ' -3. If the shared prefix matches, the size difference decides, so the longer buffer
        ' sorts after.
        For i = 0 To minLen - 1
            If Me.at(i) <> right.at(i) Then Exit For
        Next
        If i < minLen Then Return Convert.ToInt32(Me.at(i)) - Convert.ToInt32(right.at(i))
        Return Me.size - right.size
    End Function
End Class
