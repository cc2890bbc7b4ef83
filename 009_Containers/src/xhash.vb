'Index Minimum : 0
Partial Public Class xhash(Of valueT As IComparable)
    Implements ICloneable
    Public Class iterator
        Friend _index As Int32
        Friend _container As xhash(Of valueT)
        ''' <summary>
        ''' Moves to the index nextIndex gives and changes this iterator object itself, returning
        ''' the same instance rather than a new one.
        ''' </summary>
        Public Shared Operator +(ByVal this As iterator, ByVal that As Int32) As iterator
            this._index = this._container.nextIndex(this._index)
            Return this
        End Operator
        Public Function value() As valueT
            Dim ret As valueT = Nothing
            ' An index that the container's availableIndex rejects yields the default valueT.
            If _container.availableIndex(_index) Then
                copy(ret, _container._data(_index))
            End If
            Return ret
        End Function
        Public Sub New()
            _container = Nothing
        End Sub
    End Class
#Region "Members"
    Public Delegate Function DvalueToIndex(ByRef k As valueT) As Int32
    Friend valueToIndex As DvalueToIndex
    Friend _data() As valueT
#End Region
#Region "Interfaces"
    Public Function begin() As iterator
        Dim ret As iterator = Nothing
        Dim forward As Int32
        forward = nextIndex(0)
        ' When nextIndex(0) is not below the array length, begin returns Nothing, which is what
        ' [end] returns, so an empty container iterates zero times.
        If forward < _data.Length Then
            ret = New iterator
            ret._index = nextIndex(0)
            ret._container = Me
        End If
        Return ret
    End Function
    Public Function [end]() As iterator
        Return Nothing
    End Function
    Public Sub clear()
        ' ReDim without Preserve allocates a fresh array of the same length, so every slot goes
        ' back to its default.
        ReDim _data(_data.Length - 1)
    End Sub
#End Region
#Region "Constructor"
    Public Sub New(ByRef f As DvalueToIndex, ByVal indexSize As Int32)
        valueToIndex = f
        ReDim _data(indexSize - 1)
    End Sub
#End Region
#Region "Methods"
    Default Public Property data(ByVal k As valueT) As valueT
        Get
            ' The key is used only through valueToIndex, so two values that map to the same index
            ' share one slot, and a set overwrites it.
            Dim index As Int32 = valueToIndex(k)
            Return _data(index)
        End Get
        Set(ByVal value As valueT)
            Dim index As Int32 = valueToIndex(k)
            copy(_data(index), value)
        End Set
    End Property
    Public Function Clone() As Object Implements ICloneable.Clone
        ' The clone shares this container's valueToIndex delegate.
        Dim ret As New xhash(Of valueT)(valueToIndex, _data.Length)
        For i As Int32 = 0 To _data.Length - 1
            copy(ret._data(i), _data(i))
        Next
        Return ret
    End Function
#End Region
End Class
