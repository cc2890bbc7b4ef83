''' <summary>
''' doubly ended queue
''' </summary>
Public Class deque(Of valueT)
    Implements ICloneable

#Region "区段"
    ''' <summary>
    ''' Doubly linked cell: data holds the element, last points to the previous cell and next to the
    ''' following one, and Nothing in either link marks an end of the chain.
    ''' </summary>
    Public Class node
        Public data As valueT
        Protected Friend last As node
        Protected Friend [next] As node

        ''' <summary>
        ''' Resets both links and the data to Nothing, which for a value-type valueT means its
        ''' default value.
        ''' </summary>
        Protected Friend Sub initial()
            Me.last = Nothing
            Me.next = Nothing
            Me.data = Nothing
        End Sub

        Public Sub New()
            '初始化
            Me.initial()
        End Sub

        ''' <summary>
        ''' 需要有自己的值类型的拷贝函数
        ''' </summary>
        Public Sub New(ByRef newData As valueT)
            '初始化
            Me.initial()
            ' The stored value is set through base.copy rather than plain assignment, after
            ' initial has reset the links and data.
            base.copy(Me.data, newData)
        End Sub

        ''' <summary>
        ''' 重载加减，往两边移动，超出部分不再检查，需要容错处理
        ''' </summary>
        Public Shared Operator +(ByVal left As node, ByVal right As Integer) As node
            ' Walks right steps along next; if the chain ends first, left becomes Nothing and
            ' stays Nothing. For example, the second of three nodes + 5 returns Nothing after two
            ' steps.
            Do While Not (left Is Nothing) And right > 0
                left = left.next
                right -= 1
            Loop
            '都应为负数
            Do While Not (left Is Nothing) And right < 0
                ' Only runs for a negative offset, stepping back along last. So node + (-1) is the
                ' previous node, or Nothing at the front.
                left = left.last
                right += 1
            Loop
            Return left
        End Operator

        Public Shared Operator -(ByVal left As node, ByVal right As Integer) As node
            ' Negates the offset and reuses +, so node - 2 walks two steps back through last.
            Return left + (-right)
        End Operator
    End Class

#End Region

#Region "成员"
    ''' <summary>
    ''' 强制头部函数
    ''' </summary>
    Public ReadOnly Property front() As node
        Get
            Return Me._front
        End Get
    End Property
    ''' <summary>
    ''' First node of the chain, Nothing when the deque is empty; push, insert and erase keep it and
    ''' _back both set or both Nothing.
    ''' </summary>
    Protected Friend _front As node

    ''' <summary>
    ''' 强制尾部函数
    ''' </summary>
    Public ReadOnly Property back() As node
        Get
            Return Me._back
        End Get
    End Property
    ''' <summary>
    ''' Last node of the chain; its next is always Nothing.
    ''' </summary>
    Protected Friend _back As node

    ''' <summary>
    ''' 头部数据
    ''' </summary>
    Public Property [first]() As valueT
        Get
            ' On an empty deque front is Nothing, so reading or writing first throws; callers must
            ' check empty() first.
            Return Me.front.data
        End Get
        Set(ByVal value As valueT)
            Me.front.data = value
        End Set
    End Property
    ''' <summary>
    ''' Element count, kept by push_back, push_front, insert and erase; find uses it to pick the
    ''' nearer end.
    ''' </summary>
    Protected Friend _size As Integer

    ''' <summary>
    ''' 尾部数据
    ''' </summary>
    Public Property [last]() As valueT
        Get
            ' Like first, this needs a non-empty deque.
            Return Me.back.data
        End Get
        Set(ByVal value As valueT)
            Me.back.data = value
        End Set
    End Property

#End Region

#Region "查询"
    ''' <summary>
    ''' 查找指定数量位置的数据，头部的数据为0
    ''' </summary>
    Protected Friend Function find(ByVal index As Integer) As node
        Dim it As node = Nothing
        If Not Me.availableIndex(index) Then
            '不在范围内就返回空，由开发人员自己维护下标
            Return Nothing
        End If
        ' Walks from whichever end is nearer. With size 5 and index 3, 3 > 5 \ 2, so the walk
        ' starts at _back and takes 5 - 3 - 1 = 1 step back.
        If index <= Me._size \ 2 Then
            '从前往后找
            it = Me._front
            Do While index > 0
                it = it.next
                index -= 1
            Loop
        Else
            '从后往前找
            it = Me._back
            index = Me._size - index - 1
            Do While index > 0
                it = it.last
                index -= 1
            Loop
        End If
        Return it
    End Function

    ''' <summary>
    ''' 是否存在的位置
    ''' </summary>
    Public Function availableIndex(ByVal index As Integer) As Boolean
        ' Valid indexes run from 0 to size - 1, so on an empty deque every index is rejected.
        Return index >= 0 And index < Me.size()
    End Function

    ''' <summary>
    ''' 容器大小，要调用此函数得到大小，避免外部修改
    ''' </summary>
    Public Function size() As Integer
        Return Me._size
    End Function

    ''' <summary>
    ''' 重载的下标运算符，觉得find太难看就用这个吧
    ''' </summary>
    Default Public Property at(ByVal index As Integer) As valueT
        Get
            Dim obj As node = Nothing
            obj = Me.find(index)
            ' An out-of-range index yields Nothing, which cannot be told apart from a stored
            ' default value.
            If obj Is Nothing Then
                Return Nothing
            Else
                Return obj.data
            End If
        End Get
        Set(ByVal value As valueT)
            Dim obj As node = Nothing
            obj = Me.find(index)
            ' Writing to an out-of-range index is silently ignored.
            If Not obj Is Nothing Then
                obj.data = value
            End If
        End Set
    End Property
#End Region

#Region "修改"
    ''' <summary>
    ''' 判断空
    ''' </summary>
    Public Function empty() As Boolean
        Return Me.size() = 0
    End Function

    ''' <summary>
    ''' 尾部插入
    ''' </summary>
    Public Sub push_back(ByRef newData As valueT)
        Dim obj As node = Nothing
        obj = New node(newData)
        If Not Me._back Is Nothing Then
            Me._back.next = obj
        Else
            Me._front = obj
        End If
        obj.last = Me._back
        Me._back = obj
        Me._size += 1
    End Sub

    ''' <summary>
    ''' 头部插入
    ''' </summary>
    Public Sub push_front(ByRef newData As valueT)
        Dim obj As node = Nothing
        obj = New node(newData)
        ' Mirrors push_back: on an empty deque the new node also becomes the back.
        If Not Me._front Is Nothing Then
            Me._front.last = obj
        Else
            Me._back = obj
        End If
        obj.next = Me._front
        Me._front = obj
        Me._size += 1
    End Sub

    ''' <summary>
    ''' 弹出尾部，不判空
    ''' </summary>
    Public Sub pop_back()
        ' On an empty deque back is Nothing and erase returns at once, so popping an empty deque
        ' changes nothing.
        Me.erase(Me.back)
    End Sub

    ''' <summary>
    ''' 弹出头部，不判空
    ''' </summary>
    Public Sub pop_front()
        Me.erase(Me.front)
    End Sub

    ''' <summary>
    ''' 指定位置之后的插入
    ''' </summary>
    Public Function insert(ByRef it As node, ByRef newData As valueT) As node
        Dim obj As node = Nothing
        If it Is Nothing Then
            Return Nothing
        End If
        obj = New node(it.data)
        obj.last = it
        obj.next = it.next
        '后为空则保留
        If Not obj.next Is Nothing Then
            obj.next.last = obj
        End If
        it.next = obj
        base.copy(it.data, newData)
        '是尾则改尾
        If it Is Me._back Then
            Me._back = obj
        End If
        Me._size += 1
        Return it
    End Function

    ''' <summary>
    ''' 指定数量位置之后的插入
    ''' </summary>
    Public Function insert(ByVal index As Integer, ByRef newData As valueT) As node
        ' An out-of-range index makes find return Nothing, so nothing is inserted. This means an
        ' empty deque can only grow through push_back or push_front.
        Return Me.insert(Me.find(index), newData)
    End Function

    ''' <summary>
    ''' 删除指定位置，不判空
    ''' </summary>
    Public Function [erase](ByRef it As node) As node
        ' Relinks the neighbours around it and returns the following node. Because it is ByRef,
        ' the caller's variable also moves to that node, or to Nothing after removing the back.
        Dim obj As node = Nothing
        If it Is Nothing Then
            Return Nothing
        End If
        obj = it
        '有前置就执行
        If Not it.last Is Nothing Then
            it.last.next = it.next
        End If
        '有后继就执行
        If Not it.next Is Nothing Then
            it.next.last = it.last
        End If
        '是头就改头
        If it Is Me._front Then
            Me._front = it.next
        End If
        '是尾就改尾
        If it Is Me._back Then
            Me._back = it.last
        End If
        '未到倒数第二个就向后...最后一个的后为空
        If Not it Is Nothing Then
            it = it.next
        End If
        Me._size -= 1
        '断开临时对象
        obj.last = Nothing
        obj.next = Nothing
        Return it
    End Function

    ''' <summary>
    ''' 删除指定下标的元素，不判空
    ''' </summary>
    Public Function [erase](ByVal index As Integer) As node
        Return Me.erase(Me.find(index))
    End Function

    ''' <summary>
    ''' 清空建立新结构
    ''' </summary>
    Public Sub clear()
        Dim it As node = Nothing
        it = Me._front
        Do While Not it Is Nothing
            ' Each erase advances it through its ByRef parameter, so the loop ends once the back
            ' is removed and _size has reached 0.
            Me.erase(it)
        Loop
    End Sub
#End Region

#Region "接口"
    ''' <summary>
    ''' 克隆虚函数，依然生成实例
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim obj As deque(Of valueT) = Nothing
        Dim it As node = Nothing
        obj = New deque(Of valueT)
        it = Me._front
        Do While Not it Is Nothing
            ' push_back copies each element in order into new nodes, so the clone shares no nodes
            ' with this deque.
            obj.push_back(it.data)
            it = it.next
        Loop
        Return obj
    End Function

    ''' <summary>
    ''' 构造函数，初始化
    ''' </summary>
    Public Sub New()
        '初始化
        Me.clear()
    End Sub
#End Region

#Region "补充"
    ''' <summary>
    ''' 是否包含已定义的量，减少遍历的次数
    ''' </summary>
    Public Function contains(ByRef v As IComparable) As Boolean
        Dim obj As node = Me._front
        ' A v that is Nothing or of another type gives False without walking the chain.
        If Not TypeOf v Is valueT Then
            Return False
        End If
        Do While Not obj Is Nothing
            If v.CompareTo(obj.data) = 0 Then
                Exit Do
            End If
            ' Steps one node forward using the + operator. It ends as Nothing when no element
            ' compares equal to v.
            obj += 1
        Loop
        Return Not obj Is Nothing
    End Function
#End Region

End Class
