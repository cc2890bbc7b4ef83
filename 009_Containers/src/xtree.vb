''' <summary>
''' An unbalanced binary search tree whose nodes are TreeNode subclasses; those subclasses supply
''' the ordering, copying and cloning. find, insert and erase walk down from root, going right when
''' a node compares below the key and left when it compares above. Iteration moves a node reference
''' in key order: begin gives the leftmost node, + and - step through father links, and Nothing
''' serves as [end]. insert and erase keep nodeCount, which size reports.
''' </summary>
Public MustInherit Class xtree(Of keyType As IComparable)
    Implements ICloneable
    Public MustInherit Class TreeNode
        Implements ICloneable
        Friend leftChild, rightChild, father As TreeNode
        Public MustOverride Function Clone() As Object Implements System.ICloneable.Clone
        Public MustOverride Function copy(ByRef that As TreeNode) As Boolean
        Public MustOverride Function compareTo(ByRef that As keyType) As Int32
        Public MustOverride Function compareTo(ByRef that As keyType, ByVal sign As Int32) As Int32
        Public MustOverride Function compareTo(ByRef that As TreeNode) As Int32
        Public Sub clear()
            leftChild = Nothing
            rightChild = Nothing
            father = Nothing
        End Sub
        Public Sub New(ByRef that As TreeNode)
            copy(that)
        End Sub
        Public Sub New()
            clear()
        End Sub
        ''' <summary>
        ''' Steps to the in-order predecessor when left is True, otherwise to the successor. It
        ''' changes the caller's reference and returns False once it runs past either end.
        ''' </summary>
        Friend Shared Function traversal(ByRef iterator As TreeNode, ByVal left As Boolean) As Boolean
            If iterator Is Nothing Then
                Return False
            End If
            ' With a child on that side, the answer is the extreme node of that subtree toward the
            ' other side, such as the rightmost node of the left subtree for a predecessor.
            If findNode(iterator, left) Is Nothing = False Then
                '有子节点
                jmpNode(iterator, left)
                If left Then
                    max(iterator)
                Else
                    min(iterator)
                End If
            Else
                '无子节点
                If iterator.father Is Nothing = False Then
                    '有父节点
                    If iterator Is findNode(iterator.father, Not left) Then
                        iterator = iterator.father
                    Else
                        ' Climbs while the node sits on the moving side of its father; the first
                        ' father reached from the other side is the answer. Example, successor in
                        ' a tree with root 2, left 1 and right 3: from 1, the father 2 is returned
                        ' at once. From 3, the climb reaches 2, whose father is Nothing, so
                        ' iteration ends.
                        While iterator.father Is Nothing = False AndAlso _
                            (iterator Is findNode(iterator.father, left))
                            iterator = iterator.father
                        End While
                        iterator = iterator.father
                    End If
                Else
                    '无父节点
                    iterator = Nothing
                End If
            End If
            If iterator Is Nothing Then
                Return False
            End If
            Return True
        End Function
        Friend Shared Function multiTraversal(ByRef iterator As TreeNode, ByVal times As Int32, ByVal prev As Boolean) As Boolean
            Dim i As Int32
            For i = 0 To times - 1
                If traversal(iterator, prev) = False Then
                    Exit For
                End If
            Next
            ' After a full For loop i equals times, while Exit For leaves it smaller, so True
            ' means every step was taken. times 0 moves nothing and returns True.
            Return (i = times)
        End Function
        Friend Shared Function [next](ByRef iterator As TreeNode, ByVal times As Int32) As Boolean
            If times > 0 Then
                Return multiTraversal(iterator, times, False)
            Else
                Return multiTraversal(iterator, -times, True)
            End If
        End Function
        Public Shared Operator +(ByVal left As TreeNode, ByVal right As Int32) As TreeNode
            ' left is a ByVal copy of the caller's reference, so the operator returns the moved
            ' node and the caller must assign it, as in it = it + 1. A negative count steps
            ' backward.
            [next](left, right)
            Return left
        End Operator
        Public Shared Operator -(ByVal left As TreeNode, ByVal right As Int32) As TreeNode
            Return left + -right
        End Operator
    End Class
#Region "Members"
    Friend root As TreeNode
    Friend nodeCount As Int32
#End Region
    Public MustOverride Function Clone() As Object Implements ICloneable.Clone
#Region "Internal methods"
    Friend Sub deleteTree(ByRef root As TreeNode)
        If root Is Nothing = False Then
            deleteTree(root.leftChild)
            deleteTree(root.rightChild)
            ' Clearing the ByRef argument also clears the child field or tree root that was passed
            ' in.
            root = Nothing
        End If
    End Sub
    Friend Shared Function min(ByRef iterator As TreeNode) As Boolean
        If iterator Is Nothing Then
            Return False
        End If
        Do While iterator.leftChild Is Nothing = False
            iterator = iterator.leftChild
        Loop
        Return True
    End Function
    Friend Shared Function max(ByRef iterator As TreeNode) As Boolean
        If iterator Is Nothing Then
            Return False
        End If
        Do While iterator.rightChild Is Nothing = False
            iterator = iterator.rightChild
        Loop
        Return True
    End Function
    Friend Shared Sub jmpNode(ByRef iterator As TreeNode, ByVal left As Boolean)
        iterator = findNode(iterator, left)
    End Sub
    Friend Shared Function findNode(ByRef iterator As TreeNode, ByVal left As Boolean) As TreeNode
        If left Then
            Return iterator.leftChild
        Else
            Return iterator.rightChild
        End If
    End Function
#End Region
#Region "Interfaces"
    Public Function [erase](ByRef iterator As TreeNode) As Boolean
        'Exclude
        If iterator Is Nothing Then
            Return False
        End If
        'Parentship
        Dim isLeftChild, isRightChild As Boolean
        Dim child As TreeNode = Nothing
        If iterator.father Is Nothing = False Then
            If iterator.father.leftChild Is iterator Then
                isLeftChild = True
            Else
                isRightChild = True
            End If
        End If
        'Children
        If iterator.leftChild Is Nothing And _
            iterator.rightChild Is Nothing Then
            child = Nothing
        ElseIf iterator.leftChild Is Nothing Then
            child = iterator.rightChild
        ElseIf iterator.rightChild Is Nothing Then
            child = iterator.leftChild
        Else
            ' Hangs the right subtree under the rightmost node of the left subtree, which keeps
            ' key order because every right-side key exceeds every left-side one; the left child
            ' then takes the erased node's place. Example: erasing 5, with left child 3 (right
            ' child 4) and right child 8, hangs 8 under 4 and puts 3 where 5 was.
            child = iterator.leftChild
            While child.rightChild Is Nothing = False
                child = child.rightChild
            End While
            child.rightChild = iterator.rightChild
            iterator.rightChild.father = child
            child = iterator.leftChild
        End If
        'Root detect
        If isLeftChild Then
            iterator.father.leftChild = child
        ElseIf isRightChild Then
            iterator.father.rightChild = child
        Else
            ' A node without a father is taken to be the root, so its replacement becomes the new
            ' root.
            root = child
        End If
        If child Is Nothing = False Then
            child.father = iterator.father
        End If
        ' Only the caller's reference is cleared; nodeCount drops by one for each successful
        ' erase.
        iterator = Nothing
        nodeCount -= 1
        Return True
    End Function
    'Couldn't be erased when the key is not existed
    Public Function [erase](ByRef key As keyType) As Boolean
        Dim iterator As TreeNode
        iterator = find(key)
        Return [erase](iterator)
    End Function
    Public Function find(ByRef key As keyType) As TreeNode
        Dim iterator As TreeNode
        iterator = root
        While iterator Is Nothing = False
            If iterator.compareTo(key) < 0 Then
                iterator = iterator.rightChild
            ElseIf iterator.compareTo(key) > 0 Then
                iterator = iterator.leftChild
            Else
                Exit While
            End If
        End While
        Return iterator
    End Function
    Public Sub clear()
        deleteTree(root)
        nodeCount = 0
    End Sub
    Public Function empty() As Boolean
        ' Emptiness is read from root, not from nodeCount.
        Return (root Is Nothing)
    End Function
    Public Function begin() As TreeNode
        Dim ret As TreeNode
        ret = root
        min(ret)
        Return ret
    End Function
    Public Function [end]() As TreeNode
        Return Nothing
    End Function
    Public Function size() As Int32
        Return nodeCount
    End Function
    Public Function insert(ByRef newNode As TreeNode) As TreeNode
        If newNode Is Nothing = False Then
            Dim iterator, father As TreeNode
            'Find
            iterator = root
            father = Nothing
            Do While iterator Is Nothing = False
                father = iterator
                ' Uses the same sign rule as find: a node that compares below the new node sends
                ' the walk right.
                If iterator.compareTo(newNode) < 0 Then
                    iterator = iterator.rightChild
                ElseIf iterator.compareTo(newNode) > 0 Then
                    iterator = iterator.leftChild
                Else
                    'Override the exist node
                    iterator.copy(newNode)
                    ' An equal key keeps the existing node in place, so the count does not change
                    ' and that node is returned.
                    Exit Do
                End If
            Loop
            'Emplace
            If iterator Is Nothing Then
                ' The node placed in the tree is whatever common.copy leaves in iterator, while
                ' newNode is what decides which side of father it joins.
                common.copy(iterator, newNode)
                If father Is Nothing Then
                    root = iterator
                ElseIf father.compareTo(newNode) < 0 Then
                    father.rightChild = iterator
                Else
                    father.leftChild = iterator
                End If
                iterator.father = father
                nodeCount += 1
            End If
            Return iterator
        End If
        Return Nothing
    End Function
#End Region
#Region "Constructor"
    Public Sub New()
        clear()
    End Sub
#End Region
#Region "Methods"
    ''' <summary>
    ''' Rebuilds source's child structure under dest. Each child is cloned, linked back to dest
    ''' through father, and filled recursively. A side that source lacks keeps whatever dest had,
    ''' and dest's fields other than its children are not touched here.
    ''' </summary>
    Public Shared Sub copy(ByRef dest As TreeNode, ByRef source As TreeNode)
        If dest Is Nothing = False And source Is Nothing = False Then
            If source.leftChild Is Nothing = False Then
                dest.leftChild = source.leftChild.Clone()
                dest.leftChild.father = dest
                copy(dest.leftChild, source.leftChild)
            End If
            If source.rightChild Is Nothing = False Then
                dest.rightChild = source.rightChild.Clone()
                dest.rightChild.father = dest
                copy(dest.rightChild, source.rightChild)
            End If
        End If
    End Sub
#End Region
End Class
