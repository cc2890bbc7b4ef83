''' <summary>
''' Shared constants for limits, powers of two, character classes and sentinels. It also provides a
''' cached application sign, which errorHandle uses to name its log file.
''' </summary>
Public Module defaultValue
    Public Const maxInt32 As Integer = Int32.MaxValue
    Public Const minInt32 As Integer = Int32.MinValue
    Public Const emptyString As String = ""
    Public Const blank As String = " "
    Public Const pow2_8 As Integer = 256
    Public Const pow2_16 As Integer = 65536
    Public Const pow2_24 As Integer = 16777216
    Public Const maxBuffSize As Integer = 67108864
    Public Const queryNoInDBIndex As Integer = -1
    ''' <summary>
    ''' leftBrackets and rightBrackets pair by position, full-width ones first; brackets is the two
    ''' strings joined.
    ''' </summary>
    Public Const leftBrackets As String = "（｛［《＜〔〈【({[<"
    Public Const rightBrackets As String = "）｝］》＞〕〉】)}]>"
    Public Const brackets As String = "（｛［《＜〔〈【({[<）｝］》＞〕〉】)}]>"
    Public Const digits As String = "0123456789０１２３４５６７８９"
    Public Const spaceChars As String = " " & vbTab & vbLf & vbVerticalTab & vbFormFeed & vbCr & ChrW(&H3000)
    Public Const npos As Long = -1

    Private _applicationSign As String = Nothing

    Public Function applicationSign() As String
        ' Built once as ProductName-ProductVersion from the Windows Forms application, then
        ' reused.
        If _applicationSign Is Nothing Then
            _applicationSign = System.Windows.Forms.Application.ProductName + "-" + System.Windows.Forms.Application.ProductVersion
        End If
        Return _applicationSign
    End Function
End Module
