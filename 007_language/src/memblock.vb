' Generic wrapper around a growable array, data. It provides copying constructors, bounds-checked
' indexed access, in-place truncation, concatenation through +, cloning and lexicographic
' comparison. size both reads and resizes the array, and most members go through it or
' availableIndex. data is public and is Nothing after clear, which size treats as length 0.
Option Explicit On
Option Strict On
Public Class memblock(Of valueT As IComparable)
    Implements ICloneable, IComparable
    Public data() As valueT = Nothing  '内存块，数组类型为valueT
    '!
    '! 内存块是否包含有效的下标
    '!
    '! @param index [in] 被检测下标
    '!
    '! @note index必须是一个介于 0 - memblock.size 之间的整数
    '!
    Public Function availableIndex(ByVal index As Integer) As Boolean
        ' True for 0 to size - 1. The default property relies on it, so out-of-range reads return
        ' the default value and out-of-range writes are ignored.
        Return index >= 0 And index < size
    End Function
    '! 块大小
    Public Property size() As Integer
        Get
            If data Is Nothing Then
                Return 0
            Else
                Return data.Length
            End If
        End Get
        Set(ByVal value As Integer)
            ' ReDim Preserve keeps the leading elements and pads with default values when growing;
            ' setting 0 leaves an empty array rather than Nothing.
            ReDim Preserve data(value - 1)
        End Set
    End Property

    '! 缺省构造函数
    Public Sub New()
        ' Starts with an empty array, so size is 0 and + can append straight away.
        ReDim Preserve data(-1)
    End Sub

    '! 以value()构造memblock
    Public Sub New(ByRef value As memblock(Of valueT))
        copy(value)
    End Sub
    Public Sub New(ByRef value As valueT())
        copy(value)
    End Sub
    Public Sub New(ByRef value() As valueT, ByVal index As Integer, ByVal length As Integer)
        copy(value, index, length)
    End Sub
    '@disable
    '! @brief 内部截断函数
    '!
    '! @note 该函数主要用于更新块的有效数据，在请求队列管理中可见其的应用。
    '!
    Public Sub cut(ByVal index As Integer, Optional ByVal len As Integer = -1)
        ' Example: with size 10, cut(3) takes len 7, moves elements 3 to 9 down to 0 to 6, then
        ' shrinks the block to 7.
        If len = -1 Then
            len = Me.size - index
        End If

        Array.Copy(data, index, data, 0, len)
        Me.size = len
    End Sub
    '@enable

    '! 复制value
    Public Sub copy(ByRef value As valueT(), ByVal index As Integer, ByVal length As Integer)
        If Not value Is Nothing Then
            If isdebugmode() Then
                assert(index + length <= value.Length, "value() does not have enough size, ignore copy function.")
            End If
            ' data always gets a new array, so the block does not share storage with value; a
            ' Nothing value leaves data unchanged.
            ReDim Me.data(length - 1)
            Array.Copy(value, index, data, 0, length)
        End If
    End Sub

    '! 复制value
    Public Sub copy(ByRef value As valueT())
        If Not value Is Nothing Then
            copy(value, 0, value.Length)
        End If
    End Sub

    '! 从指定的memblock中拷贝数据
    Public Sub copy(ByRef value As memblock(Of valueT))
        If Not value Is Nothing Then
            ' A source whose data is Nothing leaves this block unchanged.
            copy(value.data)
        End If
    End Sub

    Public Sub clear()
        Me.data = Nothing
    End Sub


    '! 合并两个memblock
    Public Shared Operator +(ByVal left As memblock(Of valueT), ByVal right As memblock(Of valueT)) As memblock(Of valueT)
        ' Delegates to the array overload below, so left is modified in place and returned.
        Return (left + right.data)
    End Operator

    '! 合并并向左边的memblock填充右边数组中的数据
    Public Shared Operator +(ByVal left As memblock(Of valueT), ByVal right As valueT()) As memblock(Of valueT)
        ' A missing left operand starts from an empty block, so the result still holds right.
        If left Is Nothing Then left = New memblock(Of valueT)()
        Dim leftlen As Integer = left.size
        If Not right Is Nothing Then
            ' Appends in place: a + b grows a's own array and returns a itself, not a new block.
            ReDim Preserve left.data(leftlen + right.Length - 1)
            Array.Copy(right, 0, left.data, leftlen, right.Length)
        End If
        Return left
    End Operator
    '! 在 data 的尾部追加一个 right 元素 
    Public Shared Operator +(ByVal left As memblock(Of valueT), ByVal right As valueT) As memblock(Of valueT)
        Return (left + {right})
    End Operator

    '! 返回指定下标的数据元素
    Public Default Property at(ByVal index As Integer) As valueT
        Get
            If availableIndex(index) Then
                Return data(index)
            Else
                ' Nothing becomes the default of valueT, e.g. 0 for numeric types.
                Return Nothing
            End If
        End Get
        Set(ByVal value As valueT)
            If availableIndex(index) Then
                data(index) = value
            End If
        End Set
    End Property

#Region "ICloneable接口"
    Protected Friend Overridable Function CloneImpl() As Object
        ' Overridable, so derived types such as bytes can clone into their own type.
        Return New memblock(Of valueT)(Me)
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return CloneImpl()
    End Function
#End Region

#Region "IComparable接口"
    '! 它包含size在内
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim minLen As Integer
        Dim right As memblock(Of valueT) = Nothing
        Dim i As Integer
        right = CType(obj, memblock(Of valueT))
        ' Example: {1,5} against {1,2,9} stops at index 1 and returns 5 compared with 2. {1,2,3}
        ' against {1,2} matches for two elements and returns the size difference, 1.
        minLen = min(size, right.size)

        For i = 0 To minLen - 1
            If Not at(i).CompareTo(right.at(i)) = 0 Then
                Exit For
            End If
        Next

        '前i-1个元素相等
        If i < minLen Then
            '从第i个元素开始第一个分晓
            Return at(i).CompareTo(right.at(i))
        Else
            '前size - right.size个元素相等（如果一样都没有那就是真的相等了：v.at(v.size - right.size)==w.at(w.size - right.size)）
            Return size - right.size
        End If
    End Function
#End Region
End Class
