Public Class SmokeTests
    <Fact>
    Public Sub Codes_and_mail()
        Dim cs = NewDatabase()
        Exec(cs, "insert codetables(code,descr,wtable) values('ACT','Active','ST')")
        Assert.True(AllCRFunctions.IsDupCode("act", "st", cs))
        Assert.Equal("Active", AllCRFunctions.FindDescr("ACT", "ST", cs))
        UseTestMail(cs, "cr@example.com")
        Dim toAddress = "smoke-" & Guid.NewGuid().ToString("N") & "@example.com"
        Using c = Open(cs)
            Assert.Equal(SmtpPort, AllCRFunctions.FindSetupField("smtpport", "setup", c, "DEFAULT"))
            AllCRFunctions.SendCREmailCon("cr@example.com", toAddress, "Hello", "Body <b>x</b>", c, "sa", True, Nothing, "H")
        End Using
        Assert.Single(MailTo(toAddress))
        Assert.Equal(1, CInt(Exec(cs, "select count(*) from emaillog")))
    End Sub
End Class
