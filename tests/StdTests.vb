Public Class StdTests
    <Fact>
    Public Sub circleKeepsOrder()
        Dim c As New std.circle(Of Integer)(4)
        Check.True(c.push_back(New Integer() {1, 2, 3}))
        Dim x As Integer() = Nothing
        Check.True(c.pop_front(x, 0, 2))
        Check.Equal(New Integer() {1, 2}, x)
    End Sub
End Class
