Public Class ShortNameTests
    <Fact>
    Public Sub Probe()
        Assert.Equal(1, 1)
    End Sub
End Class
