''' <summary>
''' 红黑树实现的一种，根据键排序
''' </summary>
Public Class map(Of keyType As IComparable, valueType)
    Inherits xtree(Of keyType)

#Region "结点类"
    ''' <summary>
    ''' Tree node whose order is decided first by a cached sign of the key and then by the key's own
    ''' CompareTo.
    ''' </summary>
    Public Class node
        Inherits xtree(Of keyType).node

        Protected Friend _key As keyType
        ''' <summary>
        ''' Cached result of base.signing for _key, so comparisons can test it before calling
        ''' CompareTo on the key.
        ''' </summary>
        Protected Friend _sign As Integer
        Protected Friend _value As valueType

        ''' <summary>
        ''' 拷贝的函数
        ''' </summary>
        Public Overloads Sub copy(ByRef key As keyType, ByRef value As valueType)
            ' Key and value go through base.copy, and then the sign is recomputed from the stored
            ' key so the two stay matched.
            base.copy(Me._key, key)
            base.copy(Me._value, value)
            '重新设置符号
            Me._sign = base.signing(Me._key)
        End Sub

        ''' <summary>
        ''' 继承时的清空函数，设置新的域
        ''' </summary>
        Public Sub clear()
            ' Runs the base node's clear, then gives key and value fresh instances from
            ' base.alloc.
            MyBase.clear()
            Me._key = base.alloc(Of keyType)()
            Me._value = base.alloc(Of valueType)()
        End Sub

        ''' <summary>
        ''' 初始化的两个值
        ''' </summary>
        Public Sub New(ByRef key As keyType, ByRef value As valueType)
            '初始化
            Me.clear()
            Me.copy(key, value)
        End Sub

        ''' <summary>
        ''' 无参数初始化
        ''' </summary>
        Public Sub New()
            Me.clear()
        End Sub

        Public Sub New(ByRef that As map(Of keyType, valueType).node)
            '初始化
            Me.clear()
            ' This resolves to the overriding copy below, since a map node is also an xtree node.
            Me.copy(that)
        End Sub

        ''' <summary>
        ''' 键
        ''' </summary>
        Public Function key() As keyType
            Return Me._key
        End Function

        ''' <summary>
        ''' 值
        ''' </summary>
        Public Function value() As valueType
            Return Me._value
        End Function

        ''' <summary>
        ''' 拷贝赋值函数，确保自己的所有值通过指定的函数拷贝，才保证了正确性
        ''' </summary>
        Public Overloads Overrides Function copy(ByRef that As xtree(Of keyType).node) As Boolean
            '只复制指定的值
            Dim obj As map(Of keyType, valueType).node = Nothing
            ' This is an implicit narrowing conversion, so passing a node that is not a map node
            ' of the same type arguments throws here.
            obj = that
            Me.copy(obj._key, obj._value)
            '重新设置符号，虚函数的存在
            Me._sign = obj._sign
            Return True
        End Function

        ''' <summary>
        ''' 比较大小，外部调用的函数设置，尽量避免函数重复调用
        ''' </summary>
        Public Overloads Overrides Function compareTo(ByRef that As keyType, ByVal sign As Integer) As Integer
            ' Signs decide the order first, and keys are compared only when the signs match. For
            ' example, a sign of 1 against 2 gives -1 whatever the keys are.
            Dim cmp As Integer = Me._sign.CompareTo(sign)
            If cmp = 0 Then
                '实际传入值
                cmp = Me._key.CompareTo(that)
            End If
            '负数时当前的小
            Return cmp
        End Function

        ''' <summary>
        ''' 覆盖函数
        ''' </summary>
        Public Overloads Overrides Function compareTo(ByRef that As keyType) As Integer
            ' Computes the sign of the given key on every call.
            Return Me.compareTo(that, base.signing(that))
        End Function

        ''' <summary>
        ''' 继承的虚函数
        ''' </summary>
        Public Overloads Overrides Function compareTo(ByRef that As xtree(Of keyType).node) As Integer
            ' Uses the other node's stored key and sign, so base.signing is not called; a node of
            ' another type makes DirectCast throw.
            Return Me.compareTo(DirectCast(that, map(Of keyType, valueType).node)._key, DirectCast(that, map(Of keyType, valueType).node)._sign)
        End Function

        ''' <summary>
        ''' 克隆生成新的节点
        ''' </summary>
        Public Overrides Function Clone() As Object
            ' The copy constructor copies the key, value and sign into a new node.
            Return New map(Of keyType, valueType).node(Me)
        End Function
    End Class

#End Region

#Region "成员函数"
    ''' <summary>
    ''' 插入，map的插入和集合的插入不同，允许多键插入
    ''' </summary>
    Public Function insert(ByRef key As keyType, ByRef value As valueType) As map(Of keyType, valueType).node
        ' The key and value are wrapped in a new node and the xtree insert is called; its result
        ' is narrowed back to a map node.
        Dim obj As xtree(Of keyType).node = New map(Of keyType, valueType).node(key, value)
        Return MyBase.insert(obj)
    End Function

    ''' <summary>
    ''' 查找
    ''' </summary>
    Public Function find(ByRef key As keyType) As map(Of keyType, valueType).node
        Return MyBase.find(key)
    End Function

    ''' <summary>
    ''' 通过键和值构成新的数据，一般是 begin.key() and begin.value()
    ''' 返回迭代器
    ''' 重载函数，通过指定键索引数值
    ''' 找不到就新建，否则更新
    ''' </summary>
    Default Public Property data(ByVal key As keyType) As valueType
        Get
            Dim obj As map(Of keyType, valueType).node = Nothing
            obj = Me.find(key)
            If obj Is Nothing Then
                ' Reading a missing key inserts it with a value from base.alloc, so a lookup can
                ' grow the map.
                obj = Me.insert(key, base.alloc(Of valueType)())
            End If
            Return obj.value()
        End Get
        Set(ByVal value As valueType)
            Dim obj As map(Of keyType, valueType).node = Nothing
            obj = Me.find(key)
            If obj Is Nothing Then
                obj = Me.insert(key, value)
            Else
                ' An existing entry's value is assigned directly, unlike the insert path, which
                ' goes through base.copy.
                obj._value = value
            End If
        End Set
    End Property
#End Region

#Region "接口"
    ''' <summary>
    ''' 克隆生成新的实例
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim obj As map(Of keyType, valueType) = Nothing
        obj = New map(Of keyType, valueType)
        ' An empty source leaves the clone with no root. Otherwise the root is cloned, passed with
        ' the source root to xtree's copy, and nodeCount is copied without recounting.
        If Not Me.root Is Nothing Then
            obj.root = DirectCast(Me.root.Clone, map(Of keyType, valueType).node)
            '倾向于直接拷贝
            xtree(Of keyType).copy(obj.root, Me.root)
            obj.nodeCount = Me.nodeCount
        End If
        Return obj
    End Function
#End Region

End Class
