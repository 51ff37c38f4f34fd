''' <summary>
''' Tests the inbox, requisition-list and recent-item functions against a new database per test.
''' Each test inserts rows with Exec, calls the function, then checks its return value or reads
''' tables back with RowText. App inserts an applicant and returns its new key as text, which
''' favorites and recentitems rows then point at. The first/last checks depend on the sort text
''' passed in. Sorts the database rejects, or that are not plain column lists, fall back to a fixed
''' order.
''' </summary>
Public Class InboxTests
    Private Shared Function App(cs As String, last As String, first As String, Optional city As String = "") As String
        ' select @@identity in the same batch returns the new applicant's key.
        Return Exec(cs, "insert applicant(lastname,firstname,homecity) values(@p0,@p1,@p2); select @@identity", last, first, city).ToString()
    End Function

    <Fact>
    Public Sub AddToInbox_adds_one_row_for_the_user_or_the_requisition_people()
        Dim cs = NewDatabase()
        ' REQ1 has recruiter 'ann ' with a trailing space plus a supervisor; REQ2 has neither.
        Exec(cs, "insert requisition(code,recruiter,supervisor) values('REQ1','ann ','Bob'),('REQ2',NULL,NULL)")
        Using con = Open(cs)
            ' These seven calls leave three rows: user CY from the first call, then REQ1's
            ' recruiter (trimmed) and supervisor, with userids and codes stored uppercase. The
            ' second call with "CY " adds no duplicate. A person type with no requisition or no
            ' person adds nothing, and so does a blank applnum.
            AllCRFunctions.AddToInbox("5", "cy", "", "req1", "me", con)
            AllCRFunctions.AddToInbox("5", "CY ", "USER", "", "me", con)
            AllCRFunctions.AddToInbox("5", "cy", "R", "REQ1", "me", con)
            AllCRFunctions.AddToInbox("5", "", "supervisor", "REQ1", "me", con)
            AllCRFunctions.AddToInbox("6", "cy", "S", "REQ2", "me", con)
            AllCRFunctions.AddToInbox("6", "cy", "R", "", "me", con)
            AllCRFunctions.AddToInbox(" ", "cy", "", "", "me", con)
            ' IsInInbox matches the userid regardless of case; applicant 6 was never added.
            Assert.True(AllCRFunctions.IsInInbox("5", "ann", con))
            Assert.False(AllCRFunctions.IsInInbox("6", "CY", con))
        End Using
        Assert.Equal("CY:5:REQ1:me|ANN:5:REQ1:me|BOB:5:REQ1:me", RowText(cs, "select userid,applnum,req,changedby from favorites order by seq"))
    End Sub

    <Fact>
    Public Sub First_and_last_in_inbox_follow_the_chosen_sort()
        Dim cs = NewDatabase()
        Dim doe = App(cs, "Doe", "Jane", "Zurich"), abel = App(cs, "Abel", "Zed", "Austin"), abel2 = App(cs, "Abel", "Amy", "Paris"), other = App(cs, "Aaron", "Al")
        For Each a In {doe, abel, abel2}
            Exec(cs, "insert favorites(userid,applnum) values('Ann',@p0)", a)
        Next
        Exec(cs, "insert favorites(userid,applnum) values('bob',@p0)", other)
        ' With no sort the order is last name then first name, so abel2 comes first and doe last.
        ' The row for bob is outside this inbox.
        Assert.True(AllCRFunctions.IsFirstInInbox(abel2, "ann", cs, ""))
        Assert.False(AllCRFunctions.IsFirstInInbox(abel, "ann", cs, "lastname"))
        Assert.True(AllCRFunctions.IsLastInInbox(doe, "ANN", cs, ""))
        ' Sort text is accepted with or without the "a." alias: Austin sorts first and Zurich
        ' last.
        Assert.True(AllCRFunctions.IsFirstInInbox(abel, "ann", cs, "a.homecity"))
        Assert.True(AllCRFunctions.IsLastInInbox(doe, "ann", cs, "homecity"))
        ' a sort the database refuses falls back to the name order and is logged
        Assert.True(AllCRFunctions.IsFirstInInbox(abel2, "ann", cs, "homecity desc"))
        Assert.True(AllCRFunctions.IsLastInInbox(doe, "ann", cs, "nosuchcolumn"))
        Assert.Equal("2", RowText(cs, "select count(*) from errorlog"))
    End Sub

    <Fact>
    Public Sub First_and_last_requisition_in_the_users_list()
        Dim cs = NewDatabase()
        Exec(cs, "insert requisition(code,descr,status,recruiter,supervisor,olevel1) values" &
             "('R1','Zebra','O','ann','x','SALES'),('R2','Apple','O','ann','x','SALES'),('R3','Mango','P','ann','x','HR')," &
             "('R4','Aardvark','O','bob','both','SALES'),('R5','Banana','C','ann','x','SALES'),('R6','Kiwi','O','both','x','IT')")
        ' For these rows, 'R' keeps the requisitions where ann is recruiter, so R4 and R6 never
        ' appear. HRONLY's 'A' with 'HR,' keeps only HR requisitions, and ALL's 'A' with NULL
        ' keeps everything. BOTH's 'B' keeps R4, where it is supervisor, and R6, where it is
        ' recruiter.
        Exec(cs, "insert login(userid,availreqs,availreqsorg1) values('ANN','R','sales, hr,'),('HRONLY','A','HR,'),('ALL','A',NULL),('BOTH','B',NULL)")
        ' ReqDef: open/filled/closed flags, then *status/sort
        Assert.True(AllCRFunctions.IsFirstReqInList("R1", cs, "1", "ann"))
        Assert.True(AllCRFunctions.IsLastReqInList("r2", cs, "1", "ann"))
        ' "100*P/descr" adds status P and sorts by descr: Apple (R2), Mango (R3), Zebra (R1). With
        ' olevel1 first, the HR requisition Mango moves ahead and Zebra stays last.
        Assert.True(AllCRFunctions.IsFirstReqInList("R2", cs, "100*P/descr", "ann"))
        Assert.True(AllCRFunctions.IsLastReqInList("R1", cs, "100*P/descr", "ann"))
        Assert.True(AllCRFunctions.IsLastReqInList("R1", cs, "100*P/olevel1,descr", "ann"))
        ' "010" shows R5, whose status is 'C'. "000" lists nothing, so no code is first.
        Assert.True(AllCRFunctions.IsFirstReqInList("R5", cs, "010", "ann"))
        Assert.True(AllCRFunctions.IsLastReqInList("R3", cs, "100*P/code", "hronly"))
        Assert.True(AllCRFunctions.IsFirstReqInList("R4", cs, "100*P/descr", "all"))
        Assert.True(AllCRFunctions.IsFirstReqInList("R4", cs, "1", "both"))
        Assert.True(AllCRFunctions.IsLastReqInList("R6", cs, "1", "both"))
        Assert.False(AllCRFunctions.IsFirstReqInList("R1", cs, "000", "ann"))
        ' sorts that are not plain column lists fall back to the code order
        Assert.True(AllCRFunctions.IsFirstReqInList("R1", cs, "100*P/descr;x", "ann"))
        Assert.True(AllCRFunctions.IsLastReqInList("R3", cs, "100*P/nosuchcolumn", "ann"))
        ' availreqsadvcrit adds a condition to ALL's list that leaves only Zebra (R1). The
        ' condition still applies when the sort falls back.
        Exec(cs, "update login set availreqsadvcrit='requisition.descr like ''Z%''' where userid='ALL'")
        Assert.True(AllCRFunctions.IsLastReqInList("R1", cs, "1", "all"))
        Assert.True(AllCRFunctions.IsFirstReqInList("R1", cs, "1*/nosuchcolumn", "all"))
    End Sub

    <Fact>
    Public Sub Recent_items_list_the_five_newest_first()
        Dim cs = NewDatabase()
        Dim doe = App(cs, "Doe", "Jane"), roe = App(cs, "Roe", "Rick")
        Exec(cs, "insert requisition(code,descr) values('R1','Clerk '),('R2','Baker')")
        Exec(cs, "insert recentitems(userid,itemtype,applnum) values('ann','A',@p0)", roe)
        For i = 1 To 5
            Exec(cs, "insert recentitems(userid,itemtype,applnum) values('Ann','A',@p0)", doe)
        Next
        Exec(cs, "insert recentitems(userid,itemtype,reqcode) values('ann','R','R1'),('ann','R','R2'),('bob','R','R1'),('ann','A',NULL)")
        Using con = Open(cs)
            ' Only doe's five rows come back. The userid matches in any case, the row with no
            ' applnum is not listed, and the older roe row drops out of the five.
            Dim apps = AllCRFunctions.UserRecentApp("ANN", con)
            Assert.Equal(5, apps.Count)
            Assert.All(apps.Values.Cast(Of String), Sub(v) Assert.Equal("Doe, Jane//AppDetail.aspx?applnum=" & doe, v))
            Dim reqs = AllCRFunctions.UserRecentReq("ann", con)
            ' Requisitions come newest first with descr trimmed ("Clerk "), and bob's row is
            ' excluded.
            Assert.Equal({"R2: Baker//ReqDetail.aspx?req=R2", "R1: Clerk//ReqDetail.aspx?req=R1"}, reqs.Values.Cast(Of String))
            Assert.Empty(AllCRFunctions.UserRecentReq("cy", con))
        End Using
    End Sub
End Class
