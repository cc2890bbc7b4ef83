' Keeps a binary max-heap in a vector, stored level by level so that the children of slot i sit at
' 2i+1 and 2i+2 and the largest element by CompareTo stays at slot 0. insert appends at the end
' and sifts the new item up. pop moves the last item into slot 0 and sifts it down, and update
' rewrites one slot and sifts whichever way is needed. Index checks go through availableIndex on
' the vector, and the sift steps trade elements through the swap overloads. begin, end, next,
' prev, seek and take walk the slots in array order, which is not sorted order.
Imports System

''' <summary>
''' 使用数组实现的最大堆,这个堆的判断依据是数据的comparaTo函数
''' </summary>
''' <typeparam name="valueType"></typeparam>
''' <remarks></remarks>
Public Class heap(Of valueType As IComparable)
    Implements ICloneable
    Public Const head As Integer = 0
    ''' <summary>
    ''' Returned by up, down, pop and update for an unusable index or an empty heap; father(0) also
    ''' yields it, since (0-1)&gt;&gt;1 is -1.
    ''' </summary>
    Public Const npos As Integer = -1
    Public Const dataSegSize As Integer = 1024
    Friend _data As vector(Of valueType)
    ''' <summary>
    ''' Scratch slot that holds the first value while swap exchanges the two.
    ''' </summary>
    Friend _swapInter As valueType
    ''' <summary>
    ''' Parent slot by shifting: father(5) = 4&gt;&gt;1 = 2 and father(6) = 5&gt;&gt;1 = 2. The
    ''' arithmetic shift turns father(0) into -1, which fails availableIndex and stops up at the
    ''' root.
    ''' </summary>
    Friend Shared Function father(ByVal index As Integer) As Integer
        Return (index - 1) >> 1
    End Function

    ''' <summary>
    ''' Computes 2*index+1 with a shift and an Or: leftChild(2) = 4 Or 1 = 5.
    ''' </summary>
    Friend Shared Function leftChild(ByVal index As Integer) As Integer
        Return index << 1 Or 1
    End Function

    Friend Shared Function rightChild(ByVal index As Integer) As Integer
        Return leftChild(index) + 1
    End Function

    ''' <summary>
    ''' Reports False and leaves both untouched when either value is Nothing.
    ''' </summary>
    Friend Function swap(ByRef first As valueType, ByRef second As valueType) As Boolean
        If first Is Nothing Or second Is Nothing Then Return False
        _swapInter = first
        first = second
        second = _swapInter
        Return True
    End Function

    Friend Function swap(ByVal first As Integer, ByVal second As Integer) As Boolean
        If availableIndex(first) And availableIndex(second) Then
            Return swap(_data(first), _data(second))
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sift-up: while the item beats its parent, it trades places and climbs. An equal parent stops
    ''' it, so ties are not reordered. Returns the slot the item ends in, or npos for a bad start
    ''' index.
    ''' </summary>
    Friend Function up(ByVal index As Integer) As Integer
        If Not availableIndex(index) Then Return npos
        Dim fatherIndex As Integer = npos
        While True
            fatherIndex = father(index)
            If Not availableIndex(fatherIndex) Then
                Exit While
            End If
            '如果孩子小于等于父亲则完成移动
            If _data(index).CompareTo(_data(fatherIndex)) <= 0 Then
                Exit While
            End If
            '交换父子节点的值
            swap(index, fatherIndex)
            index = fatherIndex
        End While
        Return index
    End Function

    ''' <summary>
    ''' Sift-down: each pass picks the largest of the node and its existing children and swaps with
    ''' it. The right child wins only if it also beats the left. Stops when no child is larger and
    ''' returns the final slot.
    ''' </summary>
    Friend Function down(ByVal index As Integer) As Integer
        If Not availableIndex(index) Then Return npos
        Dim swapIndex As Integer
        Dim leftChildIndex As Integer
        Dim rightChildIndex As Integer
        While True
            swapIndex = index
            leftChildIndex = leftChild(index)
            rightChildIndex = rightChild(index)
            '判断左孩子节点是否大于父亲节点
            If availableIndex(leftChildIndex) Then
                If _data(leftChildIndex).CompareTo(_data(swapIndex)) > 0 Then
                    swapIndex = leftChildIndex
                End If
            End If
            '判断右孩子节点是否大于父亲节点
            If availableIndex(rightChildIndex) Then
                If _data(rightChildIndex).CompareTo(_data(swapIndex)) > 0 Then
                    swapIndex = rightChildIndex
                End If
            End If
            '如果孩子都不大于父亲则完成移动
            If swapIndex = index Then Exit While
            '交换父子节点的值
            swap(index, swapIndex)
            index = swapIndex
        End While
        Return index
    End Function

    ''' <summary>
    ''' 返回一个索引是否有效
    ''' </summary>
    ''' <param name="index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function availableIndex(ByVal index As Integer) As Boolean
        Return _data.availableIndex(index)
    End Function

    ''' <summary>
    ''' 判断堆是否为空
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function empty() As Boolean
        Return _data.empty
    End Function

    ''' <summary>
    ''' 取出队列第一个数据
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function pop(ByRef value As valueType) As Integer
        ' On an empty heap, value is left untouched and npos is returned.
        If empty() Then Return npos
        value = _data(head)
        ' The last element is read before pop_back shrinks the vector, then it fills the hole at
        ' the top.
        Dim tail As valueType = _data(_data.size - 1)
        _data.pop_back()
        ' With one element, the pop leaves the heap empty, so nothing is moved to slot 0.
        If Not empty() Then
            _data(head) = tail
            down(head)
        End If
        Return head
    End Function

    ''' <summary>
    ''' 插入一个值
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function insert(ByRef value As valueType) As Integer
        ' Returns the new item's final slot. For example, inserting 9 into [7,3] appends it at
        ' slot 2, whose father is 0, and one swap lifts it to slot 0.
        _data.insert(value)
        Return up(_data.size - 1)
    End Function
    ''' <summary>
    ''' 跳转到指定索引
    ''' </summary>
    ''' <param name="index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function seek(ByRef index As Integer, ByVal newIndex As Integer) As Boolean
        index = newIndex
        Return True
    End Function
    ''' <summary>
    ''' 访问一个节点
    ''' </summary>
    ''' <param name="index"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function take(ByVal index As Integer, ByRef value As valueType) As Boolean
        Return _data.take(index, value)
    End Function
    ''' <summary>
    ''' 跳转到下一个索引
    ''' </summary>
    ''' <param name="index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function [next](ByRef index As Integer) As Boolean
        ' Returns False once index reaches size, the value end returns, although index has still
        ' been advanced.
        index += 1
        If availableIndex(index) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' 跳转到上一个索引
    ''' </summary>
    ''' <param name="index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function prev(ByRef index As Integer) As Boolean
        ' Stepping below slot 0 returns False and leaves index at -1.
        index -= 1
        If availableIndex(index) Then Return True
        Return False
    End Function

    Public Sub New()
        clear()
    End Sub

    ''' <summary>
    ''' Reuses an existing vector; the constructor relies on the Nothing branch to create it.
    ''' </summary>
    Public Sub clear()
        If _data Is Nothing Then
            _data = New vector(Of valueType)
        Else
            _data.clear()
        End If
    End Sub

    Public Function begin() As Integer
        Return head
    End Function
    Public Function [end]() As Integer
        Return _data.size
    End Function

    ''' <summary>
    ''' 更新一个节点的值
    ''' </summary>
    ''' <param name="index"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function update(ByVal index As Integer, ByRef value As valueType) As Integer
        ' If up leaves the item in place, down is tried instead. A bad index returns npos without
        ' writing anything.
        If availableIndex(index) Then
            _data(index) = value
            Dim newIndex As Integer = up(index)
            If newIndex = index Then newIndex = down(index)
            Return newIndex
        End If
        Return npos
    End Function
    ''' <summary>
    ''' 获得列表长度
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function size() As Integer
        Return _data.size
    End Function
    ''' <summary>
    ''' 克隆
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim result As New heap(Of valueType)
        ' Only the vector is cloned into the new heap; _swapInter is scratch space and is not
        ' carried over.
        result._data = DirectCast(_data.Clone, vector(Of valueType))
        Return result
    End Function
End Class
