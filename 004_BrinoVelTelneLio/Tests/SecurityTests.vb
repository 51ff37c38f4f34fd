''' <summary>
''' Checks which requisitions, applicants and notes a login may see, based on the rights columns of
''' its login row. Most rights are tested with a login that holds only that right. A login with
''' everything switched off and a userid with no login row both see nothing. The connection-string
''' and Con forms of each check run over the same data and must agree. Userids, codes and flag
''' values are given in mixed case, and the expected results show that case is ignored.
''' </summary>
Public Class SecurityTests
    ''' <summary>
    ''' Builds "user:item,item" for each user, joined by spaces, listing the items check accepts in
    ''' the given order; a user who sees nothing still appears as "user:".
    ''' </summary>
    Private Shared Function Seen(users As String(), check As Func(Of String, String, Boolean), items As String()) As String
        Return String.Join(" ", users.Select(Function(u) u & ":" & String.Join(",", items.Where(Function(i) check(u, i)))))
    End Function

    <Fact>
    Public Sub UserCanSeeReq_follows_the_login_requisition_rights()
        Dim cs = NewDatabase()
        Exec(cs, "insert requisition(code,descr,recruiter,supervisor,createdby,olevel2) values" &
             "('R1','Apple','rec','x','x','WEST'),('R2','Zebra','x','hm','cre','EAST'),('R3','Mango',NULL,NULL,NULL,'NORTH')")
        ' The trailing space in "appr " still matches the APPR login, and R1's approver matches no
        ' login.
        Exec(cs, "insert reqapproval(code,approvalname) values('R3','appr '),('R1','nobody')")
        ' REC shows that a specific right still applies when reqsecall is N. ORGS lists org level
        ' 2 values with spaces after the commas, and ADV holds a SQL condition on the requisition
        ' table.
        Exec(cs, "insert login(userid,reqsecall,reqsecrec,reqsechm,reqseccreated,reqsecapprover,availreqsorg2,availreqsadvcrit) values" &
             "('ALL','y',NULL,NULL,NULL,NULL,NULL,NULL),('REC','N','Y',NULL,NULL,NULL,NULL,NULL),('HM',NULL,NULL,'Y',NULL,NULL,NULL,NULL)," &
             "('CRE',NULL,NULL,NULL,'Y',NULL,NULL,NULL),('APPR',NULL,NULL,NULL,NULL,'Y',NULL,NULL),('ORGS',NULL,NULL,NULL,NULL,NULL,'east, north,',NULL)," &
             "('ORG',NULL,NULL,NULL,NULL,NULL,'east,',NULL),('ADV',NULL,NULL,NULL,NULL,NULL,NULL,'requisition.descr like ''z%'''),('NONE','N','N','N','N','N','',NULL)")
        Dim users = {"all", "rec", "hm", "cre", "appr", "orgs", "org", "adv", "none", "ghost"}
        ' ALL's lower-case y counts, ORGS reaches EAST and NORTH, and ADV's like 'z%' condition
        ' picks Zebra.
        Const expected = "all:R1,R2,r3 rec:R1 hm:R2 cre:R2 appr:r3 orgs:R2,r3 org:R2 adv:R2 none: ghost:"
        Assert.Equal(expected, Seen(users, Function(u, r) AllCRFunctions.UserCanSeeReq(u, r, cs), {"R1", "R2", "r3"}))
        Using con = Open(cs)
            Assert.Equal(expected, Seen(users, Function(u, r) AllCRFunctions.UserCanSeeReqCon(u, r, con), {"R1", "R2", "r3"}))
        End Using
    End Sub

    <Fact>
    Public Sub UserCanSeeApp_follows_the_login_applicant_rights()
        Dim cs = NewDatabase()
        ' Each insert returns the new applicant number, turned into text; only A5 lives in Austin.
        Dim a = Enumerable.Range(1, 5).Select(Function(i) Exec(cs, "insert applicant(lastname,homecity) values(@p0,@p1); select @@identity", "A" & i, If(i = 5, "Austin", "Oslo")).ToString()).ToArray()
        Exec(cs, "insert requisition(code,recruiter) values('R1','rec'),('R2','other')")
        Exec(cs, "insert appreq(applnum,reqcode) values(@p0,'R1'),(@p1,'R2')", a(0), a(1))
        ' The trailing space here and the mixed-case Route below still match the INV and ROUTE
        ' logins.
        Exec(cs, "insert invite(applnum,tosee) values(@p0,'inv ')", a(2))
        Exec(cs, "insert routing(applnum,routeto) values(@p0,'Route')", a(3))
        Exec(cs, "insert offerletterapprovals(applnum,approver) values(@p0,'off')", a(4))
        Exec(cs, "insert login(userid,appsecall,appsecreq,appsecinvite,appsecroute,appsecoffer,availappsadvcrit) values" &
             "('ALL','Y',NULL,NULL,NULL,NULL,NULL),('REQ',NULL,'y',NULL,NULL,NULL,NULL),('INV',NULL,NULL,'Y',NULL,NULL,NULL)," &
             "('ROUTE',NULL,NULL,NULL,'Y',NULL,NULL),('OFF',NULL,NULL,NULL,NULL,'Y',NULL),('ADV','N',NULL,NULL,NULL,NULL,'applicant.homecity=''Austin''')")
        Dim users = {"all", "req", "inv", "route", "off", "adv", "ghost"}
        ' the caller's requisition clause narrows the attached-requisition right
        Const reqClause = " and requisition.recruiter='rec'"
        Const expected = "all:A1,A2,A3,A4,A5 req:A1 inv:A3 route:A4 off:A5 adv:A5 ghost:"
        Dim names = a.Select(Function(n, i) "A" & (i + 1)).ToArray()
        Assert.Equal(expected, Seen(users, Function(u, n) AllCRFunctions.UserCanSeeApp(a(Array.IndexOf(names, n)), u, cs, reqClause, ""), names))
        Using con = Open(cs)
            Assert.Equal(expected, Seen(users, Function(u, n) AllCRFunctions.UserCanSeeAppCon(a(Array.IndexOf(names, n)), u, con, reqClause, ""), names))
            ' Without the clause the same login also sees A2, whose requisition has a different
            ' recruiter.
            Assert.True(AllCRFunctions.UserCanSeeAppCon(a(1), "req", con, "", ""))
        End Using
    End Sub

    <Fact>
    Public Sub Notes_are_seen_by_the_users_note_types()
        Dim cs = NewDatabase()
        Dim ph = Exec(cs, "insert appnote(applnum,notetype) values(1,'PH'); select @@identity").ToString()
        Dim em = Exec(cs, "insert appnote(applnum,notetype) values(1,'em'); select @@identity").ToString()
        Dim rph = Exec(cs, "insert reqnote(code,notetype) values('R1','PH'); select @@identity").ToString()
        Dim rem2 = Exec(cs, "insert reqnote(code,notetype) values('R1','EM'); select @@identity").ToString()
        ' Note rights are comma-separated lists of note types. ANY has NULL for applicant notes
        ' and an empty string for requisition notes, and both leave every type visible.
        Exec(cs, "insert login(userid,availappnotes,availreqnotes) values('ONE','ph,','em,'),('TWO','PH, EM,','PH,EM,'),('ANY',NULL,'')")
        Dim users = {"one", "two", "any"}
        ' ONE's lower-case ph matches PH, and the note stored as lower-case em is still seen under
        ' TWO's EM.
        Assert.Equal("one:PH two:PH,EM any:PH,EM", Seen(users, Function(u, n) AllCRFunctions.UserCanSeeAppNote(If(n = "PH", ph, em), u, cs), {"PH", "EM"}))
        Assert.Equal("one:EM two:PH,EM any:PH,EM", Seen(users, Function(u, n) AllCRFunctions.UserCanSeeReqNote(If(n = "PH", rph, rem2), u, cs), {"PH", "EM"}))
        ' A note number with no row is hidden even from an unrestricted login.
        Assert.False(AllCRFunctions.UserCanSeeAppNote("999", "any", cs))
    End Sub
End Class
