Public Class FunctionsTests
    <Fact>
    Public Sub SafeStrQuotesAndNulls()
        Assert.Equal("'O''Brien'", CStr(Functions.SafeStr("O'Brien")))
        Assert.Equal("NULL", CStr(Functions.SafeStr("")))
    End Sub
End Class
