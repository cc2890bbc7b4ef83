' Makes a circular buffer usable from several threads by wrapping each std.circle operation in one
' acquire and release of a single Threading.Mutex. The push_back and pop_front overloads can also
' retry until they succeed. Both constructors go through initial, which creates the mutex before
' the base buffer is set up. Each member holds the lock for one base call only, so a sequence such
' as checking full() and then pushing can interleave with other threads unless the caller holds
' mutex() across it.
Imports std
Imports trace


''' <summary>スレッドセーフ循環バッファ</summary>
Public Class circle(Of t)
    Inherits std.circle(Of t)


    ''' <summary>データを操作する際のmutex</summary>
    Protected Friend _mutex As Threading.Mutex


    ''' <summary>データを操作する際のmutex</summary>
    Public Function mutex() As Threading.Mutex
        ' Returns the lock that every member takes. A Threading.Mutex can be re-acquired by the
        ' thread that owns it, so a caller holding it can still call these members and make a
        ' sequence of them atomic.
        Return _mutex
    End Function


    ''' <summary>
    ''' データ上の最後尾のデータ
    ''' </summary>
    Public Overloads ReadOnly Property last() As t
        Get
            assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
            ' The value is copied into ret while the lock is held, so ReleaseMutex runs before the
            ' getter returns.
            Dim ret As t
            ret = MyBase.last
            _mutex.ReleaseMutex()
            Return ret
        End Get
    End Property


    ''' <summary>
    ''' データ上の先頭データ
    ''' </summary>
    Public Overloads ReadOnly Property first() As t
        Get
            assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
            Dim ret As t
            ret = MyBase.first
            _mutex.ReleaseMutex()
            Return ret
        End Get
    End Property


    ''' <summary>
    ''' データが満杯であるか
    ''' </summary>
    ''' <remarks>スレッドセーフ</remarks>
    Public Overloads Function full() As Boolean
        assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
        Dim f As Boolean
        f = MyBase.full()
        _mutex.ReleaseMutex()
        Return f
    End Function


    ''' <summary>
    ''' 指定したサイズだけの空き容量があるか
    ''' </summary>
    ''' <remarks>スレッドセーフ</remarks>
    Public Overloads Function remindSize(ByVal size As Long) As Boolean
        assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
        Dim ok As Boolean
        ok = MyBase.remindSize(size)
        _mutex.ReleaseMutex()
        Return ok
    End Function


    ''' <summary>
    ''' 指定したサイズのデータ容量があるか
    ''' </summary>
    ''' <remarks>スレッドセーフ</remarks>
    Public Overloads Function haveSize(ByVal requestsize As Long) As Boolean
        assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
        Dim ok As Boolean
        ok = MyBase.haveSize(requestsize)
        _mutex.ReleaseMutex()
        Return ok
    End Function


    ''' <summary>
    ''' データ最大数を取得する
    ''' </summary>
    Public Overloads Function size() As Long
        assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
        Dim sz As Long
        sz = MyBase.size()
        _mutex.ReleaseMutex()
        Return sz
    End Function


    ''' <summary>データが空であるか</summary>
    ''' <remarks>スレッドセーフ</remarks>
    Public Overloads Function empty() As Boolean
        assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
        Dim isEmpty As Boolean
        isEmpty = MyBase.empty()
        _mutex.ReleaseMutex()
        Return isEmpty
    End Function


    ''' <summary>初期化処理</summary>
    Protected Friend Overloads Sub initial(ByVal size As Long)
        ' The mutex is created before the base initialisation. Both constructors come through
        ' here, so _mutex exists before any member tries to lock it. Calling initial again
        ' replaces the mutex.
        _mutex = New Threading.Mutex()
        MyBase.initial(size)
    End Sub


    ''' <summary>データの挿入</summary>
    ''' <remarks>スレッドセーフ</remarks>
    Public Overloads Function push_back(ByRef data As t, Optional ByVal waitIfFull As Boolean = False) As Boolean
        ' Each attempt locks, tries once with False passed in the base call's wait position, and
        ' unlocks, so the lock is never held while waiting and other threads can pop between
        ' tries. With waitIfFull True, it retries without pausing until the push succeeds;
        ' otherwise the first result is returned.
        Do
            assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
            push_back = MyBase.push_back(data, False)
            _mutex.ReleaseMutex()
        Loop Until push_back = True OrElse waitIfFull = False
    End Function


    ''' <summary>データ列の挿入</summary>
    ''' <remarks>スレッドセーフ</remarks>
    Public Overloads Function push_back(ByRef data() As t, Optional ByVal start As Long = 0, Optional ByVal len As Long = -1, Optional ByVal waitIfFull As Boolean = False) As Boolean
        ' Uses the same retry pattern as the single-item overload; start and len are passed
        ' unchanged to the base call.
        Do
            assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
            push_back = MyBase.push_back(data, start, len, False)
            _mutex.ReleaseMutex()
        Loop Until push_back = True OrElse waitIfFull = False
    End Function


    ''' <summary>データの挿入</summary>
    ''' <remarks>スレッドセーフ</remarks>
    Public Overloads Function push_back(ByRef data As std.vector(Of t), Optional ByVal start As Long = 0, Optional ByVal len As Long = -1, Optional ByVal waitIfFull As Boolean = False) As Boolean
        Do
            assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
            push_back = MyBase.push_back(data, start, len, False)
            _mutex.ReleaseMutex()
        Loop Until push_back = True OrElse waitIfFull = False
    End Function


    ''' <summary>データの取りだし</summary>
    ''' <remarks>スレッドセーフ</remarks>
    Public Overloads Function pop_front(ByRef data() As t, Optional ByVal start As Long = 0, Optional ByVal len As Long = -1, Optional ByVal waitIfEmpty As Boolean = False) As Boolean
        ' Mirrors push_back: with waitIfEmpty True, the loop repeats until the base pop succeeds,
        ' releasing the lock between attempts.
        Do
            assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
            pop_front = MyBase.pop_front(data, start, len, False)
            _mutex.ReleaseMutex()
        Loop Until pop_front = True OrElse waitIfEmpty = False
    End Function


    ''' <summary>データの全消去</summary>
    Public Overloads Sub clear()
        assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
        MyBase.clear()
        _mutex.ReleaseMutex()
    End Sub


    ''' <summary>データ上の位置を指定してデータを取得する。比較上の後ろから数える。</summary>
    Default Public Overloads Property pick(ByVal index As Integer) As t
        Get
            ' The getter and the setter each lock separately, so reading an element and writing it
            ' back is not one atomic step unless the caller holds mutex().
            assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
            pick = MyBase.pick(index)
            _mutex.ReleaseMutex()
        End Get
        Set(ByVal value As t)
            assert(_mutex.WaitOne(), "_mutex.WaitOne() returns false.")
            MyBase.pick(index) = value
            _mutex.ReleaseMutex()
        End Set
    End Property


    ''' <summary>初期サイズ1MB</summary>
    Public Sub New()
        initial(1048576)
    End Sub


    Public Sub New(ByVal size As Long)
        initial(size)
    End Sub


End Class
