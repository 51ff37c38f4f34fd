' Codes looked up or counted in codetables.
Public Class CodeTableTests
    <Fact>
    Public Sub Codes_are_found_counted_and_described()
        Dim cs = NewDatabase()
        Exec(cs, "insert codetables(code,descr,wtable) values('ACT','Active','ST')")
        Exec(cs, "insert codetables(code,descr,wtable,syn) values('HIRED ','Hired and started','ST','jsmith')")
        Exec(cs, "insert codetables(code,descr,wtable) values('','Blank code','ST')")
        Exec(cs, "insert codetables(code,descr,wtable) values('ACT','Active req','RS')")
        ' IsDupCode trims and ignores case, so " act" is found in "st". The same code under
        ' another wtable does not count.
        Assert.True(AllCRFunctions.IsDupCode(" act", "st", cs))
        Assert.False(AllCRFunctions.IsDupCode("ACT", "XX", cs))
        ' ST holds three rows but the count is 2, so the blank code is left out.
        Assert.Equal(2, AllCRFunctions.CodeCount("st", cs))
        ' The stored "HIRED " with its trailing space still matches "hired".
        Assert.Equal("jsmith", AllCRFunctions.FindCodeField("hired", "ST", "syn", cs))
        Assert.Equal("Active req", AllCRFunctions.FindDescr("act", "rs", cs))
        Using c = Open(cs)
            Assert.True(AllCRFunctions.IsDupCodeCon("hired", "ST", c))
            Assert.False(AllCRFunctions.IsDupCodeCon("FIRED", "ST", c))
            Assert.Equal(1, AllCRFunctions.CodeCountCon("RS", c))
            Assert.Equal("Active", AllCRFunctions.FindCodeField("ACT", "st", "descr", c))
            Assert.Equal("Active", AllCRFunctions.FD("act", "ST", c))
            ' 17 is the length of "Hired and started", so the value measured is the descr, not the
            ' code.
            Assert.Equal(17, AllCRFunctions.FindLongestCode("st", c))
            Dim status = AllCRFunctions.AppStatusHT(c)
            ' Three entries, the blank code included, keyed by the trimmed uppercase code.
            Assert.Equal(3, status.Count)
            Assert.Equal("Hired and started", status("HIRED"))
            Assert.Equal("Active req", AllCRFunctions.CodeHTCon("rs", c)("ACT"))
        End Using
    End Sub

    <Fact>
    Public Sub Missing_or_blank_codes_fall_back()
        Dim cs = NewDatabase()
        ' An unknown code gives back the code itself, and FD keeps its case. A blank field name
        ' gives "".
        Assert.Equal("NOPE", AllCRFunctions.FindDescr("NOPE", "ST", cs))
        Assert.Equal("", AllCRFunctions.FindCodeField("ACT", "ST", " ", cs))
        Assert.Equal(0, AllCRFunctions.CodeCount(" ", cs))
        Using c = Open(cs)
            Assert.Equal("nope", AllCRFunctions.FD("nope", "ST", c))
            Assert.Equal(0, AllCRFunctions.FindLongestCode("ST", c))
            Assert.Equal(0, AllCRFunctions.CodeHTCon("ST", c).Count)
        End Using
    End Sub
End Class
