''' <summary>
''' ├container.vector<valueType>﹕容量可變數據陣列。<para></para>
'''	 |  + 連續的內存。<para></para>
'''	 |  + 可隨機跳躍訪問的數據序列。<para></para>
'''		 |  + 容量可變。<para></para>
'''		 |  + 訪問速度與沒有附加類型信息的簡單數組大致相同。<para></para>	 
''' </summary>
''' <remarks></remarks>
Public Class vector(Of valueType)

    Implements ICloneable

    ''' <summary>
    ''' 僅用於 clear method 。
    ''' 若 initialSize <para></para>
	'''     > 0    時﹐則自動回復到此大小。
    '''     = 0    時﹐則回復到空狀態。
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend initialSize As Integer = 4  ' 在建構該物件時指定。

    ''' <summary>
    ''' 實際 value array。
	''' _data 是實際的 array,(可能大於 _size && 包含 size 之後的 node。
	''' _size 是該數據序列的長度。
	''' 用戶限制
	'''   不允許有人直接對 _data 進行 redim。
	'''   只有這個 class 的 method 才能對其進行控制。
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend _data() As valueType
    ''' <summary>
    ''' Rule: 0 &lt;= _size &lt;= _data.Length. Slots from _size up to _data.Length - 1 are spare
    ''' capacity and are never valid indexes.
    ''' </summary>
    Protected Friend _size As Integer

    ''' <summary>
	''' ├判斷﹕容器已滿?<para></para>
    '''		├用於 insert 數據時。
    '''		│  當 insert 的時候﹐若 vector 已滿。
    '''		│  則需重新 redim _data。
    '''		│  新的大小應為 _data.Length * 2。
    '''		└與 isAvailableIndex 方法結合可判斷給定的 index 是否有效。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
	''' 開發模式下檢查 _size 不大於 _data.length。
    ''' </remarks>
    Protected Friend Function full() As Boolean
        ' Only debug mode checks that _size stays within the allocated array. Release builds trust
        ' the invariant.
        If isdebugmode() Then  ' 是開發模式
            assert(_size <= _data.Length, "_size > _data.length() in std.vector")
        End If

		' _size始終小于等于系統分配的內存大小。
        Return _size = _data.Length
    End Function

    ''' <summary>
    ''' ├判斷﹕指定的索引位置有效否?<para></para>
    '''		└判斷 index 參數有效性。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function availableIndex(ByVal index As Integer) As Boolean
        ' Only 0 to _size - 1 counts as valid, so spare capacity slots are rejected even though
        ' _data holds them.
        If 0 <= index And index < _size Then
            Return True
        Else
            Return False
        End If
    End Function

	''' <summary>
	''' ├填充﹕column array。
	''' │  若 dest 長度不足﹐則重新分配。
	''' └_data是數組本身﹐_size跟蹤實際數據量。
	''' </summary>
	''' <param name="dest">目標</param>
	''' <remarks>保證 dest 不為 Nothing</remarks>
	Public Sub fill(ByRef dest() As valueType)
		Dim i As Integer

        ' A Nothing or shorter dest is replaced with an array of exactly _size items. A longer one
        ' is reused, and its elements past _size are left unchanged.
        If dest Is Nothing OrElse dest.Length < _size Then dest = New valueType(_size - 1) {}

        For i = 0 To _size - 1
			copy(dest(i), _data(i))
		Next
	End Sub

	''' <summary>
	''' ├判斷﹕容器為空?<para></para>
	'''		└如果數據為零個﹐則返回 True﹐否則返回 False。
	''' </summary>
	''' <returns>數據量是否為空值</returns>
	''' <remarks>
	''' 數據量為 0 時返回 True
	''' </remarks>
	Public Function empty() As Boolean
		Return _size = 0
	End Function

	''' <summary>
	''' ├增加一筆數據<para></para>
	'''		├堆棧操作﹕將資料推入棧頂。
    '''		├如果 size<_data.Length 則自動添加資料到 _data(_size)﹐然後 size 自動加 1。
    '''		└如果 size=_data.Length 則重建 _data() 的大小﹐如果 _data.length=0 則分配 1 個﹐
    '''		   否則擴增 2 倍後再添加資料﹐然後 size 自動加 1。
    ''' </summary>
    ''' <param name="value">添加的資料內容</param>
    ''' <returns>添加成功與否</returns>
    ''' <remarks></remarks>
    Public Function push_back(ByRef value As valueType) As Boolean
        ' Capacity doubles when full, for example 4 -> 8 -> 16. A zero-length array grows to 1
        ' instead, because doubling 0 would stay 0.
        If full() Then  ' 如果 _data() 已使用盡
            ' _data.Length=0 時分配 1 個﹐否則擴增為 _data.length * 2
            If _data.Length = 0 Then
                ReDim _data(0)
            Else
                ReDim Preserve _data((_data.Length << 1) - 1)
            End If
        End If

        ' 添加資料
        copy(_data(_size), value)

        ' 資料數量 _size 自動增加 1。
        _size += 1

        Return True  ' 添加成功
    End Function

    ''' <summary>
    ''' ├移除﹕容器尾端的一筆資料。<para></para>
    '''		├堆棧操作﹕將資料从棧頂端出棧。
    '''		├size=0 時﹐沒有數據可以移除﹐返回 False。
    '''		└size>0 時﹐
    '''		   + 將 _size 的數量減 1。
    '''		   + 若 _size <= Length >> 1 則 _data 縮減為一半。
    ''' </summary>
    ''' <returns>移除成功與否</returns>
    ''' <remarks></remarks>
    Public Function pop_back() As Boolean
        ' When the count falls to half the capacity or less, the capacity halves. For example,
        ' capacity 8 with size 5 pops to size 4 and capacity 4. Popping the last item leaves a
        ' zero-length array. Alternating push_back and pop_back around such a size reallocates on
        ' each call.
        If Not empty() Then  ' empty() = False
            ' 將 _size 的數量減 1。
            _size -= 1

            ' 如果 size <= _data.Length * 0.5 則縮減 _data.length * 0.5﹐否則不修改。
            If _size <= _data.Length >> 1 Then ReDim Preserve _data((_data.Length >> 1) - 1)

            Return True
        Else
            Return False  ' 移除失敗
        End If
    End Function

    ''' <summary>
    ''' ├增加一筆數據<para></para>
    ''' └該功能等同於 push_back。
    ''' </summary>
    ''' <param name="value">添加的資料內容</param>
    ''' <returns>添加成功與否</returns>
    ''' <remarks></remarks>
    Public Function insert(ByRef value As valueType) As Boolean

        ' vector 只能在 index 最大的后面插入數據。
        Return push_back(value)
    End Function

    ''' <summary>
    ''' ├初始化﹕清除﹐設置初始大小。<para></para>
    '''		├調用者應保證在調用此方法之前已釋放所有堆內存。
    ''' </summary>
    ''' <param name="zeroSize"></param>
    ''' <remarks></remarks>
    Protected Friend Overloads Sub clear(ByVal zeroSize As Boolean)
        ' zeroSize gives a zero-length array, which push_back then grows to 1. Otherwise the
        ' capacity returns to initialSize.
        If zeroSize Then
            _data = New valueType(-1) {}
        Else
            _data = New valueType(initialSize - 1) {}
        End If

        _size = 0
    End Sub

    ''' <summary>
    ''' ├初始化﹕清除﹐保留初始大小。<para></para>
    '''		├調用者應保證在調用此方法之前已釋放所有堆內存。
    '''		├結果等於重新初始化整個 Vector class。
    '''		│	_data 設置為 initialSize 的長度。
    '''		└	_size 設置為 0。它表明數據序列的長度為 0。
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Sub clear()
        Call clear(False)
    End Sub

    ''' <summary>
    '''	├釋放超過最大數據量的內存。
    '''	│  這個類有自己特殊的機制來控制內存的分配與釋放。
    '''	└從類的調用者的角度看﹐內存分配與釋放是透明的。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub freeMemory()
		' Trims the capacity to exactly _size. With _size 0 the array becomes empty, and the next
		' push_back reallocates.
		ReDim Preserve _data(_size - 1)
    End Sub

    ''' <summary>
    ''' 數據序列的長度。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function size() As Integer
        Return _size
    End Function

    ''' <summary>
    ''' ├以 value array 表示數據陣列。<para></para>
    '''		└提供外部訪問的唯一介面。
    '''		   這樣﹐內部存儲結構發生變化時﹐可以避免使用該類的程序執行相同的變化。
    ''' </summary>
    ''' <returns>以 value array 表示的數據列</returns>
    ''' <remarks></remarks>
    Public Function dataSeries() As valueType()
        ' The backing array itself is returned, trimmed so that Length = size(). Element writes
        ' through it show in the vector until the next push_back, which finds the array full and
        ' reallocates.
        Call freeMemory()  ' 釋放多餘的內存﹐並重新調整 _data 大小
        Return _data  ' 以 value 型數組返回 vector
    End Function

    ''' <summary>
    ''' ├查詢﹕根據索引。<para></para>
    '''		├取值等同於 take，不改變節點內容。
    '''		└設值等同於 set。
    ''' </summary>
    ''' <param name="index">索引號</param>
    ''' <returns>索引的內容</returns>
    ''' <remarks></remarks>
    Default Public Property data(ByVal index As Integer) As valueType
        Get
            ' An invalid index yields Nothing (the type's default) instead of throwing, because
            ' take clears the value.
            Call take(index, data)
        End Get

        Set(ByVal value As valueType)
            ' The setter cannot grow the vector. An index outside 0 to _size - 1 is silently
            ' ignored.
            Call Me.[set](index, value)
        End Set
    End Property

    ''' <summary>
    ''' ├查詢(Get)﹕根據索引取出對應位置的內容。<para></para>
    '''		├index 無效時﹐value = Nothing﹐返回 False。
    '''		└index 有效時﹐返回 True。
    ''' </summary>
    ''' <remarks></remarks>
    Public Function take(ByVal index As Integer, ByRef value As valueType) As Boolean
        On Error Resume Next

        ' 如果index有效﹐則直接獲取資料。
        If availableIndex(index) Then
            value = _data(index)
            Return True
        End If

        value = Nothing  ' 如果 index 無效﹐則 value = nothing。
        Return False
    End Function

    ''' <summary>
    ''' ├設置(Set)﹕給指定索引位置設置内容。<para></para>
    '''		├行為相當於⁞ data(index) = value
    '''		├不改變 vector 的 size。
    '''		└寫入時傳回 True﹐索引無效時傳回 False。
    ''' </summary>
    ''' <param name="index">索引位置</param>
    ''' <param name="value">給該指定位置設置的內容</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function [set](ByVal index As Integer, ByRef value As valueType) As Boolean
        ' True when the write happened, False for an index outside 0 to _size - 1.
        If availableIndex(index) Then copy(_data(index), value) : Return True
    End Function

    ''' <summary>
    ''' ├初始化<para></para>
    ''' └初始化容器﹐為第一次運行提供初始值。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        clear(False)
    End Sub

    ''' <summary>
    ''' ├初始化﹕新增初始大小設置。<para></para>
    '''		└實現用戶自定義大小。
    ''' </summary>
    ''' <param name="initialSize">初始大小</param>
    ''' <remarks>
    ''' 選擇用戶自定義大小。
    ''' </remarks>
    Public Sub New(ByVal initialSize As Integer)
        ' initialSize is also the capacity that the parameterless clear() restores later.
        Me.initialSize = initialSize
        clear(False)  ' Initial
    End Sub

    ''' <summary>
    ''' ├複製﹕複製源物件到此物件。<para></para>
    '''		├內容雖與源相同﹐但內存地址不同。
    '''		└複製量為 size 計。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' The clone does not copy initialSize, so the clone's clear() falls back to the default of
        ' 4. Its capacity equals _size exactly.
        Dim dest As New vector(Of valueType),
            i As Integer

        dest._size = _size
        ' With _size 0 this produces a zero-length array, which the next push_back grows to 1.
        ReDim dest._data(_size - 1)
        For i = 0 To _size - 1
            copy(dest._data(i), _data(i))
        Next

        Return dest
    End Function

    ''' <summary>
    ''' ├轉換﹕value 的 string 描繪。<para></para>
    '''		└目前 Value 的 toString，但在 Class vector 中不会被调用。
    ''' </summary>
    ''' <param name="v">待轉換 string v</param>
    ''' <returns>v 對應的 string</returns>
    ''' <remarks></remarks>
    Protected Friend Function emptyToString(ByRef v As valueType) As String
        Return v.ToString()
    End Function

    ''' <param name="v">待轉換 string v</param>
    Public Delegate Function ToStringMethod(ByRef v As valueType) As String

    ''' <summary>
    ''' ├類 to string 功能﹕＂將數值列轉成字串＂。
    '''		├以給定的轉換方法轉換每一項﹕f( data(index) )。
    '''		└各項之間以 seperator 分隔。
    ''' </summary>
    ''' <returns>將數值列轉成字串</returns>
    ''' <remarks></remarks>
    Public Overloads Function ToString(ByRef f As ToStringMethod, Optional ByVal seperator As Char = ControlChars.Tab) As String
        ' s starts as Nothing, so an empty vector returns Nothing rather than an empty string.
        Dim s As String = Nothing,
            i As Integer
        For i = 0 To size() - 1
            s &= f(data(i))
            ' The separator goes only between items, never after the last one. For example, items
            ' a, b, c with Tab give a<Tab>b<Tab>c.
            If i < size() - 1 Then s &= seperator
        Next
        Return s
    End Function
End Class

''' <summary>
''' IComparer 負責比較排序。
''' 按給定的要素(欄位、排序方法、升降序)比較兩個 vector(Of String)。
''' </summary>
Public Class vectorStringComparer
    Implements Collections.IComparer

    ''' <summary>
    ''' Lists the method letters accepted by parseFactor: n = number, s = string, u = utf8.
    ''' </summary>
    Public Const typeSupport As String = "nsu"

    Protected Friend Class sortMethodDefine
        Protected Friend Const [number] As Char = "n"c
        Protected Friend Const [string] As Char = "s"c
        Protected Friend Const [utf8] As Char = "u"c
    End Class

    Protected Friend Class factorDefine
        Implements ICloneable

        Protected Friend columnIndex As Integer  ' base-zero
        Protected Friend ascend As Boolean
        Protected Friend sortMethod As Char

        Public Function Clone() As Object Implements ICloneable.Clone
            Dim ret As New factorDefine
            ret.columnIndex = columnIndex
            ret.ascend = ascend
            ret.sortMethod = sortMethod

            Return ret
        End Function
    End Class

    Protected Friend factors As vector(Of factorDefine) = Nothing

    ''' <summary>
    ''' Factor syntax is an optional '+' or '-' (default ascending), then an optional method letter,
    ''' then a zero-based column number. For example, "-n2" means descending numeric on column 2,
    ''' and "3" means ascending string on column 3.
    ''' </summary>
    Protected Friend Function parseFactor(ByRef factor As String) As Boolean
        Dim ret As Boolean = True,
            i, leng As Integer,
            parsed As New factorDefine

        leng = strlen(factor)
        If isemptystring(factor) Then
            ret = False
        Else
            i = 0

            If factor.Chars(i) = "+"c Then
                parsed.ascend = True
                i += 1
            ElseIf factor.Chars(i) = "-"c Then
                parsed.ascend = False
                i += 1
            Else
                parsed.ascend = True
            End If

            ' A factor made only of a sign has no column, so parsing reports failure.
            If i < leng Then
                ' The method letter is case-insensitive. Any other character is not consumed, so
                ' it is read as part of the column number.
                Select Case Char.ToLower(factor.Chars(i))
                    Case sortMethodDefine.string
                        parsed.sortMethod = sortMethodDefine.string
                        i += 1
                    Case sortMethodDefine.number
                        parsed.sortMethod = sortMethodDefine.number
                        i += 1
                    Case sortMethodDefine.utf8
                        parsed.sortMethod = sortMethodDefine.utf8
                        i += 1
                    Case Else
                        ' 預設按 string 排序
                        parsed.sortMethod = sortMethodDefine.string
                End Select

                ' A column part that is missing or not a number fails the factor.
                If Not Integer.TryParse(strright(factor, leng - i), parsed.columnIndex) Then ret = False
            Else
                ret = False
            End If

            ' A failed factor is not kept, so it takes no part in Compare.
            If ret Then factors.push_back(parsed)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Each call replaces every earlier factor. Parsing continues past a bad factor, but the result
    ''' is False if any factor failed. Passing Nothing leaves no factors, and every Compare then
    ''' returns 0.
    ''' </summary>
    Public Function initial(ByRef factors As vector(Of String)) As Boolean
        Dim i As Integer,
            ret As Boolean = True

        If me.factors Is Nothing Then
            me.factors = New vector(Of factorDefine)
        Else
            me.factors.clear()
        End If

        If Not factors Is Nothing Then
            For i = 0 To factors.size() - 1
                If Not parseFactor(factors(i)) Then ret = False
            Next
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Returns 0 (a tie) when either row is Nothing or lacks the column. The next factor in Compare
    ''' then decides.
    ''' </summary>
    Protected Friend Function comparelite(ByRef x As vector(Of String), ByRef y As vector(Of String), ByRef factor As factorDefine) As Integer
        Dim val_x, val_y As Double
        Dim ret As Integer
        Dim buf_x, buf_y As bytes
        Dim str_x, str_y As String

        If x Is Nothing OrElse y Is Nothing OrElse factor Is Nothing OrElse Not (factor.columnIndex < x.size() AndAlso factor.columnIndex < y.size()) Then
            ret = 0
        Else
            Select Case factor.sortMethod
                Case sortMethodDefine.number
                    ' A cell that is not a number reads as NaN, which Double.CompareTo puts below
                    ' every number and equal to another NaN.
                    If Not Double.TryParse(x(factor.columnIndex), val_x) Then val_x = Double.NaN
                    If Not Double.TryParse(y(factor.columnIndex), val_y) Then val_y = Double.NaN
                    ret = val_x.CompareTo(val_y)
                Case sortMethodDefine.utf8
                    ' Both cells are encoded as UTF-8 bytes, and memblock(Of Byte).CompareTo
                    ' decides the order.
                    ' A missing (Nothing) cell is encoded as "", as the string mode reads it.
                    buf_x = New bytes(encoding.encoding.utf8().GetBytes(If(x(factor.columnIndex), "")))
                    buf_y = New bytes(encoding.encoding.utf8().GetBytes(If(y(factor.columnIndex), "")))

                    ret = buf_x.CompareTo(buf_y)
                Case Else
                    str_x = x(factor.columnIndex)
                    str_y = y(factor.columnIndex)
                    ' VB's string relational operators follow the file's Option Compare setting
                    ' (Binary or Text).
                    If str_x > str_y Then
                        ret = 1
                    ElseIf str_x < str_y Then
                        ret = -1
                    Else
                        ret = 0
                    End If
            End Select

            ' Descending order just flips the sign. Number and string modes only yield -1, 0 or 1.
            If Not factor.ascend Then ret = 0 - ret
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Factors are applied in order, and the first non-zero result decides. A failed cast is
    ''' skipped by On Error Resume Next, leaving vx or vy as Nothing. In that case, and when no
    ''' factors are set, the function ends without Return and gives 0.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        On Error Resume Next

        Dim ret As Integer,
            i As Integer,
            vx As vector(Of String) = Nothing,
            vy As vector(Of String) = Nothing

        vx = CType(x, vector(Of String))
        vy = CType(y, vector(Of String))

        ' check
        If vx Is Nothing Or vy Is Nothing Or Me.factors Is Nothing Then
        Else
            For i = 0 To Me.factors.size - 1
                ret = comparelite(vx, vy, Me.factors(i))
                If Not ret = 0 Then Exit For
            Next

            Return ret
        End If
    End Function

    ''' <summary>
    ''' ¶構造函數
    ''' </summary>
    ''' <param name="factors">要素定義</param>
    ''' <remarks></remarks>
    Public Sub New(Optional ByRef factors As vector(Of String) = Nothing)
        ' Without factors, Me.factors stays Nothing, and Compare returns 0 until initial is
        ' called.
        Me.factors = Nothing
        If Not factors Is Nothing Then initial(factors)
    End Sub
End Class
