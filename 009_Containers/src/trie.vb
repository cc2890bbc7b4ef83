' Stores values under sequences of keys in a trie where each node has a fixed array of childCount
' child slots, and the keyToIndex callback chooses the slot for each key element. The internal
' find walks one slot per element. Depending on its flags, it creates missing nodes, stops and
' returns Nothing, or returns the deepest node on the path that holds a value. hasValue marks the
' nodes that carry a value, so insert, remove and the default property set that flag and copy
' values in and out. clear, Clone and delsubtree rebuild or drop whole subtrees recursively.
Imports System

''' <summary>
''' trie实现树
''' 用于空值作为判定条件
''' </summary>
''' <typeparam name="keyT"></typeparam>
''' <typeparam name="valueT"></typeparam>
''' <remarks></remarks>
Public Class trie(Of keyT As IConvertible, valueT)
    Implements ICloneable
    Public Class node
        ''' <summary>
        ''' Depth of the node, counted in key elements from the root; the root keeps 0.
        ''' </summary>
        Friend _length As Integer
        Public hasValue As Boolean
        Public value As valueT
        Friend child() As node
        Public Function length() As Integer
            Return _length
        End Function
        ''' <summary>
        ''' Allocates indexCount empty child slots (ReDim takes the upper bound, hence the minus
        ''' one) and a default value, with hasValue left False.
        ''' </summary>
        Public Sub New(ByVal indexCount As Integer)
            hasValue = False
            ReDim child(indexCount - 1)
            value = common.alloc(Of valueT)()
        End Sub
    End Class

    '回调函数
    Public Delegate Sub DfindFrontAction(ByRef n As node)


    '回调函数
    Public Delegate Function DkeyToIndex(ByRef k As keyT) As UInteger
    '孩子节点的数量
    Friend childCount As Integer
    Friend keyToIndex As DkeyToIndex
    Friend root As node

    ''' <summary>
    ''' 构造一个trie
    ''' </summary>
    ''' <param name="indexCount"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal indexCount As Integer, ByRef keyToIndexFunction As DkeyToIndex)
        ' childCount must be set before clear, which sizes the new root's child array from it.
        childCount = indexCount
        keyToIndex = keyToIndexFunction
        clear()
    End Sub

    ''' <summary>
    ''' 查找
    ''' </summary>
    ''' <param name="k"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public Property data(ByVal k() As keyT) As valueT
        Get
            ' Reading creates any missing nodes along the path, so the result is never Nothing,
            ' but it does not set hasValue.
            Return find(k, True, False).value
        End Get
        Set(ByVal value As valueT)
            Dim n As node
            n = find(k, True, False)
            n.hasValue = True
            common.copy(Of valueT)(n.value, value)
        End Set
    End Property

    ''' <summary>
    ''' Longest-prefix lookup: returns the deepest valued node on k's path, calling findfrontAction
    ''' on each valued node it passes, or Nothing when none is valued.
    ''' </summary>
    Public Function findfront(ByRef k() As keyT, Optional ByRef findfrontAction As DfindFrontAction = Nothing) As node
        Return find(k, False, True, findfrontAction)
    End Function

    ''' <summary>
    ''' Exact lookup without inserting: returns Nothing once the path breaks, and returns the node
    ''' even when its hasValue is False.
    ''' </summary>
    Public Function find(ByRef k() As keyT) As node
        Return find(k, False, False)
    End Function

    ''' <summary>
    ''' autoInsert 是否自动添加到
    ''' findFront 寻找是否存在前序节点 存在的话返回前序节点
    ''' </summary>
    ''' <param name="k"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function find(ByRef k() As keyT, ByVal autoInsert As Boolean, ByVal findfront As Boolean, Optional ByRef findfrontAction As DfindFrontAction = Nothing) As node
        Dim i As Integer
        Dim index As Integer
        '寻找的节点
        Dim lastValued As node = Nothing
        Dim iterator As node
        iterator = root
        For i = 0 To k.Length - 1
            If iterator Is Nothing Then Exit For
            ' keyToIndex must return a value below childCount, or the child array index is out of
            ' range.
            index = CInt(keyToIndex(k(i)))
            If iterator.child(index) Is Nothing Then
                If autoInsert Then
                    iterator.child(index) = New node(childCount)
                    ' Records the depth: the node for the element at position i sits i+1 levels
                    ' below the root.
                    iterator.child(index)._length = i + 1
                ElseIf findfront Then
                    Exit For
                End If
            End If
            iterator = iterator.child(index)
            '如果有有效的值
            If iterator IsNot Nothing AndAlso iterator.hasValue Then
                lastValued = iterator
                If findfrontAction IsNot Nothing Then
                    findfrontAction.Invoke(lastValued)
                End If
            End If
        Next i
        ' Example: with values stored at a and abc, a prefix search for abcd records a, then abc,
        ' stops at the missing d and returns the abc node after two callbacks.
        If findfront Then Return lastValued
        ' An empty k returns the root itself.
        Return iterator
    End Function

    ''' <summary>
    ''' 插入一个字符串,查找表示插入
    ''' </summary>
    ''' <param name="k"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function insert(ByRef k() As keyT) As node
        Dim n As node
        n = find(k, True, False)
        ' Clears the flag even on a node that already had a value, and leaves the stored value in
        ' place.
        n.hasValue = False
        Return n
    End Function

    ''' <summary>
    ''' 插入一个字符串,插入时分配访问值
    ''' </summary>
    ''' <param name="k"></param>
    ''' <param name="v"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function insert(ByRef k() As keyT, ByRef v As valueT) As node
        Dim n As node = Nothing
        n = insert(k)
        n.hasValue = True
        common.copy(Of valueT)(n.value, v)
        Return n
    End Function

    Public Function remove(ByRef k() As keyT) As Boolean
        Dim n As node
        n = find(k, False, False)
        If n Is Nothing Then Return False
        ' Only the flag and the value are cleared; the path nodes stay in the tree.
        n.hasValue = False
        n.value = Nothing
        Return True
    End Function

    ''' <summary>
    ''' 复制节点
    ''' </summary>
    ''' <param name="dest"></param>
    ''' <param name="source"></param>
    ''' <remarks></remarks>
    Friend Sub copyNode(ByRef dest As node, ByRef source As node)
        Dim i As Integer
        ' Copies the node through common.copy, then recurses into each child slot the source has
        ' filled.
        If source Is Nothing Then Return
        common.copy(Of node)(dest, source)
        '检查孩子节点
        For i = 0 To childCount - 1
            If source.child(i) Is Nothing Then Continue For
            copyNode(dest.child(i), source.child(i))
        Next i
    End Sub

    ''' <summary>
    ''' 克隆对象
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' The new trie uses the same keyToIndex delegate and child count. Its constructor gives it
        ' its own empty root before the copy.
        Dim result As New trie(Of keyT, valueT)(childCount, keyToIndex)
        copyNode(result.root, root)
        Return result
    End Function

    ''' <summary>
    ''' 删除一个节点的所有子节点
    ''' </summary>
    ''' <param name="r"></param>
    ''' <remarks></remarks>
    Public Sub delsubtree(ByRef r As node)
        Dim i As Integer
        If r IsNot Nothing Then
            For i = 0 To childCount - 1
                ' Children are cleared before the node itself. The ByRef parameter lets the final
                ' assignment set the caller's slot to Nothing.
                delsubtree(r.child(i))
                r.child(i) = Nothing
            Next i
            r.value = Nothing
        End If
        r = Nothing
    End Sub
    Public Sub clear()
        ' Drops the old tree, then allocates a root with childCount empty slots.
        delsubtree(root)
        root = New node(childCount)
    End Sub
End Class
