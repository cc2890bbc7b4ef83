''' <summary>
''' 先进先出到队列
''' </summary>
Public Class queue(Of valueT)
    Implements ICloneable

#Region "域"
    ''' <summary>
    ''' Backing deque: push adds at its back and pop removes from its front, which gives first-in,
    ''' first-out order.
    ''' </summary>
    Public data As deque(Of valueT)
#End Region

#Region "外部调用函数"
    ''' <summary>
    ''' 清空队列
    ''' </summary>
    Public Sub clear()
        If Me.data Is Nothing Then
            Me.data = New deque(Of valueT)
        Else
            Me.data.clear()
        End If

    End Sub

    ''' <summary>
    ''' 为空
    ''' </summary>
    Public Function empty() As Boolean
        Return Me.data.empty()
    End Function

    ''' <summary>
    ''' 容器大小
    ''' </summary>
    Public Function size() As Integer
        Return Me.data.size()
    End Function

    ''' <summary>
    ''' 队头
    ''' </summary>
    Public Function front() As valueT
        ' Reads through the deque indexer, so an empty queue returns Nothing instead of throwing.
        Return Me.data.at(index:=0)
    End Function

    ''' <summary>
    ''' 队尾
    ''' </summary>
    Public Function back() As valueT
        ' On an empty queue the index is -1, which the indexer rejects, so the result is Nothing.
        Return Me.data.at(index:=Me.data.size() - 1)
    End Function

    ''' <summary>
    ''' 存入队列
    ''' </summary>
    Public Sub push(ByRef dataNew As valueT)
        Me.data.push_back(dataNew)
    End Sub

    ''' <summary>
    ''' 弹出数据
    ''' </summary>
    Public Sub pop()
        ' On an empty queue this reaches erase with Nothing and does nothing.
        Me.data.pop_front()
    End Sub

#End Region

#Region "克隆部分"
    ''' <summary>
    ''' 克隆新的队列
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim obj As queue(Of valueT) = Nothing
        obj = New queue(Of valueT)
        ' The new queue's deque is replaced through base.copy.
        base.copy(obj.data, Me.data)
        Return obj
    End Function
#End Region

#Region "构造"
    ''' <summary>
    ''' 初始化函数
    ''' </summary>
    Public Sub New()
        ' data starts as Nothing, so clear creates the deque here.
        Me.clear()
    End Sub
#End Region

End Class
