' Integer status codes for network transfers: 0 means unavailable, 1 to 3 are sending outcomes and
' 4 to 6 are receiving outcomes.
Namespace netTransStatus
    Public Module netTransStatus
        Public Const unavailable As Integer = 0
        Public Const successSend As Integer = 1
        Public Const retrySend As Integer = 2
        Public Const failSend As Integer = 3
        Public Const successReceive As Integer = 4
        Public Const waitingReceive As Integer = 5
        Public Const failReceive As Integer = 6
    End Module
End Namespace
