''' <summary>
''' Checks how requisition codes are built from a numbering scheme. Tokens in the scheme are filled
''' from the arguments, and a next-number token steps past codes already stored in the requisition
''' table. The final OLD or NEW argument chooses where the scheme and counter come from. OLD uses
''' the setup row and its reqautonumberlast; NEW uses the Default create-req-form template and keeps
''' one counter per code prefix in reqcodeschemes. AllCRFunctions and the PopStuff module copy run
''' against the same database and must agree.
''' </summary>
Public Class ReqCodeTests
    Private Shared Function Gen(cs As String, userid As String, reqType As String, l1 As String, m3 As String, oldNew As String) As String
        ' The fixed "jd" fills {UserInitials}, which comes out upper-cased as JD in the
        ' 30-character case; only userid, reqType, l1, m3 and oldNew change between calls.
        Return AllCRFunctions.GenerateReqCode(cs, "jd", userid, reqType, l1, "", "", "", "", "", "", m3, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", oldNew, "")
    End Function

    <Fact>
    Public Sub GenerateReqCode_takes_the_next_unused_number_from_setup()
        Dim cs = NewDatabase()
        Exec(cs, "insert setup(reqautonumberscheme,reqautonumberlast,reqautonumbertruncate,reqautonumberpad) values('{ReqType}-{OrgLevel1} {Next#}',4,3,3)")
        Exec(cs, "insert requisition(code) values('FUL-SAL005')")
        ' Last is 4 and truncate is 3, so fulltime and sales become FUL and SAL and the scheme's
        ' space is dropped. Candidate 5 is taken, so 6 is used and padded to 006.
        Assert.Equal("FUL-SAL006", Gen(cs, "bob", "fulltime", "sales", "", "OLD"))
        Assert.Equal("6", RowText(cs, "select reqautonumberlast from setup"))
        Assert.Equal("FUL-SAL007", Gen(cs, "bob", "fulltime", "sales", "", "OLD"))
        ' ten codes in a row taken: no code is found and the counter stays
        Exec(cs, "update setup set reqautonumberscheme='X{Next#}',reqautonumberpad=0")
        ' The counter is at 7, so candidates 8 through 17 are all occupied.
        Exec(cs, "insert requisition(code) values('X8'),('X9'),('X10'),('X11'),('X12'),('X13'),('X14'),('X15'),('X16'),('X17')")
        Assert.Equal("CANTFINDONE", Gen(cs, "bob", "", "", "", "OLD"))
        Assert.Equal("7", RowText(cs, "select reqautonumberlast from setup"))
        ' without a number token the scheme is filled in and cut to 30 characters
        Exec(cs, "update setup set reqautonumberscheme='{UserInitials}{4DigitYear}{2DigitMonth}{Misc3}{UserID}',reqautonumbertruncate=999")
        ' Truncate 999 keeps Misc3 whole. JD, six date digits, the 26-character region and BOB
        ' make 37 characters, so the 30-character cut ends inside the region text.
        Assert.Equal(("JD" & Today.ToString("yyyyMM") & "NORTHWESTERN REGION OFFICEBOB").Substring(0, 30), Gen(cs, "bob", "", "", "northwestern region office", "OLD"))
        ' the module copy reads the same settings
        Exec(cs, "update setup set reqautonumberscheme='FUL-SAL{Next#}',reqautonumberpad=3,reqautonumberlast=4")
        ' Last is reset to 4 and FUL-SAL005 is still stored, so this call gives the same 006 as
        ' the first one.
        Assert.Equal("FUL-SAL006", BrinoVel.PopStuff.GenerateReqCode(cs, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "OLD", ""))
    End Sub

    <Fact>
    Public Sub GenerateReqCode_rolls_each_code_scheme_counter_on()
        Dim cs = NewDatabase()
        Exec(cs, "insert setupcreatereqform(template,reqautonumberscheme,reqautonumberpad) values('Default','{UserID}-{NextGroup#}',2)")
        Exec(cs, "insert requisition(code) values('BOB-03'),('ANN-01'),('CY-01')")
        ' The BOB- prefix has no stored counter yet, so it starts at 1, and BOB-01 is free even
        ' though BOB-03 exists.
        Assert.Equal("BOB-01", Gen(cs, "bob", "", "", "", "NEW"))
        ' ANN-01 already exists, so the ANN- prefix moves on to 2.
        Assert.Equal("ANN-02", Gen(cs, "ann", "", "", "", "NEW"))
        Assert.Equal("BOB-02", Gen(cs, "bob", "", "", "", "NEW"))
        ' The counter at 2 gives candidate 3, which is taken, so 4 is used.
        Assert.Equal("BOB-04", Gen(cs, "bob", "", "", "", "NEW"))
        ' a new group stores the number it used; the module copy does the same
        Assert.Equal("CY-02", BrinoVel.PopStuff.GenerateReqCode(cs, "", "cy", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "NEW", ""))
        Assert.Equal("BOB-:4|ANN-:2|CY-:2", RowText(cs, "select reqscheme,lastnumber from reqcodeschemes order by seq"))
        ' Group counters leave the template's own reqautonumberlast empty.
        Assert.Equal("", RowText(cs, "select reqautonumberlast from setupcreatereqform"))
    End Sub
End Class
