' Associates keys with values in an xtree, holding each entry in a node that carries its key, its
' value and a sign computed from the key by common.signing. Nodes order by sign first and fall
' back to the key's CompareTo only when signs match, so that is the order the tree keeps. insert
' and find wrap the base versions and cast their results back to node, and the default property
' reads and writes through them. Clone rebuilds a map around a cloned root.
Imports System

''' <summary>
''' 所有的数据在树中是按照keyType排序的，插入顺序无关
''' </summary>
''' <typeparam name="keyType"></typeparam>
''' <typeparam name="valueType"></typeparam>
''' <remarks></remarks>
Public Class map(Of keyType As IComparable, valueType)
    Inherits xtree(Of keyType)

    ''' <summary>
    ''' 树节点的定义
    ''' </summary>
    ''' <remarks></remarks>
    Public Class node
        Inherits xtree(Of keyType).TreeNode
        '键值
        Friend _key As keyType
        '用于collection节点排序的标记
        Friend _sign As Integer
        '数据值
        Friend _value As valueType

        ''' <summary>
        ''' Recomputes _sign from the copied key, so the sign follows the new key.
        ''' </summary>
        Public Overloads Sub copy(ByRef key As keyType, ByRef value As valueType)
            common.copy(Of keyType)(_key, key)
            common.copy(Of valueType)(_value, value)
            _sign = common.signing(_key)
        End Sub

        ''' <summary>
        ''' Resets the base state and gives key and value fresh defaults from common.alloc. Each
        ''' constructor calls it first, so no field is left unset.
        ''' </summary>
        Public Overloads Sub clear()
            MyBase.clear()
            _key = common.alloc(Of keyType)()
            _value = common.alloc(Of valueType)()
        End Sub

        Public Sub New(ByRef key As keyType, ByRef value As valueType)
            clear()
            copy(key, value)
        End Sub

        Public Sub New()
            clear()
        End Sub

        ''' <summary>
        ''' Copy constructor through the overriding copy, which takes the other node's sign as it is
        ''' instead of recomputing it.
        ''' </summary>
        Public Sub New(ByRef that As node)
            clear()
            copy(that)
        End Sub

        Public Function key() As keyType
            Return _key
        End Function
        Public Function value() As valueType
            Return _value
        End Function

        Public Overrides Function copy(ByRef that As xtree(Of keyType).TreeNode) As Boolean
            Dim nodeTemp As node
            nodeTemp = DirectCast(that, node)
            copy(nodeTemp._key, nodeTemp._value)
            _sign = nodeTemp._sign
            Return True
        End Function
        ''' <summary>
        ''' 节点和key的比较
        ''' </summary>
        ''' <param name="that"></param>
        ''' <param name="sign"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function compareTo(ByRef that As keyType, ByVal sign As Integer) As Integer
            ' Sign decides first and the key only breaks ties, so a node with sign 3 sorts before
            ' one with sign 5 whatever their keys.
            Dim signCompare As Integer
            signCompare = _sign.CompareTo(sign)
            If 0 = signCompare Then signCompare = _key.CompareTo(that)
            Return signCompare
        End Function

        ''' <summary>
        ''' Signs the probe key the same way nodes sign their own keys, so a lookup compares like
        ''' with like.
        ''' </summary>
        Public Overrides Function compareTo(ByRef that As keyType) As Integer
            Return compareTo(that, common.signing(that))
        End Function
        ''' <summary>
        ''' 节点和节点的比较
        ''' </summary>
        ''' <param name="that"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function compareTo(ByRef that As xtree(Of keyType).TreeNode) As Integer
            Return Me.compareTo(DirectCast(that, node)._key, DirectCast(that, node)._sign)
        End Function

        Public Overrides Function Clone() As Object
            Return New node(Me)
        End Function
    End Class

    ''' <summary>
    ''' 插入节点，效率相对低下
    ''' </summary>
    ''' <param name="key"></param>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Overloads Function insert(ByRef key As keyType, ByRef value As valueType) As node
        ' The base insert returns a TreeNode, which is cast back to node here.
        Dim baseNode As xtree(Of keyType).TreeNode = New node(key, value)
        Return DirectCast(insert(baseNode), node)
    End Function

    ''' <summary>
    ''' 查找
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function find(ByRef key As keyType) As node
        Return DirectCast(MyBase.find(key), node)
    End Function

    ''' <summary>
    ''' Reading a missing key inserts it with a default value from common.alloc, so a read can grow
    ''' the map.
    ''' </summary>
    Default Public Property data(ByVal key As keyType) As valueType
        Get
            Dim n As node = Nothing
            n = find(key)
            If n Is Nothing Then
                n = insert(key, common.alloc(Of valueType)())
            End If
            Return n.value
        End Get

        Set(ByVal value As valueType)
            Dim n As node = Nothing
            n = find(key)
            If n Is Nothing Then
                n = insert(key, value)
            Else
                ' An existing node keeps its key and sign; only its value is replaced.
                n._value = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' 克隆
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Clone() As Object
        ' An empty source gives an empty map. Otherwise, the cloned root and the source root are
        ' passed to the base copy, and the node count is carried over.
        Dim result As map(Of keyType, valueType) = Nothing
        result = New map(Of keyType, valueType)
        If root IsNot Nothing Then
            result.root = DirectCast(root.Clone, map(Of keyType, valueType).node)
            copy(result.root, root)
            result.nodeCount = nodeCount
        End If
        Return result
    End Function
End Class
