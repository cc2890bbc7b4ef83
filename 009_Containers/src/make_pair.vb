''' <summary>
''' 构造
''' </summary>
''' <remarks></remarks>
Public Module pair
    ''' <summary>
    ''' Builds a new pair and fills both fields through common.copy instead of assigning the
    ''' arguments directly.
    ''' </summary>
    Public Function make_pair(Of firstT, secondT)(ByRef first As firstT, ByRef second As secondT) As pair(Of firstT, secondT)
        Dim result As New pair(Of firstT, secondT)
        common.copy(Of firstT)(result.first, first)
        common.copy(Of secondT)(result.second, second)
        Return result
    End Function
End Module
