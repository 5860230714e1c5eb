Public Class SmokeTests
    <Fact>
    Public Sub CounterWraps()
        Dim c As New ProSimUtilsCore.counter(3)
        Assert.Equal({1, 2, 3, 1}, {c.count(), c.count(), c.count(), c.count()})
    End Sub
End Class
