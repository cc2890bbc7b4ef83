Imports System
Imports System.Collections.Generic


''' <summary>
''' 使用双端队列实现的队列，支持复制构造
''' </summary>
''' <typeparam name="valueT"></typeparam>
''' <remarks></remarks>
Public Class queue(Of valueT)
    Implements ICloneable
    ''' <summary>
    ''' The front of the queue is deque index 0 and the back is the last index.
    ''' </summary>
    Public data As deque(Of valueT)

    ''' <summary>
    ''' 清理
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub clear()
        If data Is Nothing Then
            data = New deque(Of valueT)
        Else
            data.clear()
        End If
    End Sub

    ''' <summary>
    ''' 判断queue是否为空
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function empty() As Boolean
        Return data.empty
    End Function

    ''' <summary>
    ''' 返回size对象的大小
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function size() As Integer
        Return data.size
    End Function

    ''' <summary>
    ''' 返回第一个元素的引用
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function front() As valueT
        ' No empty check is made here, so call empty first.
        Return data(0)
    End Function

    ''' <summary>
    ''' 返回最后一个元素的引用
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function back() As valueT
        Return data(data.size - 1)
    End Function


    ''' <summary>
    ''' 添加一个元素到queue尾部
    ''' </summary>
    ''' <param name="dataNew"></param>
    ''' <remarks></remarks>
    Public Sub push(ByRef dataNew As valueT)
        data.push_back(dataNew)
    End Sub

    ''' <summary>
    ''' 从queue头部移走一个元素
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub pop()
        ' Removes from the front, so values leave in push order.
        data.pop_front()
    End Sub

    ''' <summary>
    ''' 克隆
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim result As New queue(Of valueT)
        ' Replaces the deque that the new queue's constructor created.
        common.copy(Of deque(Of valueT))(result.data, data)
        Return result
    End Function
    Public Sub New()
        ' Creates the deque, so data is not Nothing after construction.
        clear()
    End Sub
End Class
