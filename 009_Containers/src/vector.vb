''' <summary>
''' A growable array of valueType whose live elements are the first _size slots of _data. The array
''' doubles when it is full and halves after a pop leaves it half empty. Writes go through copy(),
''' while take and the default property hand back the stored element. Several paths leave a
''' zero-length array: clear(True), freeMemory on an empty vector, popping down to zero, and
''' initialSize 0. push_back must therefore be able to grow from no slots at all.
''' </summary>
Public Class vector(Of valueType)
    Implements ICloneable
    Public Delegate Function ToStringMethod(ByRef v As valueType) As String
#Region "Members"
    ''' <summary>
    ''' Number of slots that clear(False) and both constructors give _data; a value of 0 starts the
    ''' vector with an empty array.
    ''' </summary>
    Friend initialSize As Int32 = 4
    Friend _data() As valueType
    Friend _size As Int32
#End Region

#Region "Internal methods"
    Friend Function full() As Boolean
        If isdebugmode() Then
            assert(_size <= _data.Length, "_size > _data.length() in Containers.vector")
        End If
        Return (_size = _data.Length)
    End Function
#End Region

#Region "Interfaces"
    'Reliable
    Public Function availableIndex(ByVal index As Int32) As Boolean
        If index >= 0 And index < _size Then
            Return True
        End If
        Return False
    End Function
    Public Sub fill(ByRef dest() As valueType)
        ' dest is reallocated only when it is Nothing or too short. A longer dest keeps its own
        ' elements past _size.
        If dest Is Nothing OrElse dest.Length < _size Then
            ReDim dest(_size - 1)
        End If
        For i As Int32 = 0 To _size - 1
            copy(dest(i), _data(i))
        Next
    End Sub
    'Reliable
    Public Function empty() As Boolean
        Return (_size = 0)
    End Function
    Public Function push_back(ByRef value As valueType) As Boolean
        If full() Then
            ' A zero-length array cannot double, so it gets one slot; otherwise 4 slots become 8
            ' (ReDim Preserve _data(7)).
            If _data.Length = 0 Then
                ReDim _data(0)
            Else
                ReDim Preserve _data((_data.Length << 1) - 1)
            End If
        End If
        copy(_data(_size), value)
        _size += 1
        Return True
    End Function
    Public Function pop_back() As Boolean
        If empty() = False Then
            _size -= 1
            ' Shrinks once the live count is at most half the capacity. With 8 slots and 5
            ' elements, a pop leaves 4 and the array becomes 4 slots. With 1 slot and 1 element,
            ' the array becomes 0 slots.
            If _size <= _data.Length() >> 1 Then
                ReDim Preserve _data((_data.Length() >> 1) - 1)
            End If
            Return True
        End If
        Return False
    End Function
    Public Function insert(ByRef value As valueType) As Boolean
        Return push_back(value)
    End Function
    Friend Sub clear(ByVal zeroSize As Boolean)
        If zeroSize Then
            ReDim _data(-1)
        Else
            ReDim _data(initialSize - 1)
        End If
        _size = 0
    End Sub
    Public Sub clear()
        clear(False)
    End Sub
    Public Function dataSeries() As valueType()
        ' Trims capacity to _size and returns the vector's own array, not a copy, so element
        ' writes show in the vector until the next resize replaces _data.
        freeMemory()
        Return _data
    End Function
    'Unreliable
    Default Public Property data(ByVal index As Int32) As valueType
        Get
            ' An index outside 0 to _size - 1 reads as Nothing, because take sets v to Nothing
            ' before returning False.
            Dim v As valueType
            take(index, v)
            Return v
        End Get
        Set(ByVal value As valueType)
            Me.[set](index, value)
        End Set
    End Property
    'Reliable
    Public Function take(ByVal index As Int32, ByRef value As valueType) As Boolean
        On Error Resume Next
        If availableIndex(index) Then
            value = _data(index)
            Return True
        End If
        value = Nothing
        Return False
    End Function
    'Unreliable
    Public Function [set](ByVal index As Int32, ByRef value As valueType) As Boolean
        ' An index outside the live range is ignored and gives False. [set] never grows the vector.
        If availableIndex(index) Then
            copy(_data(index), value)
            Return True
        End If
    End Function
#End Region
#Region "Constructor"
    Public Sub New()
        clear(False)
    End Sub
    'Reliable
    Public Sub New(ByVal initialSize As Int32)
        Me.initialSize = initialSize
        clear(False)
    End Sub
#End Region
#Region "Methods"
    'Reliable
    Public Sub freeMemory()
        ReDim Preserve _data(_size - 1)
    End Sub
    Public Function size() As Int32
        Return _size
    End Function
    'Reliable
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim ret As New vector(Of valueType)
        ' The clone's array holds exactly _size slots, so its first push_back grows it. Its
        ' initialSize stays the default rather than this vector's.
        ret._size = _size
        ReDim ret._data(_size - 1)
        For i As Int32 = 0 To _size - 1
            copy(ret._data(i), _data(i))
        Next
        Return ret
    End Function
    Friend Function emptyToString(ByRef v As valueType) As String
        Return v.ToString()
    End Function
    Public Function ToString(ByRef f As ToStringMethod, Optional ByVal seperator As Char = vbTab) As String
        Dim ret As String = Nothing
        For i As Int32 = 0 To size() - 1
            ' Elements are read through the default property, and an empty vector returns Nothing
            ' rather than an empty string. Three elements formatted as "a", "b" and "c" give a,
            ' tab, b, tab, c.
            ret &= f(Me(i))
            If i < size() - 1 Then
                ret &= seperator
            End If
        Next
        Return ret
    End Function
#End Region
End Class
