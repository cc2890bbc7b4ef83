' Keeps a FIFO of memblock chunks in a deque, with _size holding the total length of the queued
' data. push appends a whole block. pop rebuilds exactly requiredLen elements from the front,
' splitting the first block that is too long. push, pop and the size getter each hold _mutex for
' their whole body.
Imports std
Imports memblockNS
Imports trace


'
' FIFO queue by byte blocks.
'
''' <summary>
''' FIFO queue by byte blocks.
''' </summary>
''' <remarks>thread-safe.</remarks>
Public Class fifobuff(Of t As IComparable)


    ''' <summary>キュー本体</summary>
    Protected Friend _buff As std.deque(Of memblock(Of t))

    ''' <summary>キュー同期用mutex</summary>
    Protected Friend _mutex As Threading.Mutex

    ''' <summary>キュー内の有効データ長の累計</summary>
    Protected Friend _size As ULong


    ''' <summary>キュー内の有効データ長の累計</summary>
    Public ReadOnly Property size() As ULong
        Get
            Dim ret As ULong
            ret = 0UL
            ' If the wait fails, the assert fires and 0 is returned.
            If (_mutex.WaitOne()) Then
                ret = _size
                _mutex.ReleaseMutex()
            Else
                assert(False, "failed to wait mutex.")
            End If
            Return ret
        End Get
    End Property
    Public ReadOnly Property mutex() As Threading.Mutex
        Get
            Return _mutex
        End Get
    End Property
    Public ReadOnly Property buff() As std.deque(Of memblock(Of t))
        Get
            Return _buff
        End Get
    End Property


    ''' <summary>初期化処理</summary>
    Protected Friend Overloads Sub initial()
        _mutex = New Threading.Mutex()
        _buff = New std.deque(Of memblock(Of t))()
        _size = 0UL
    End Sub


    ''' <summary>コンストラクタ</summary>
    Public Sub New()
        initial()
    End Sub


    ''' <summary>データの追加</summary>
    Public Function push(ByRef v As memblock(Of t)) As Boolean

        assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")

        _buff.push_back(v)

        ' _size grows by the block's size at push time, and pop subtracts what it removes, which
        ' keeps the running total.
        _size += v.size

        _mutex.ReleaseMutex()
        Return True
    End Function


    ''' <summary>データの取り出し</summary>
    Public Function pop(ByRef v As memblock(Of t), ByVal requiredLen As ULong) As Boolean
        Dim len As ULong
        Dim m As memblock(Of t)

        If v Is Nothing Then
            v = New memblock(Of t)
        Else
            v.clear()
        End If

        If (_mutex.WaitOne()) Then
            len = 0
            While len < requiredLen AndAlso _buff.empty = False
                m = _buff.first
                ' Example: requiredLen is 10 and blocks of 4 and 8 are queued. The 4-block fits (4
                ' <= 10), so it is appended and popped, and len becomes 4. The 8-block does not
                ' fit (12 > 10), so its first 6 elements are copied into v, m is cut at offset 6
                ' and stays at the front, and len becomes 10, which ends the loop.
                If m.size + len <= requiredLen Then
                    v += m
                    len += m.size
                    _buff.pop_front()
                Else
                    v += New memblock(Of t)(m.data, 0, requiredLen - len)
                    m.cut(requiredLen - len, -1)
                    len = requiredLen
                End If
            End While
            _size -= len

            _mutex.ReleaseMutex()

            ' If the queue runs out before requiredLen is reached, False is returned, but the
            ' partial data stays in v and has already been removed from the queue and from _size.
            Return len = requiredLen
        Else
            assert(False, "failed to wait mutex.")
            Return False
        End If
    End Function


End Class
