''' <summary>
''' ├container.set<keyT>﹕集合。<para></para>
'''	 | ├集合。
'''	 | └associate/關聯。
''' </summary>
Public Class [set](Of keyType As IComparable)

    Inherits xtree(Of keyType)

    Public Shadows Class node

        Inherits xtree(Of keyType).node

        ''' <summary>
        ''' The order groups keys by _sign first, then by the key's own CompareTo.
        ''' </summary>
        Protected Friend _sign As Integer
        Protected Friend _key As keyType

        ''' <summary>
        ''' Nothing-Value Node
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            clear()
        End Sub

        ''' <param name="key"></param>
        ''' <remarks></remarks>
        Public Sub New(ByRef key As keyType)
            Call clear()
            base.copy(_key, key)
            _sign = signing(_key)
        End Sub

        ''' <param name="other"></param>
        Public Sub New(ByRef other As node)
            Call clear()
            copy(other)
        End Sub

        Public Function key() As keyType
            Return _key
        End Function

        ''' <param name="that"></param>
        ''' <returns>0:equal / 1:great / -1:little</returns>
        ''' <remarks></remarks>
        Public Overloads Overrides Function compareTo(ByRef that As keyType) As Integer
            Return compareTo(that, signing(that))
        End Function

        ''' <param name="that"></param>
        ''' <returns>0:equal / 1:great / -1:little</returns>
        ''' <remarks></remarks>
        Public Overloads Overrides Function compareTo(ByRef that As keyType, ByVal sign As Integer) As Integer
            Dim ret As Integer
            ' The key's CompareTo is consulted only when both signs are equal.
            ret = _sign.CompareTo(sign)
            If ret = 0 Then ret = _key.CompareTo(that)

            Return ret
        End Function

        ''' <param name="that"></param>
        ''' <returns>0:equal / 1:great / -1:little</returns>
        ''' <remarks></remarks>
        Public Overloads Overrides Function compareTo(ByRef that As xtree(Of keyType).node) As Integer
            ' that must be a set(Of keyType).node. CType throws InvalidCastException for any other
            ' node type.
            Return compareTo(CType(that, node)._key, CType(that, node)._sign)
        End Function

        Public Overloads Overrides Function Clone() As Object
            ' The clone carries only the key, and the constructor recomputes _sign. Child and
            ' father links start empty.
            Return New node(_key)
        End Function

        ''' <summary>
        ''' Copies key and sign but no links, so a node updated in place keeps its position in the
        ''' tree.
        ''' </summary>
        Public Overloads Overrides Function copy(ByRef that As xtree(Of keyType).node) As Boolean
            base.copy(_key, CType(that, node)._key)
            base.copy(_sign, CType(that, node)._sign)
        End Function
    End Class


    ''' <summary>
    ''' 插入 key﹐傳回樹中對應的節點。
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function insert(ByRef key As keyType) As [set](Of keyType).node
        ' If the key is already present, the existing node is returned and the count is unchanged.
        Return CType(insert(New [set](Of keyType).node(key)), node)
    End Function

    ''' <summary>
    ''' 搜索 key 所在的節點﹐找不到時返回 Nothing。
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function find(ByRef key As keyType) As [set](Of keyType).node
        Return CType(MyBase.find(key), node)
    End Function

    ''' <param name="index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public Overloads ReadOnly Property data(ByVal index As Integer) As keyType
        Get
            ' Walks index steps from begin(), so cost grows with index. An index past either end,
            ' or an empty set, leaves Nothing, and reading _key then throws
            ' NullReferenceException.
            Dim iterator As xtree(Of keyType).node = Nothing
            iterator = begin()
            xtree(Of keyType).node.[next](iterator, index)
            Return CType(iterator, [set](Of keyType).node)._key
        End Get
    End Property

    Public Overloads Overrides Function Clone() As Object
        Dim instance As [set](Of keyType)

        instance = New [set](Of keyType)
        ' An empty source yields an empty set whose count is already 0 from the constructor.
        If Not root Is Nothing Then
            instance.root = CType(root.Clone, node)
            copy(instance.root, root)
            instance.nodeCount = nodeCount
        End If

        Return instance
    End Function
End Class

''' <summary>
''' ├container.trie<keyT, valueT>﹕字典樹。<para></para>
'''	 |  是一種 keyT 為序列的 M 路樹﹐其中每個節點的所有 child 都有相同的前綴﹐該前
'''	 |  綴為該節點的對關鍵詞。<para></para>
'''	 | ├搜索的複雜度只與關鍵詞的長度有關。<para></para>
'''	 | └以 M 路樹保存數據以使節點之間具有一定的聯繫﹐便與應用。
''' </summary>
''' <remarks></remarks>
Public Class trie(Of keyT As IConvertible, valueT)

    Implements ICloneable  ' 實現 Clone 執行⁞複製源樹。

	''' <summary>
	''' Every node allocates exactly childCount child slots, so keyToIndex must return values below
	''' childCount.
	''' </summary>
	Protected Friend childCount As Integer
    Protected Friend keyToIndex As DkeyToIndex
    Protected Friend root As node

    ''' <summary>
    ''' 索引節點。<para></para>
    '''	├保存有指向子節點的引用。
    '''	└子節點的前綴由本節點的前綴再加上子節點所代表的關鍵詞碎片構成。
    ''' </summary>
    ''' <remarks>
    ''' 調用者需要先判斷節點的 hasValue 以確定其值是否有效。
    ''' </remarks>
    Public Class node
        ''' <summary>
        ''' 該節點所代表的前綴長度。
        ''' </summary>
        Protected friend _length As Integer

        ''' <summary>
        ''' 該節點是否存有 value。
        ''' </summary>
        ''' <remarks></remarks>
        Public hasValue As Boolean
        ''' <summary>
        ''' value is filled by alloc even when hasValue is False. Only hasValue says whether it is
        ''' meaningful.
        ''' </summary>
        Public value As valueT

        ''' <summary>
        ''' 子節點陣列﹐以 keyToIndex 的結果為索引。
        ''' </summary>
		protected friend child() As node

		''' <summary>
		''' 節點所代表的前綴長度。
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function length() As Integer
			Return _length
		End Function

        ''' <summary>
        ''' 每个节点的 child 数量相同。
        ''' </summary>
        ''' <param name="indexCount">创建节点时同时 allocate 所有的 branch</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal indexCount As Integer)
            hasValue = False
            ReDim child(indexCount - 1)

            ' 分配 Value 的内存
            value = alloc(Of valueT)()
        End Sub
    End Class

    ''' <summary>
    ''' 搜索途中遇到有值的节点时调用﹐节点以 ByRef 传入。
    ''' </summary>
    ''' <param name="n"></param>
    ''' <remarks></remarks>
    Public Delegate Sub DfindFrontAction(ByRef n As node)

    ''' <param name="k"></param>
    Public Delegate Function DkeyToIndex(ByRef k As keyT) As UInteger

    ''' <summary>
    ''' 同時定義子節點數及關鍵詞到索引的對應函數(key to index function)。
    ''' </summary>
    ''' <param name="indexCount"></param>
    ''' <param name="keyToIndexFunction"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal indexCount As Integer, ByRef keyToIndexFunction As DkeyToIndex)
        childCount = indexCount
        keyToIndex = keyToIndexFunction

        clear()  ' 初始化
    End Sub

	''' <param name="k">路徑不存在時自動創建節點。</param>
	''' <remarks></remarks>
	Default Public Property data(ByVal k() As keyT) As valueT
		Get
			' Reading uses autoInsert, so an absent key creates its path nodes. The returned value
			' comes from a node whose hasValue may be False.
			Return find(k, True, False).value
		End Get
		Set(ByVal value As valueT)
			With find(k, True, False)
				.hasValue = True
				copy(.value, value)
			End With
		End Set
	End Property

    ''' <summary>
    ''' 查詢路徑上最後一個有值的節點。
    ''' </summary>
    ''' <param name="k"></param>
    ''' <param name="findfrontAction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function findfront(ByRef k() As keyT, Optional ByRef findfrontAction As DfindFrontAction = Nothing) As node
        ' Longest-prefix match. For example, with keys [a,b] and [a,b,c,d] stored, a query for
        ' [a,b,c,x] stops at x and returns the [a,b] node. The action runs on each valued node
        ' passed, from the shortest prefix first.
        Return find(k, False, True, findfrontAction)
    End Function

    ''' <remarks></remarks>
    Public Function find(ByRef k() As keyT) As node
        ' Exact path lookup. It returns Nothing if any step is missing, and the root for an empty
        ' k. A found node may still have hasValue False.
        Return find(k, False, False)
    End Function

    ''' <param name="findfrontAction">動作指令﹕過程中發現有值的 node 時對其進行操作。</param>
    ''' <remarks></remarks>
    Protected Friend Function find(ByRef k() As keyT, ByVal autoInsert As Boolean, _
                                    ByVal findfront As Boolean, Optional ByRef findfrontAction As DfindFrontAction = Nothing) As node
        Dim lastValued As node = Nothing,
            iterator As node = Nothing,
            i, index As Integer

        iterator = root
        For i = 0 To k.Length - 1
            If iterator Is Nothing Then Exit For

            ' The UInteger result is used as an array index, so it must be below childCount.
            index = keyToIndex(k(i))

            If iterator.child(index) Is Nothing Then
                If autoInsert Then
                    ' Create(like of insert)
                    iterator.child(index) = New node(childCount)
                    ' _length is the prefix depth: the root is 0, and the node for k(0 to i) is i
                    ' + 1.
                    iterator.child(index)._length = i + 1  ' 設置已創建節點的長度
                ElseIf findfront Then  ' automatic find "forward"
                    Exit For  ' 跳出循環
                End If
            End If

            ' lastValued tracks the deepest valued node so far. The action gets it ByRef, so a
            ' reassignment inside the action replaces the candidate result.
            iterator = iterator.child(index) : If Not iterator Is Nothing AndAlso iterator.hasValue Then lastValued = iterator : If Not findfrontAction Is Nothing Then findfrontAction(lastValued)
        Next

        If findfront Then Return lastValued Else Return iterator
    End Function

    ''' <summary>
    ''' 建立(或找到)路徑為 k 的節點﹐並將其 hasValue 設置為 False。
    ''' </summary>
    ''' <param name="k"></param>
    Public Function insert(ByRef k() As keyT) As node
        ' Also clears hasValue on an existing node, hiding a stored value without removing it.
        insert = Me.find(k, True, False)
        insert.hasValue = False
    End Function

    ''' <param name="k"></param>
    ''' <param name="v"></param>
    ''' <returns></returns>
	''' <remarks></remarks>
    Public Function insert(ByRef k() As keyT, ByRef v As valueT) As node
		insert = insert(k)
		With insert
			.hasValue = True
			copy(.value, v)
		End With
    End Function

    ''' <summary>
    ''' 等同於將節點的hasValue的值設置為False。
    ''' </summary>
    ''' <param name="k"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function remove(ByRef k() As keyT) As Boolean
        ' Nodes are kept and only the flag and value are cleared. The result is False only when
        ' the path is absent; a node that had no value still gives True.
        Dim iterator As node = Me.find(k, False, False)

        If iterator Is Nothing Then Return False  ' 此處不可直接使用 root.delSubtree(k)。

        iterator.hasValue = False
        iterator.value = Nothing

        Return True
    End Function

	''' <param name="dest">将复制的目的地。</param>
	''' <param name="source">将复制的原来版本。</param>
	''' <remarks></remarks>
	Protected Friend Sub copyNode(ByRef dest As node, ByRef source As node)
		Dim i As Integer

		If Not source Is Nothing Then
			' A new node per source node (base.copy would only share the node, which is not ICloneable).
			dest = New node(childCount) With {.hasValue = source.hasValue, ._length = source._length}
			copy(dest.value, source.value)
			For i = 0 To childCount - 1
				If Not source.child(i) Is Nothing Then copyNode(dest.child(i), source.child(i))
			Next
		End If
	End Sub

    ''' <summary>
    ''' 將這個樹複製一個新的樹。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Clone() As Object Implements System.ICloneable.Clone
        Dim instance As trie(Of keyT, valueT)

        ' The copy shares the same keyToIndex delegate and child count.
        instance = New trie(Of keyT, valueT)(childCount, keyToIndex)
        copyNode(instance.root, root)

        Return instance
    End Function

    ''' <summary>
    ''' 清除以 r 為根的子樹﹐並釋放各節點的 value。
    ''' </summary>
    ''' <param name="r"></param>
    ''' <remarks></remarks>
    Public Sub delsubtree(ByRef r As node)
        ' Clears every child slot, the value, and, because r is ByRef, the caller's reference.
        Dim i As Integer
        If Not r Is Nothing Then
            For i = 0 To childCount - 1
                delsubtree(r.child(i))
                r.child(i) = Nothing
            Next
            r.value = Nothing
        End If
        r = Nothing
    End Sub

    ''' <summary>
    ''' 清除整個樹。
    ''' 清除樹(等同於將樹的所有 value 都釋放了內存)。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub clear()
        delsubtree(root)
        ' A fresh root always exists after clear, so lookups with an empty key return it rather
        ' than Nothing.
        root = New node(childCount)
    End Sub
End Class
