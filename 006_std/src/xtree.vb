''' <summary>
''' ├container.tree<keyT>﹕動態的序列樹。<para></para>
'''	 |  + 一種動態的樹形數據結構。
'''	 |  + 一種動態的數據序列。
'''	 | ├動態內存使用﹐插入時才分配結點的空間。
'''	 | ├非隨機跳躍訪問的數據序列。
'''	 | └排序樹。
''' </summary>
''' <remarks></remarks>
Public MustInherit Class xtree(Of keyType As IComparable)

    Implements ICloneable  ' 實現 Clone 執行⁞複製源樹。

    Public MustOverride Function Clone() As Object Implements System.ICloneable.Clone

    ''' <summary>
    ''' Subclasses define the key order through compareTo. The tree only relies on the sign of the
    ''' result.
    ''' </summary>
    Public MustInherit Class node

        Implements ICloneable  ' 實現 Clone 執行⁞複製源 node

        Protected Friend leftChild As node
        Protected Friend rightChild As node
        Protected Friend father As node

        Public MustOverride Function Clone() As Object Implements System.ICloneable.Clone
        Public MustOverride Function copy(ByRef that As node) As Boolean
        Public MustOverride Function compareTo(ByRef that As keyType) As Integer
        Public MustOverride Function compareTo(ByRef that As keyType, ByVal sign As Integer) As Integer
        Public MustOverride Function compareTo(ByRef that As node) As Integer
        Public Overloads Sub clear()
            ' reset
            leftChild = Nothing
            rightChild = Nothing
            father = Nothing
        End Sub
        Public Sub New(ByRef that As node)
            copy(that)
        End Sub
        Public Sub New()
            clear()
        End Sub

        ''' <summary>
        ''' 向右推進 number 個節點。
        ''' </summary>
        ''' <param name="right"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Operator +(ByVal left As node, ByVal right As Integer) As node
            ' left is passed ByVal, so the caller's variable does not move. The moved node is
            ' returned, or Nothing after stepping past either end.
            [next](left, right)
            Return left
        End Operator

        ''' <summary>
        ''' 向左推進 number 個節點。
        ''' </summary>
        ''' <param name="right"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Operator -(ByVal left As node, ByVal right As Integer) As node
            ' n - k is n + (-k). A negative count steps the other way.
            Return left + (-right)
        End Operator

        ''' <summary>
        ''' 向指定方向跳躍一步(中序遍歷)。
        ''' </summary>
        ''' <param name="iterator">待代訪的 Iterator</param>
        ''' <param name="left">True 時向前一個節點﹐否則向後一個節點</param>
        ''' <returns>代訪的所處位置是否有效</returns>
        ''' <remarks></remarks>
        Protected Friend Shared Function traversal(ByRef iterator As node, ByVal left As Boolean) As Boolean
            ' Performs an in-order step. If a child exists in the chosen direction, go into it and
            ' then to the opposite extreme. For example, stepping left goes to the left child and
            ' then its max. Otherwise climb through father links.
            If iterator Is Nothing Then Return False

            If Not findNode(iterator, left) Is Nothing Then
                jmpNode(iterator, left)
                If left Then
                    max(iterator)
                Else
                    min(iterator)
                End If
            Else
                If Not iterator.father Is Nothing Then
                    ' A node on the opposite side of its father has that father as its neighbour
                    ' in the requested direction.
                    If iterator Is findNode(iterator.father, Not left) Then
                        iterator = iterator.father
                    Else
                        ' 向上回溯﹐直到不再是 father 同方向的子節點
                        While iterator Is findNode(iterator.father, left)
                            iterator = iterator.father
                            ' Reaching the root while still climbing means there is no neighbour.
                            ' The root's father, Nothing, is then taken as the result.
                            If iterator.father Is Nothing Then Exit While
                        End While
                        iterator = iterator.father
                    End If
                Else
                    ' A root with no child in that direction has no neighbour, so the step ends at
                    ' end().
                    iterator = Nothing
                End If
            End If

            If iterator Is Nothing Then Return False
            Return True
        End Function

        Protected Friend Shared Function multiTraversal(ByRef iterator As node, ByVal times As Integer, ByVal prev As Boolean) As Boolean
            Dim i As Integer
            For i = 0 To times - 1
                If Not traversal(iterator, prev) Then Exit For
            Next
            ' After a completed For loop, i equals times. An early exit means some step ran off
            ' the tree. A count of 0 returns True without moving.
            Return i = times
        End Function

        Protected Friend Shared Function [next](ByRef iterator As node, ByVal times As Integer) As Boolean
            ' times = 0 takes this branch with zero steps, so the iterator is unchanged.
            If times > 0 Then
                Return multiTraversal(iterator, times, False)
            Else
                Return multiTraversal(iterator, -times, True)
            End If
        End Function
    End Class

    ''' <summary>
    ''' (遞歸)刪除 root 子樹。
    ''' </summary>
    ''' <param name="root">待刪除的子樹入口節點</param>
    ''' <remarks></remarks>
    Protected Friend Sub deleteTree(ByRef root As [node])
        ' Only references are dropped, and the runtime reclaims the nodes. Because the argument is
        ' ByRef, the caller's field is set to Nothing.
        If Not root Is Nothing Then
            deleteTree(root.leftChild)
            deleteTree(root.rightChild)

            ' 相反順序遞歸
            root = Nothing
        End If
    End Sub

    ''' <summary>
    ''' 找最小值節點。
    ''' </summary>
    ''' <param name="iterator">待檢查節點鏈入口</param>
    ''' <returns>訪問所處節點位置是否有效</returns>
    ''' <remarks></remarks>
    Protected Friend Shared Function min(ByRef iterator As node) As Boolean
        If iterator Is Nothing Then Return False  ' 若起始節點爲 Nothing 
        While Not iterator.leftChild Is Nothing : iterator = iterator.leftChild : End While

        Return True
    End Function

    ''' <summary>
    ''' 找最大值節點。
    ''' </summary>
    ''' <param name="iterator">待檢查節點鏈入口</param>
    ''' <returns>訪問所處節點位置是否有效</returns>
    ''' <remarks></remarks>
    Protected Friend Shared Function max(ByRef iterator As node) As Boolean
        If iterator Is Nothing Then Return False
        While Not iterator.rightChild Is Nothing : iterator = iterator.rightChild : End While

        Return True
    End Function

    ''' <summary>
    ''' ﹕Jump(iterator, left)。
    '''		跳轉向所指示的子節點。
    '''		└不檢查 iterator 的有效性。
    ''' </summary>
    ''' <param name="iterator">待代訪節點</param>
    ''' <param name="left">True 時跳向左子節點﹐否則跳向右子節點</param>
    ''' <remarks></remarks>
    Protected Friend Shared Sub jmpNode(ByRef iterator As node, ByVal left As Boolean)
        ' iterator must not be Nothing, because findNode reads its child fields directly.
        iterator = findNode(iterator, left)  ' goto left node of iterator
    End Sub

    ''' <summary>
    '''	├﹕取 iterator 的左/右子節點。<para></para>
    ''' </summary>
    ''' <param name="iterator">待代訪節點</param>
    ''' <param name="left">True 時取左子節點﹐否則取右子節點</param>
    ''' <returns>iterator 左/右子節點</returns>
    ''' <remarks></remarks>
    Protected Friend Shared Function findNode(ByRef iterator As node, ByVal left As Boolean) As node
        If left Then
            Return iterator.leftChild
        Else
            Return iterator.rightChild
        End If
    End Function

    ''' <summary>
    ''' ├根據給定的迭代器刪除樹中對應節點。<para></para>
    ''' └刪除後 iterator 被設置為 Nothing。
    ''' </summary>
    ''' <param name="iterator">節點入口</param>
    ''' <returns>是否成功</returns>
    ''' <remarks></remarks>
    Public Overloads Function [erase](ByRef iterator As node) As Boolean
        ' Plain unbalanced removal. A node with two children is replaced by its left child, and
        ' the right subtree is hung under the left subtree's rightmost node. This keeps in-order
        ' order but can deepen the tree.
        Dim IsLeft As Boolean = False, _
            IsRight As Boolean = False, _
            child As node = Nothing

        ' 如果所處位置無效﹐則表明節點不存在﹐不必刪除。
        If iterator Is Nothing Then Return False

        ' 判斷本節點是 Father 的哪一個子節點。
        If Not iterator.father Is Nothing Then
            ' The check is by reference identity, not by key.
            If iterator.father.leftChild Is iterator Then
                IsLeft = True
            Else  ' If iterator.father.rightChild Is iterator
                IsRight = True
            End If
        End If

        ' 求取代本節點的子樹。
        If iterator.leftChild Is Nothing And iterator.rightChild Is Nothing Then
            child = Nothing
        ElseIf iterator.leftChild Is Nothing Then  ' only have right child
            child = iterator.rightChild
        ElseIf iterator.rightChild Is Nothing Then  ' only have left child
            child = iterator.leftChild
        Else
            ' left and right are both defined
            child = iterator.leftChild
            ' The rightmost node of the left subtree is smaller than every key in the right
            ' subtree, so attaching the right subtree there keeps the order.
            While Not child.rightChild Is Nothing : child = child.rightChild : End While

            ' 連接左子樹最右子節點和右子樹。
            child.rightChild = iterator.rightChild
            iterator.rightChild.father = child

            ' 用左面的子節點取代本節點。
            child = iterator.leftChild
        End If

        ' 設置 Father 的 Link。
        If IsLeft Then
            iterator.father.leftChild = child
        ElseIf IsRight Then
            iterator.father.rightChild = child
        Else
            ' 刪除根節點。
            root = child
        End If

        ' 設置 child 的 father。
        If Not child Is Nothing Then child.father = iterator.father

        ' Only the caller's variable is cleared. Other references to the removed node still hold
        ' it, with its old links.
        iterator = Nothing  ' free memory

        ' nodeCount.
        nodeCount -= 1

        Return True
    End Function

    ''' <summary>
    ''' ├根據所給定的關鍵詞刪除樹中對應節點。
    '''		└若沒有相應節點﹐則不會造成變化。
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function [erase](ByRef key As keyType) As Boolean
        ' An absent key makes find return Nothing, so erase returns False and nothing changes.
        Dim iterator As node

        ' find(key)
        iterator = find(key)

        Return [erase](iterator)
    End Function

    ''' <summary>
    ''' 搜索所給定關鍵字的節點。<para></para>
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function find(ByRef key As keyType) As node
        ' compareTo(key) < 0 means this node's key is smaller, so the search continues to the
        ' right.
        Dim iterator As node = root  ' To find

        While Not iterator Is Nothing
            If iterator.compareTo(key) < 0 Then  ' larger
                iterator = iterator.rightChild
            ElseIf iterator.compareTo(key) > 0 Then  ' little
                iterator = iterator.leftChild
            Else
                Return iterator
            End If
        End While

        Return iterator
    End Function

    ''' <summary>
    ''' ├清除﹕刪除所有節點。<para></para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Sub clear()
        deleteTree(root)  ' ★ To free memory.
        nodeCount = 0
    End Sub

    ''' <summary>
    ''' ├數據量為零時返回 True﹐否則返回 False。<para></para>
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function empty() As Boolean
        ' Emptiness is judged by root, not by nodeCount.
        Return root Is Nothing
    End Function

    ''' <summary>
    ''' 數據序列的開端。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function begin() As node
        ' On an empty tree, min leaves Nothing, so begin() equals end().
        Dim iterator As node = root
        min(iterator)
        Return iterator
    End Function

    ''' <summary>
    ''' 數據序列的終端。
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Function [end]() As node
        ' end() is Nothing. Stepping past the last node also yields Nothing, so loops compare
        ' against it.
        Return Nothing
    End Function

    ''' <summary>
    ''' 返回樹的節點數。<para></para>
    ''' </summary>
    ''' <returns>含根在內的節點總數</returns>
    ''' <remarks></remarks>
    Public Overloads Function size() As Integer
        ' nodeCount++ is in a insert method.
        Return nodeCount
    End Function

    ''' <summary>
    ''' ├插入(新元素)。<para></para>
    '''		├沿搜索路徑找到插入位置。
    '''		├若已存在相同關鍵字的節點﹐則以 newNode 的內容更新該節點。
    '''		└若 parent<child 則child是parent的右子節點。
    ''' </summary>
    ''' <param name="newNode">新建樹節點﹐含有下標和內容</param>
    ''' <returns>樹中對應的節點</returns>
    ''' <remarks></remarks>
    Public Overloads Function insert(ByRef newNode As node) As node
        ' If an equal key is found, that node is updated through copy and returned. nodeCount
        ' stays the same, and newNode is not linked in. Callers should keep the returned node
        ' rather than newNode.
        Dim iterator As node,
            parent As node

        If Not newNode Is Nothing Then
            ' 樹的遍歷起始節點。
            iterator = root
            parent = Nothing

            ' search path
            While Not iterator Is Nothing
                parent = iterator

                If iterator.compareTo(newNode) < 0 Then  ' large
                    iterator = iterator.rightChild
                ElseIf iterator.compareTo(newNode) > 0 Then  ' little
                    iterator = iterator.leftChild
                Else
                    ' 已存在相同關鍵字的節點
                    iterator.copy(newNode)

                    Exit While
                End If
            End While

            ' Found end
            If iterator Is Nothing Then
                base.copy(iterator, newNode)

                ' < or >
                If parent Is Nothing Then
                    root = iterator
                Else
                    ' Equality cannot occur here, because the loop exits early on an equal key.
                    If parent.compareTo(newNode) < 0 Then
                        parent.rightChild = iterator
                    Else
                        parent.leftChild = iterator
                    End If
                End If

                ' Set the Father's Link of iterator.
                iterator.father = parent

                ' Increase 1 to nodeCount.
                nodeCount += 1
            End If

            insert = iterator
        Else
            Return Nothing  ' nothing-node have no count
        End If
    End Function

    Public Sub New()
        clear()
    End Sub

    ''' <summary>
    ''' ├複製﹕複製源樹的子樹到此處。<para></para>
    '''		├確保 dest 不為 nothing。
    '''		└dest 為 byref 型參數。
    ''' </summary>
    ''' <param name="dest">目的地樹</param>
    ''' <param name="source">來源樹</param>
    ''' <remarks></remarks>
    Public Shared Sub copy(ByRef dest As node, ByRef source As node)
        ' Only the structure below dest is copied. dest must already be a clone of source, as
        ' set.Clone does with root.Clone. The father of dest itself is not set.
        If Not dest Is Nothing And Not source Is Nothing Then
            ' 複製左子樹
            If Not source.leftChild Is Nothing Then  ' 左子樹不為空
                dest.leftChild = source.leftChild.Clone()
                ' traversal climbs father links, so every copied child must point back to its new
                ' parent.
                dest.leftChild.father = dest
                copy(dest.leftChild, source.leftChild)
            End If


            ' 複製右子樹
            If Not source.rightChild Is Nothing Then  ' 右子樹不為空
                dest.rightChild = source.rightChild.Clone
                dest.rightChild.father = dest
                copy(dest.rightChild, source.rightChild)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 樹的根節點。
    ''' </summary>
    Protected Friend root As [node]

    ''' <summary>
    ''' 樹中總節點數。<para></para>
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend nodeCount As Integer
End Class
