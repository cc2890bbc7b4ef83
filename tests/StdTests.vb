' 006_std and 011_threadsafe: one test per job L9-L17, then the rules and error paths they rest on.
Public Class StdTests

    <Fact>
    Public Sub L9_vectorAndComparer()
        ' Trace: pushing 1 to 5 and popping once leaves {1,2,3,4}; writing index 0 gives 7, while
        ' writing index 9, past the end, is ignored and reading it returns the default 0.
        Dim v As New std.vector(Of Integer)
        For i As Integer = 1 To 5 : v.push_back(i) : Next
        Check.True(v.pop_back())
        v(0) = 7 : v(9) = 9
        Check.Equal(New Integer() {7, 2, 3, 4}, v.dataSeries())
        Check.Equal(0, v(9))
        ' fill allocates the target array when handed Nothing.
        Dim a As Integer() = Nothing : v.fill(a) : Check.Equal(New Integer() {7, 2, 3, 4}, a)
        ' set returns False and changes nothing when the index is out of range.
        Check.True(v.set(1, 5)) : Check.False(v.set(9, 9)) : Check.Equal(5, v(1))
        Dim rows() As Object = {row("b", "10"), row("a", "9"), row("c", "10")}
        ' The expected order b, c, a matches column 1 compared numerically in descending order
        ' (10, 10, 9, where plain text order would put "9" first), with the tie broken by column 0
        ' ascending.
        Array.Sort(rows, New std.vectorStringComparer(row("-n1", "s0")))
        Check.Equal({"b", "c", "a"}, rows.Select(Function(r) DirectCast(r, std.vector(Of String))(0)))
    End Sub

    ''' <summary>
    ''' Assigning to the function name is the return value: a string vector holding the given cells
    ''' in order.
    ''' </summary>
    Private Shared Function row(ParamArray cells() As String) As std.vector(Of String)
        row = New std.vector(Of String)
        For Each c As String In cells : row.push_back(c) : Next
    End Function

    <Fact>
    Public Sub L10_dequeAndQueue()
        Dim d As New std.deque(Of Integer)
        ' Trace: 1,2 then push_front 0 gives 0,1,2; insert(1,9) gives 0,9,1,2; erase(0) gives
        ' 9,1,2.
        d.push_back(1) : d.push_back(2) : d.push_front(0)
        d.insert(1, 9)
        d.erase(0)
        Check.Equal(New Integer() {9, 1, 2}, {d(0), d(1), d(2)})
        Check.Equal(3, d.size()) : Check.Equal(9, d.first) : Check.Equal(2, d.last)
        Check.True(d.contains(1)) : Check.False(d.contains(5))
        Dim q As New std.queue(Of String)
        q.push("a") : q.push("b")
        Check.Equal("a", q.front()) : Check.Equal("b", q.back())
        ' The third pop on an empty queue must not throw, and front then yields Nothing.
        q.pop() : q.pop() : q.pop()
        Check.True(q.empty()) : Check.Null(q.front())
    End Sub

    <Fact>
    Public Sub L11_mapSetXtree()
        Dim m As New std.map(Of String, Integer)
        ' Assigning an existing key overwrites its value, so "a" ends at 4 and size stays 3.
        m("b") = 2 : m("a") = 1 : m("c") = 3 : m("a") = 4
        Check.Equal(3, m.size()) : Check.Equal(4, m.find("a").value())
        Check.True(m.erase("b")) : Check.False(m.erase("b"))
        ' Walks from begin to end with node + 1, asserting each node compares greater than the
        ' previous one, so iteration is in ascending key order.
        Dim keys As New List(Of String), it As std.xtree(Of String).node = m.begin()
        Dim last As std.xtree(Of String).node = Nothing
        While it IsNot m.end()
            If last IsNot Nothing Then Check.True(it.compareTo(last) > 0)
            keys.Add(DirectCast(it, std.map(Of String, Integer).node).key())
            last = it : it = it + 1
        End While
        keys.Sort() : Check.Equal({"a", "c"}, keys)
        Dim s As New std.set(Of Integer)
        Dim n = s.insert(5) : s.insert(3)
        ' Inserting a key already present returns the existing node and leaves size unchanged.
        Check.Same(n, s.insert(5)) : Check.Equal(2, s.size())
        Check.Equal(5, s.find(5).key()) : Check.Null(s.find(4))
    End Sub

    <Fact>
    Public Sub L12_trie()
        ' The trie takes an alphabet size and a character-to-index function, both from
        ' language.CJKShare.trieSolution.
        Dim t As New std.trie(Of Char, Integer)(language.CJKShare.trieSolution.charCount, AddressOf language.CJKShare.trieSolution.charToIndex)
        t.insert("ab".ToCharArray(), 1) : t.insert("abcd".ToCharArray(), 2)
        ' findfront returns the longest stored prefix: "abcx" matches "ab" (1) and "abcde" matches
        ' "abcd" (2).
        Check.Equal(1, t.findfront("abcx".ToCharArray()).value)
        Check.Equal(2, t.findfront("abcde".ToCharArray()).value)
        ' find on a path with no stored value returns a node whose hasValue is False; a path that
        ' is absent returns Nothing.
        Check.False(t.find("abc".ToCharArray()).hasValue)
        Check.Null(t.find("zz".ToCharArray()))
        Check.True(t.remove("ab".ToCharArray()))
        ' Once "ab" is removed, "abc" has no stored prefix, because "abcd" is longer than the key.
        Check.Null(t.findfront("abc".ToCharArray()))
    End Sub

    <Fact>
    Public Sub L13_heapIsMinHeap()
        Dim h As New std.heap(Of Integer)
        For Each i As Integer In {5, 3, 8, 1, 9, 2} : h.insert(i) : Next
        ' begin holds the minimum, 1, and update replaces it with 10, returning a nonzero
        ' position; the pops then come out ascending without the 1.
        Check.NotEqual(0, h.update(h.begin(), 10))
        Dim got As New List(Of Integer), x As Integer
        ' pop returns head while items remain and npos once the heap is empty, which ends the
        ' loop.
        While h.pop(x) = std.heap(Of Integer).head : got.Add(x) : End While
        Check.Equal({2, 3, 5, 8, 9, 10}, got)
    End Sub

    <Fact>
    Public Sub L14_pair()
        Dim p = std.pair.make_pair(1, "b")
        ' Pairs compare by first element, then by second.
        Check.True(p.CompareTo(std.pair.make_pair(1, "c")) < 0)
        Check.True(p.CompareTo(std.pair.make_pair(0, "z")) > 0)
        Check.Equal(0, p.CompareTo(p.Clone()))
    End Sub

    <Fact>
    Public Sub L15_circle()
        ' Capacity 4. After 1,2,3 are pushed and two are popped, only 3 remains; pushing 4,5,6
        ' fills the buffer, so pushing 7 fails; the indexer counts from the newest element, so
        ' c(0) is 6 and c(3) is 3.
        Dim c As New std.circle(Of Integer)(4)
        Dim x As Integer() = Nothing
        Check.True(c.push_back(New Integer() {1, 2, 3}))
        Check.True(c.pop_front(x, 0, 2)) : Check.Equal(New Integer() {1, 2}, x)
        Check.True(c.push_back(New Integer() {4, 5, 6}))
        Check.True(c.full()) : Check.False(c.push_back(7))
        Check.Equal(3, c.first) : Check.Equal(6, c.last) : Check.Equal(6, c(0)) : Check.Equal(3, c(3))
        Check.True(c.pop_front(x)) : Check.Equal(New Integer() {3, 4, 5, 6}, x)
        Check.True(c.empty())
    End Sub

    <Fact>
    Public Sub L16_threadsafeCircleAcrossThreads()
        ' The capacity of 8 is far below 400, so the blocking push and pop (the True flags) must
        ' hand off in FIFO order; the Join timeout of 5000 ms catches a deadlock.
        Dim c As New threadsafe.circle(Of Integer)(8)
        Dim producer As New Threading.Thread(Sub()
                                                 For i As Integer = 0 To 399 : c.push_back(i, True) : Next
                                             End Sub)
        producer.Start()
        Dim got As New List(Of Integer), x As Integer() = Nothing
        For i As Integer = 1 To 100
            Check.True(c.pop_front(x, 0, 4, True)) : got.AddRange(x)
        Next
        Check.True(producer.Join(5000))
        Check.Equal(Enumerable.Range(0, 400), got)
    End Sub

    <Fact>
    Public Sub L17_fifobuff()
        Dim f As New threadsafe.fifobuff(Of Byte)
        f.push(New memblock(Of Byte)(New Byte() {1, 2, 3, 4}))
        f.push(New memblock(Of Byte)(New Byte() {5, 6, 7, 8, 9, 10}))
        Check.Equal(10UL, f.size)
        Dim v As memblock(Of Byte) = Nothing
        ' A pop of 7 spans both blocks; the next pop asks for 5 with only 3 left, returns False,
        ' and still hands back the remaining 3.
        Check.True(f.pop(v, 7)) : Check.Equal(New Byte() {1, 2, 3, 4, 5, 6, 7}, v.data)
        Check.False(f.pop(v, 5)) : Check.Equal(New Byte() {8, 9, 10}, v.data)
        Check.Equal(0UL, f.size)
    End Sub

    <Fact>
    Public Sub circleRules()
        Dim c As New std.circle(Of Integer)(3)
        Dim x As Integer() = Nothing
        ' Popping everything from an empty circle succeeds with an empty array.
        Check.True(c.pop_front(x)) : Check.Empty(x)
        ' With the True flag, a push of 4 items into capacity 3 fails outright.
        Check.False(c.push_back(New Integer() {1, 2, 3, 4}, 0, -1, True))
        ' Offset 1 and count 2 push only 1 and 2.
        Check.True(c.push_back(New Integer() {9, 1, 2, 9}, 1, 2))
        ' Asking for 3 items with 2 present fails and removes nothing, as the next pop still finds
        ' 1.
        Check.False(c.pop_front(x, 0, 3)) : Check.Equal(2, c(0))
        x = New Integer() {7}
        ' The pop writes at offset 1, growing x from {7} to {7,1}.
        Check.True(c.pop_front(x, 1, 1)) : Check.Equal(New Integer() {7, 1}, x)
        Check.True(c.push_back(New Integer() {3, 4}))
        ' After 1 is popped the buffer holds 2,3,4, and index 2 counts back from the newest to the
        ' oldest, so 2 becomes 5.
        c(2) = 5
        Check.True(c.pop_front(x)) : Check.Equal(New Integer() {5, 3, 4}, x)
    End Sub

    <Fact>
    Public Sub clonesAreIndependent()
        Dim m As New std.map(Of String, Integer)
        m("a") = 1 : m("b") = 2
        ' Changes to the clone must leave the original's values and size untouched; the vector and
        ' trie checks below test the same thing.
        Dim m2 = DirectCast(m.Clone(), std.map(Of String, Integer))
        m2("a") = 5 : m2.erase("b")
        Check.Equal(1, m2.size()) : Check.Equal(1, m.find("a").value()) : Check.Equal(2, m.size())
        Dim v As New std.vector(Of Integer)
        v.push_back(1)
        Dim v2 = DirectCast(v.Clone(), std.vector(Of Integer))
        v2(0) = 2 : Check.Equal(1, v(0))
        Dim t As New std.trie(Of Char, Integer)(language.CJKShare.trieSolution.charCount, AddressOf language.CJKShare.trieSolution.charToIndex)
        t.insert("ab".ToCharArray(), 1)
        Dim t2 = DirectCast(t.Clone(), std.trie(Of Char, Integer))
        t2.insert("ab".ToCharArray(), 2)
        Check.Equal(1, t.find("ab".ToCharArray()).value) : Check.Equal(2, t2.find("ab".ToCharArray()).value)
    End Sub

    <Fact>
    Public Sub emptyAndBadIndexPaths()
        Dim h As New std.heap(Of Integer), x As Integer
        ' On an empty heap, both pop and update return npos.
        Check.Equal(std.heap(Of Integer).npos, h.pop(x)) : Check.Equal(std.heap(Of Integer).npos, h.update(0, 1))
        Dim v As New std.vector(Of String)
        ' An empty vector refuses pop_back and take, and its indexer yields Nothing.
        Check.False(v.pop_back()) : Check.False(v.take(0, Nothing)) : Check.Null(v(0))
        Dim d As New std.deque(Of Integer)
        ' pop_front on an empty deque is a no-op, and insert at 0 on an empty deque returns
        ' Nothing.
        d.pop_front() : Check.Equal(0, d.size()) : Check.Null(d.insert(0, 1))
        d.push_back(1) : d.push_back(2)
        Dim n As std.deque(Of Integer).node = d.front
        ' Erasing by node drops size to 1, and the removed node object still reads 2 afterwards.
        d.erase(n) : Check.Equal(2, n.data) : Check.Equal(1, d.size())
        Dim f As New threadsafe.fifobuff(Of Byte), b As memblock(Of Byte) = Nothing
        ' Popping 0 from an empty fifobuff succeeds with an empty block.
        Check.True(f.pop(b, 0)) : Check.Equal(0, b.size)
    End Sub

    <Fact>
    Public Sub xtreeEraseKeepsOrder()
        Dim s As New std.set(Of Integer)
        For Each i As Integer In {50, 30, 70, 20, 40, 60, 80, 35} : s.insert(i) : Next
        ' Erasing 30, which has two children, and then the root 50 exercises node replacement; the
        ' indexer must still give keys in order.
        Check.True(s.erase(30)) : Check.True(s.erase(50))
        Dim got As New List(Of Integer)
        For i As Integer = 0 To s.size() - 1 : got.Add(s(i)) : Next
        Check.Equal({20, 35, 40, 60, 70, 80}, got)
        ' Stepping back from begin gives Nothing, and begin + 5 reaches the sixth key, 80.
        Check.Null(s.begin() - 1) : Check.Equal(80, CType(s.begin() + 5, std.set(Of Integer).node).key())
    End Sub

    <Fact>
    Public Sub comparerFactorRules()
        Dim c As New std.vectorStringComparer()
        ' A comparer with no factors treats all rows as equal.
        Check.Equal(0, c.Compare(row("a"), row("b")))
        ' initial rejects this factor row, and the comparison after it still places the fullwidth
        ' letter before the surrogate pair.
        Check.False(c.initial(row("u0", "+")))
        Check.True(c.Compare(row("Ａ"), row(ChrW(&HD83D) & ChrW(&HDE00))) < 0)
        Check.True(c.initial(row("-1")))
        ' After "-1" is accepted, column 1 orders descending, so "a" sorts after "b"; rows lacking
        ' column 1 compare equal.
        Check.True(c.Compare(row("x", "a"), row("x", "b")) > 0)
        Check.Equal(0, c.Compare(row("x"), row("y")))
        ' After this row is rejected, "x" orders before "1", and "2" before "10", which is numeric
        ' rather than character order.
        Check.False(c.initial(row("n", "sx", "n0")))
        Check.True(c.Compare(row("x"), row("1")) < 0) : Check.True(c.Compare(row("2"), row("10")) < 0)
    End Sub

End Class
