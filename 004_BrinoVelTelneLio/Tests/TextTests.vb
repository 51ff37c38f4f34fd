Public Class TextTests
    <Fact>
    Public Sub FBN_strips_money_text()
        Assert.Equal("1234", AllCRFunctions.FBN("$1,234"))
    End Sub
End Class
