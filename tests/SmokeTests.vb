Public Class SmokeTests
    <Fact>
    Public Sub Works()
        Assert.Equal("str5", StringTable.ReadString(5))
    End Sub
End Class
