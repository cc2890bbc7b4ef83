''' <summary>
''' 对于pair所有数据都是按照firstType排序
''' </summary>
''' <typeparam name="firstType"></typeparam>
''' <typeparam name="secondType"></typeparam>
''' <remarks></remarks>
Public Class pair(Of firstType, secondType)
    Implements IComparable
    Implements ICloneable
    Public first As firstType
    Public second As secondType
    Public Sub New()
        first = common.alloc(Of firstType)()
        second = common.alloc(Of secondType)()
    End Sub

    ''' <summary>
    ''' Orders by first and, only when the firsts compare equal, by second. Both fields must
    ''' implement IComparable and obj must be a pair of the same types, or DirectCast throws
    ''' InvalidCastException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim that As pair(Of firstType, secondType)
        Dim thisFirst As System.IComparable
        Dim thisSecond As System.IComparable
        that = DirectCast(obj, pair(Of firstType, secondType))
        thisFirst = DirectCast(Me.first, System.IComparable)
        thisSecond = DirectCast(Me.second, System.IComparable)
        If 0 <> thisFirst.CompareTo(that.first) Then Return thisFirst.CompareTo(that.first)
        Return thisSecond.CompareTo(that.second)
    End Function

    ''' <summary>
    ''' Copies both fields through common.copy into a new pair whose fields start from common.alloc
    ''' defaults.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim result As New pair(Of firstType, secondType)
        common.copy(Of firstType)(result.first, Me.first)
        common.copy(Of secondType)(result.second, Me.second)
        Return result
    End Function
End Class
