''' <summary>
''' 数据组，通常是用来返回数据的一种方式
''' </summary>
Public Class pair(Of firstType, secondType)
    Implements IComparable
    Implements ICloneable

#Region "成员"
    Public [first] As firstType
    Public [second] As secondType
#End Region

#Region "接口"
    ''' <summary>
    ''' 完全为数据组的存在价值，转换成需要的数据类型
    ''' 提供比较，因为需要比较的可能仅仅是单一成员，先比较left在比较right
    ''' 大于返回正数，小于返回负数，等于返回0
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim that As pair(Of firstType, secondType) = Nothing
        Dim firstIns As IComparable = Nothing
        Dim secondIns As IComparable = Nothing
        ' obj must be a pair with the same type arguments, or this conversion throws.
        that = obj
        ' Both members must implement IComparable; otherwise the conversions on these lines throw.
        firstIns = first
        secondIns = second
        '可能够大于，小于，等于0，注意，在循环中数据要复位，而不是新建实例......
        If firstIns.CompareTo(that.first) = 0 Then
            Return secondIns.CompareTo(that.second)
        Else
            Return firstIns.CompareTo(that.first)
        End If
    End Function

    ''' <summary>
    ''' 克隆过程
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim obj As pair(Of firstType, secondType) = Nothing
        obj = New pair(Of firstType, secondType)
        ' The members are filled through base.copy rather than assigned.
        base.copy(obj.first, first)
        base.copy(obj.second, second)
        Return obj
    End Function

    ''' <summary>
    ''' 初始化函数
    ''' </summary>
    Public Sub New()
        '主要是初始化
        Me.first = base.alloc(Of firstType)()
        ' Both members start from base.alloc instead of Nothing.
        Me.second = base.alloc(Of secondType)()
    End Sub
#End Region

End Class

''' <summary>
''' 声明构造函数
''' </summary>
Public Module pair
    Public Function make_pair(Of firstT, secondT)(ByRef first As firstT, ByRef second As secondT) As pair(Of firstT, secondT)
        Dim data As pair(Of firstT, secondT) = Nothing
        data = New pair(Of firstT, secondT)
        ' Builds the pair the same way as Clone, copying each argument in through base.copy.
        base.copy(data.first, first)
        base.copy(data.second, second)
        Return data
    End Function
End Module
