Imports CRAPI
Imports T = CRAPI.CRCodes.CRTableCode

''' <summary>
''' Each test uses CRCodes against codetables, where a code is unique only together with its table
''' (wtable).
''' </summary>
Public Class CodeTests
    <Fact>
    Public Sub GetTables_NamesEveryTableInOrder()
        ' GetTables is called with no Auth at all, so it needs no database.
        Dim t = New CRCodes().GetTables()
        ' The count and the names at both ends are pinned: adding, removing or reordering an entry
        ' changes index 0, 1 or 69.
        Assert.Equal(70, t.Length)
        Assert.Equal({"ApplicantNoteType", "RequisitionNoteType"}, t.Take(2))
        Assert.Equal("ReqMisc20", t(69))
    End Sub

    <Fact>
    Public Sub AddCode_StoresTheUpperCaseCodeOncePerTable_AndRefusesBadInput()
        Dim con As String = Nothing, auth = NewAuth(con), c As New CRCodes
        ' " py " is trimmed and upper-cased to PY, and T.Skill is stored as wtable SK.
        Assert.Equal("Code added successfully.", c.AddCode(" py ", "Python", T.Skill, auth))
        Assert.Equal(1, CountRows(con, "codetables where code='PY' and descr='Python' and wtable='SK' and changedby='API'"))
        ' The duplicate check ignores case within one table; the same code under the country table
        ' is still accepted.
        Assert.Equal("This code already exists.", c.AddCode("Py", "Again", T.Skill, auth))
        Assert.Equal("Code added successfully.", c.AddCode("PY", "Paraguay", T.Country, auth))
        Assert.Equal("Code cannot be blank", c.AddCode(" ", "x", T.Skill, auth))
        Assert.Equal("Description cannot be blank", c.AddCode("X", " ", T.Skill, auth))
        ' A double quote, apostrophe, comma, plus or ampersand each gets the same refusal.
        For Each bad In {"a""b", "a'b", "a,b", "a+b", "a&b"}
            Assert.StartsWith("Code cannot have a quote", c.AddCode(bad, "x", T.Skill, auth))
        Next
        ' "all" is upper-cased before it is compared, so it is refused as ALL.
        Assert.Equal("ALL is a system word and cannot be used as a code.", c.AddCode("all", "x", T.Skill, auth))
        ' Only the two successful adds remain: PY under Skill and PY under Country.
        Assert.Equal(2, CountRows(con, "codetables"))
    End Sub

    <Fact>
    Public Sub EditCode_ChangesOnlyTheDescriptionOfAnExistingCode()
        Dim con As String = Nothing, auth = NewAuth(con), c As New CRCodes
        ' The code is stored lower-case with a trailing space and wtable 'sk'. EditCode("PY")
        ' still finds it, so the match ignores case and trailing spaces.
        TestEnv.Exec(con, "insert codetables(code,descr,wtable) values('py ','Python','sk')")
        Assert.Equal("Code edited successfully.", c.EditCode("PY", "Python 3", T.Skill, auth))
        ' Only descr changes; the code column keeps its original 'py '.
        Assert.Equal("Python 3", TestEnv.Exec(con, "select descr from codetables where code='py '"))
        Assert.Equal("Code does not exists.", c.EditCode("ZZ", "x", T.Skill, auth))
        ' The same code under another table (Major) is not found.
        Assert.Equal("Code does not exists.", c.EditCode("PY", "x", T.Major, auth))
        Assert.Equal("Description cannot be blank", c.EditCode("PY", "", T.Skill, auth))
        Assert.Equal(1, CountRows(con, "codetables"))
    End Sub

    <Fact>
    Public Sub DeleteCode_DeletesButKeepsTheCodesTheSystemNeeds()
        Dim con As String = Nothing, auth = NewAuth(con), c As New CRCodes
        TestEnv.Exec(con, "insert codetables(code,descr,wtable) values('hired ','Hired','ST')")
        TestEnv.Exec(con, "insert codetables(code,descr,wtable) values('hired','Hired','SK')")
        ' The kept codes are refused before the Auth is even decrypted.
        For Each kept In {"new", "WebApp", "HIRED", "withdrawn"}
            ' "not-an-auth" cannot be decrypted, yet each kept code gets its refusal text. The
            ' match ignores case, as "new" and "WebApp" show.
            Assert.EndsWith("and cannot be deleted", c.DeleteCode(kept, T.ApplicantStatus, "not-an-auth"))
        Next
        ' The kept codes are tied to their table: "empref" is kept under ReferralSource.
        Assert.EndsWith("and cannot be deleted", c.DeleteCode("empref", T.ReferralSource, "not-an-auth"))
        ' Deleting under Skill removes only the SK row. The ST row with the same code survives, as
        ' the last two counts check.
        Assert.Equal("Code deleted successfully.", c.DeleteCode("Hired", T.Skill, auth))
        Assert.Equal("Code does not exists.", c.DeleteCode("Hired", T.Skill, auth))
        Assert.Equal("Code cannot be blank", c.DeleteCode("", T.Skill, auth))
        Assert.Equal(1, CountRows(con, "codetables where wtable='ST'"))
        Assert.Equal(0, CountRows(con, "codetables where wtable='SK'"))
    End Sub
End Class
