' Keeps a sorted collection of keys in an xtree, using a node type that holds a key and a sign
' from common.signing. As in map, nodes compare by sign first and by key only on a tie. insert and
' find cast the base results back to node, and the default property reads the key at a position.
' Clone builds a new set around a cloned root.
Imports System

''' <summary>
''' 平衡二叉树实现的集合,所有的数据都是按照keyType排序
''' </summary>
''' <typeparam name="keyType"></typeparam>
''' <remarks></remarks>
Public Class [set](Of keyType As IComparable)
    Inherits xtree(Of keyType)

    ''' <summary>
    ''' 树节点的定义
    ''' </summary>
    ''' <remarks></remarks>
    Public Class node
        Inherits xtree(Of keyType).TreeNode
        '用于collection节点排序的标记
        Friend _sign As Integer
        '数据值
        Friend _key As keyType

        Public Sub New()
            clear()
        End Sub
        ''' <summary>
        ''' Signs the copied key at construction, so lookups through compareTo(key) can match it.
        ''' </summary>
        Public Sub New(ByRef key As keyType)
            clear()
            common.copy(Of keyType)(_key, key)
            _sign = common.signing(_key)
        End Sub
        Public Sub New(ByRef other As node)
            clear()
            copy(other)
        End Sub

        Public Function key() As keyType
            Return _key
        End Function

        Public Overrides Function compareTo(ByRef that As keyType) As Integer
            Return Me.compareTo(that, common.signing(that))
        End Function

        ''' <summary>
        ''' A node with a smaller sign sorts first whatever its key; equal signs fall through to the
        ''' key comparison.
        ''' </summary>
        Public Overrides Function compareTo(ByRef that As keyType, ByVal sign As Integer) As Integer
            Dim signCompare As Integer
            signCompare = _sign.CompareTo(sign)
            If 0 = signCompare Then signCompare = _key.CompareTo(that)
            Return signCompare
        End Function

        Public Overrides Function compareTo(ByRef that As xtree(Of keyType).TreeNode) As Integer
            Return Me.compareTo(DirectCast(that, node)._key, DirectCast(that, node)._sign)
        End Function

        ''' <summary>
        ''' Builds a node from the key alone, which recomputes its sign through the key constructor.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Return New node(_key)
        End Function

        ''' <summary>
        ''' Copies the key and the sign unchanged from the other node.
        ''' </summary>
        Public Overrides Function copy(ByRef that As xtree(Of keyType).TreeNode) As Boolean
            common.copy(Of keyType)(_key, DirectCast(that, node)._key)
            common.copy(Of Integer)(_sign, DirectCast(that, node)._sign)
        End Function
    End Class

    ''' <summary>
    ''' 插入节点
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function insert(ByRef key As keyType) As node
        Dim baseNode As xtree(Of keyType).TreeNode = New node(key)
        Return DirectCast(MyBase.insert(baseNode), node)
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
    ''' Passes root and index to TreeNode.next and returns the key of the node left in n. The setter
    ''' ignores writes, so keys cannot be changed in place.
    ''' </summary>
    Default Public Property data(ByVal index As Integer) As keyType
        Get
            Dim n As xtree(Of keyType).TreeNode = Nothing
            n = root
            xtree(Of keyType).TreeNode.next(n, index)
            Return DirectCast(n, node)._key
        End Get

        Set(ByVal value As keyType)
            '集合的数据不能被修改
        End Set
    End Property

    ''' <summary>
    ''' Same scheme as map.Clone: a cloned root, the base copy from the source root and the node
    ''' count carried over. An empty set clones to an empty one.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim result As [set](Of keyType) = Nothing
        result = New [set](Of keyType)
        If root IsNot Nothing Then
            result.root = DirectCast(root.Clone, [set](Of keyType).node)
            copy(result.root, root)
            result.nodeCount = nodeCount
        End If
        Return result
    End Function

End Class
