''' <summary>
''' 小顶堆，大顶堆要重新建立compare函数
''' </summary>
Partial Public Class heap(Of valueType As IComparable)
    Implements ICloneable

#Region "需要使用的常数"
    ''' <summary>
    ''' head is the root index and the success result of pop; npos is the failure result.
    ''' </summary>
    Public Const head As Integer = 0
    Public Const npos As Integer = -1
    Public Const dataSegSize As Integer = 1024
#End Region

#Region "域"
    ''' <summary>
    ''' Array layout: the children of slot i are 2i+1 and 2i+2.
    ''' </summary>
    Protected Friend _data As vector(Of valueType)      '存放缓冲区
    Protected Friend _swapInter As valueType
#End Region

#Region "内部函数"
    ''' <summary>
    ''' 父节点序号
    ''' </summary>
    Protected Friend Shared Function father(ByVal index As Integer) As Integer
        ' father(5) = father(6) = 2. father(0) is -1, because the shift keeps the sign, and -1
        ' fails availableIndex.
        Return (index - 1) >> 1
    End Function

    ''' <summary>
    ''' 左节点序号
    ''' </summary>
    Protected Friend Shared Function leftChild(ByVal index As Integer) As Integer
        ' leftChild(2) = 5, rightChild(2) = 6.
        Return (index << 1) + 1
    End Function

    ''' <summary>
    ''' 右节点序号
    ''' </summary>
    Protected Friend Shared Function rightChild(ByVal index As Integer) As Integer
        Return leftChild(index) + 1
    End Function

    ''' <summary>
    ''' 引用类型，特殊处理swap
    ''' </summary>
    Protected Friend Function swap(ByRef first As valueType, ByRef second As valueType) As Boolean
        ' If either value is Nothing, nothing is exchanged and False is returned.
        If first Is Nothing Or second Is Nothing Then
            Return False
        End If
        Me._swapInter = first
        first = second
        second = Me._swapInter
        Return True
    End Function

    ''' <summary>
    ''' 交换两个地址的数据
    ''' </summary>
    Protected Friend Function swap(ByVal first As Integer, ByVal second As Integer) As Boolean
        If availableIndex(first) And availableIndex(second) Then
            ' _data(i) is a default property, so VB passes a copy ByRef and writes the swapped
            ' values back through the setter after the call.
            Return swap(Me._data(first), Me._data(second))
        Else
            '越界
            Return False
        End If
    End Function

    ''' <summary>
    ''' Moves the element toward the root while it is strictly smaller than its parent. Returns the
    ''' slot where it ends, or npos for an invalid index. An equal parent stops the move.
    ''' </summary>
    Protected Friend Function up(ByVal index As Integer) As Integer
        If Not availableIndex(index) Then Return npos
        Dim fatherIndex As Integer = npos
        While True
            fatherIndex = father(index)
            If Not availableIndex(fatherIndex) Then
                Exit While
            End If
            '如果孩子大于等于父亲则完成移动
            If Me._data(index).CompareTo(Me._data(fatherIndex)) >= 0 Then
                Exit While
            End If
            swap(index, fatherIndex)
            index = fatherIndex
        End While
        Return index
    End Function

    ''' <summary>
    ''' Sinks the element below any smaller child and returns its final slot, or npos for an invalid
    ''' index. On a tie the left child is chosen.
    ''' </summary>
    Protected Friend Function down(ByVal index As Integer) As Integer
        If Not availableIndex(index) Then Return npos
        Dim swapIndex As Integer
        Dim leftChildIndex As Integer
        Dim rightChildIndex As Integer
        While True
            swapIndex = index
            leftChildIndex = leftChild(index)
            rightChildIndex = rightChild(index)
            If availableIndex(leftChildIndex) AndAlso _
               Me._data(leftChildIndex).CompareTo(Me._data(swapIndex)) < 0 Then
                swapIndex = leftChildIndex
            End If
            If availableIndex(rightChildIndex) AndAlso _
               Me._data(rightChildIndex).CompareTo(Me._data(swapIndex)) < 0 Then
                swapIndex = rightChildIndex
            End If
            '如果孩子都不小于父亲则完成移动
            If swapIndex = index Then Exit While
            swap(index, swapIndex)
            index = swapIndex
        End While
        Return index
    End Function
#End Region

#Region "公用函数"
    ''' <summary>
    ''' 查询容器是否可用
    ''' </summary>
    Public Function availableIndex(ByVal index As Integer) As Boolean
        Return Me._data.availableIndex(index)
    End Function

    ''' <summary>
    ''' 判空
    ''' </summary>
    Public Function empty() As Boolean
        Return Me._data.empty()
    End Function

    ''' <summary>
    ''' 弹出最上面的，保证小的在上面
    ''' </summary>
    Public Function pop(ByRef value As valueType) As Integer
        Dim tail As valueType = Nothing
        If Me.empty() Then
            Return npos
        End If
        value = Me._data(head)
        ' The last element refills the root and is then sifted down.
        tail = Me._data(Me._data.size() - 1)
        ' Removing first means a one-element heap ends empty and nothing is written back to slot
        ' 0.
        Me._data.pop_back() '在这执行会保持向量有删除的部分，避免后续节点空缺的情况
        '规定size >= 0
        If Not Me.empty() Then
            Me._data(head) = tail
            down(head)
        End If
        Return head
    End Function

    ''' <summary>
    ''' 往后插入，根据具体的compare构造函数决定顺序，返回插入位置
    ''' </summary>
    Public Function insert(ByRef value As valueType) As Integer
        '结构大小增加，必须向上抛
        '应施放的逻辑是指尾在end()中，到向量确定大小时，必定要插入一个新的单元，返回位置
        'end()是虚位置
        Me._data.insert(value)
        ' Appended at the last slot, then moved up; the result is its final index.
        Return up(Me._data.size() - 1)
    End Function

    ''' <summary>
    ''' 定位
    ''' </summary>
    Public Function seek(ByRef index As Integer, ByVal newIndex As Integer) As Boolean
        ' Only assigns; there is no range check and the result is always True.
        index = newIndex
        Return True
    End Function

    ''' <summary>
    ''' 只读，取值
    ''' </summary>
    Public Function take(ByVal index As Integer, ByRef value As valueType) As Boolean
        Return Me._data.take(index, value)
    End Function

    ''' <summary>
    ''' 遍历的下一个
    ''' </summary>
    Public Function [next](ByRef index As Integer) As Boolean
        ' index advances even on failure: with size 3, index 2 becomes 3 and the result is False.
        index += 1
        If availableIndex(index) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' 遍历的上一个
    ''' </summary>
    Public Function prev(ByRef index As Integer) As Boolean
        ' From 0 this moves to -1 and returns False.
        index -= 1
        If availableIndex(index) Then
            Return True
        End If
        Return False
    End Function
#End Region

#Region "补充"
    ''' <summary>
    ''' 无参数构造函数
    ''' </summary>
    Public Sub New()
        '类似于deque，初始化
        Me.clear()
    End Sub

    ''' <summary>
    ''' 清空堆
    ''' </summary>
    Public Sub clear()
        ' The first call, from the constructor, creates the vector, so _data is never Nothing
        ' afterwards.
        If Me._data Is Nothing Then
            Me._data = New vector(Of valueType)
        Else
            Me._data.clear()
        End If
    End Sub

    ''' <summary>
    ''' 头位置
    ''' </summary>
    Public Function begin() As Integer
        Return head
    End Function

    ''' <summary>
    ''' 尾位置之后
    ''' </summary>
    Public Function [end]() As Integer
        ' One past the last slot; valid indexes are begin() to end() - 1.
        Return Me._data.size()
    End Function

    ''' <summary>
    ''' 通过指定下标更新，逻辑简化为重新插入
    ''' </summary>
    Public Function update(ByVal index As Integer, ByRef value As valueType) As Integer
        Dim newIndex As Integer
        If availableIndex(index) Then
            Me._data(index) = value
            ' A changed value moves either up or down. Down is tried only if up left it in place.
            ' The result is the final index, or npos for a bad index.
            newIndex = up(index)
            If newIndex = index Then
                newIndex = down(index)
            End If
            Return newIndex
        End If
        Return npos
    End Function

    ''' <summary>
    ''' 个数
    ''' </summary>
    Public Function size() As Integer
        Return Me._data.size()
    End Function

    ''' <summary>
    ''' 克隆
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim obj As heap(Of valueType) = Nothing
        obj = New heap(Of valueType)
        '必须克隆为向量，有聚集效应
        obj._data = Me._data.Clone()
        Return obj
    End Function
#End Region

End Class
