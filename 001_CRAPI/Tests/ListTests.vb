Imports CRAPI

''' <summary>
''' Each list method is checked against its own wtable, so a method reading the wrong table would
''' return another table's entry.
''' </summary>
Public Class ListTests
    <Fact>
    Public Sub CodeAndUserLists_GiveCodeAndDescriptionOfTheirOwnTableOnly()
        Dim con As String = Nothing, auth = NewAuth(con), a As New CRApplicants, r As New CRRequisitions
        ' Keys are wtable codes; values are the list methods of both classes that take an Auth and
        ' return a string array.
        Dim lists As New Dictionary(Of String, Func(Of String, String())) From {
            {"ST", AddressOf a.GetStatuses}, {"NT", AddressOf a.GetNoteTypes}, {"SECAG", AddressOf a.GetSecurityClearanceAgencies},
            {"SECTYPE", AddressOf a.GetSecurityClearanceTypes}, {"SL", AddressOf a.GetSchools}, {"MJ", AddressOf a.GetMajors},
            {"DG", AddressOf a.GetDegrees}, {"SK", AddressOf a.GetSkills}, {"RF", AddressOf a.GetReferralSources},
            {"ET", AddressOf a.GetEthnicOrigins}, {"SC", AddressOf a.GetStates}, {"CY", AddressOf a.GetCountries},
            {"RS", AddressOf r.GetStatuses}, {"RFT", AddressOf r.GetFunctionalTitles}, {"WO", AddressOf r.GetReqReasons},
            {"FTPT", AddressOf r.GetFTPT}, {"RT", AddressOf r.GetReqTypes}, {"SG", AddressOf r.GetReqSalaryGrades},
            {"EE", AddressOf r.GetReqEEO}, {"O1", AddressOf r.GetReqOrg1}, {"O2", AddressOf r.GetReqOrg2},
            {"O3", AddressOf r.GetReqOrg3}, {"O4", AddressOf r.GetReqOrg4}, {"O5", AddressOf r.GetReqOrg5},
            {"RC", AddressOf r.GetCostItems}, {"N2", AddressOf r.GetNoteTypes}}
        ' An empty table gives Nothing, not an empty array.
        Assert.Null(a.GetSkills(auth))
        Assert.Null(r.GetCostItems(auth))
        For Each t In lists.Keys
            ' Each table gets one row whose code equals its wtable and whose description is "About
            ' " plus that code.
            TestEnv.Exec(con, "insert codetables(code,descr,wtable) values(@p0,@p1,@p0)", t, "About " & t)
        Next
        For Each l In lists
            ' Entries have the form "code: description", and exactly one entry per table is
            ' expected.
            Assert.Equal({l.Key & ": About " & l.Key}, l.Value(auth))
        Next

        ' The first login is flagged recruiter and evaluator, the second supervisor only.
        ' GetHiringManagers is expected to follow the supervisor flag.
        TestEnv.Exec(con, "insert login(userid,username,recruiter,supervisor,evaluator) values('bob','Bob Smith','Y','N','Y')")
        TestEnv.Exec(con, "insert login(userid,username,recruiter,supervisor,evaluator) values('sue','Sue Jones','N','Y','N')")
        Assert.Equal({"bob: Bob Smith"}, r.GetRecruiters(auth))
        Assert.Equal({"sue: Sue Jones"}, r.GetHiringManagers(auth))
        Assert.Equal({"bob: Bob Smith"}, r.GetEvaluators(auth))
        ' DEFAULT is returned even with no template rows, and the templates added later follow it.
        Assert.Equal({"DEFAULT"}, r.GetApplicationTemplates(auth))
        TestEnv.Exec(con, "insert setupselfservice2(templatename) values('Interns')")
        Assert.Equal({"DEFAULT", "Interns"}, r.GetApplicationTemplates(auth))
    End Sub
End Class
