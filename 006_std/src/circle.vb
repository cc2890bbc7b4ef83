''' <summary>
''' 循環バッファ：容量固定、先頭から取りだし、最後尾に挿入する。
''' スレッドセーフではない、threadsafe.circle がロックを付けて継承する。
''' </summary>
Public Class circle(Of t)

    ''' <summary>データ領域、_start から _count 個のデータを循環して保持する</summary>
    Protected Friend _data() As t
    Protected Friend _start As Long
    Protected Friend _count As Long

    ''' <summary>待ちの間隔 [ms]</summary>
    Public Const waittime As Integer = 10

    Protected Friend Function index(ByVal i As Long) As Long
        Return (_start + i) Mod _data.Length
    End Function

    ''' <summary>データ上の最後尾のデータ</summary>
    Public ReadOnly Property last() As t
        Get
            If empty() Then Return Nothing
            Return _data(index(_count - 1))
        End Get
    End Property

    ''' <summary>データ上の先頭データ</summary>
    Public ReadOnly Property first() As t
        Get
            If empty() Then Return Nothing
            Return _data(_start)
        End Get
    End Property

    ''' <summary>データが満杯であるか</summary>
    Public Function full() As Boolean
        Return _count = _data.Length
    End Function

    ''' <summary>指定したサイズだけの空き容量があるか</summary>
    Public Function remindSize(ByVal size As Long) As Boolean
        Return _data.Length - _count >= size
    End Function

    ''' <summary>指定したサイズのデータ容量があるか</summary>
    Public Function haveSize(ByVal requestsize As Long) As Boolean
        Return _count >= requestsize
    End Function

    ''' <summary>データ最大数を取得する</summary>
    Public Function size() As Long
        Return _data.Length
    End Function

    ''' <summary>データが空であるか</summary>
    Public Function empty() As Boolean
        Return _count = 0
    End Function

    ''' <summary>初期化処理、容量 size で空にする</summary>
    Protected Friend Sub initial(ByVal size As Long)
        ReDim _data(size - 1)
        clear()
    End Sub

    ''' <summary>データの挿入、満杯の時 waitIfFull なら空きを待つ</summary>
    Public Function push_back(ByRef data As t, Optional ByVal waitIfFull As Boolean = False) As Boolean
        While full()
            If Not waitIfFull Then Return False
            Threading.Thread.Sleep(waittime)
        End While
        _data(index(_count)) = data
        _count += 1
        Return True
    End Function

    ''' <summary>データ列 data(start) から len 個の挿入、len = -1 は最後まで。全部入る空きがない時は何も入れない</summary>
    Public Function push_back(ByRef data() As t, Optional ByVal start As Long = 0, Optional ByVal len As Long = -1, Optional ByVal waitIfFull As Boolean = False) As Boolean
        If data Is Nothing Then Return False
        If len = -1 Then len = data.Length - start
        If start < 0 OrElse len < 0 OrElse start + len > data.Length OrElse len > size() Then Return False
        While Not remindSize(len)
            If Not waitIfFull Then Return False
            Threading.Thread.Sleep(waittime)
        End While
        For i As Long = 0 To len - 1
            _data(index(_count + i)) = data(start + i)
        Next
        _count += len
        Return True
    End Function

    ''' <summary>vector の start から len 個の挿入</summary>
    Public Function push_back(ByRef data As vector(Of t), Optional ByVal start As Long = 0, Optional ByVal len As Long = -1, Optional ByVal waitIfFull As Boolean = False) As Boolean
        If data Is Nothing Then Return False
        Return push_back(data.dataSeries(), start, If(len = -1, data.size() - start, len), waitIfFull)
    End Function

    ''' <summary>
    ''' 先頭から len 個を取りだし data(start) から置く、len = -1 は全部。data は start + len の長さになる。
    ''' 足りない時は何も取らない、len = -1 で空なら待たない時は空の data を返す
    ''' </summary>
    Public Function pop_front(ByRef data() As t, Optional ByVal start As Long = 0, Optional ByVal len As Long = -1, Optional ByVal waitIfEmpty As Boolean = False) As Boolean
        If start < 0 OrElse len < -1 Then Return False
        While (empty() AndAlso (len <> -1 OrElse waitIfEmpty)) OrElse Not haveSize(len)
            If Not waitIfEmpty Then Return False
            Threading.Thread.Sleep(waittime)
        End While
        If len = -1 Then len = _count
        If data Is Nothing OrElse data.Length <> start + len Then ReDim Preserve data(CInt(start + len - 1))
        For i As Long = 0 To len - 1
            data(start + i) = _data(index(i))
            _data(index(i)) = Nothing
        Next
        _start = index(len)
        _count -= len
        Return True
    End Function

    ''' <summary>データの全消去</summary>
    Public Sub clear()
        Array.Clear(_data, 0, _data.Length)
        _start = 0
        _count = 0
    End Sub

    ''' <summary>データ上の位置を指定してデータを取得する。後ろから数える、0 が最後尾</summary>
    Default Public Property pick(ByVal index As Integer) As t
        Get
            If index < 0 OrElse index >= _count Then Return Nothing
            Return _data(Me.index(_count - 1 - index))
        End Get
        Set(ByVal value As t)
            If index >= 0 AndAlso index < _count Then _data(Me.index(_count - 1 - index)) = value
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
