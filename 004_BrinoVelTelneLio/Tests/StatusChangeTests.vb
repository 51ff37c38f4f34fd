''' <summary>
''' Drives the applicant and requisition status-change notifiers against a fresh shop database and
''' checks the mail, the emaillog and reqhistory rows, and the eQuest board post they leave behind.
''' NewStatuses adds the applicant status codes. BodyTemplate and SubjectTemplate are stored in
''' setupsystem so that placeholder expansion can be checked word for word. The tag variable is
''' passed ByRef to NewShop and then used with Addr to build the recipient addresses that MailTo
''' searches for. Each test opens its own connections and reads the results only after the calls
''' have run.
''' </summary>
Public Class StatusChangeTests
    ' Applicant statuses NEW and INT; INT notifies ZED (no login, so no address), BOB and RITA.
    Private Shared Function NewStatuses(ByRef tag As String) As String
        Dim cs = NewShop(tag)
        Exec(cs, "insert codetables(code,descr,wtable) values('NEW','New applicant','ST')")
        ' The syn list has a space before RITA, so each name must be trimmed for RITA to be
        ' mailed, as the first test checks.
        Exec(cs, "insert codetables(code,descr,wtable,syn) values('INT','Interview','ST','ZED,BOB, RITA')")
        Return cs
    End Function

    ''' <summary>
    ''' Covers every placeholder the tests check: {StatusNote} expands to a red font tag and
    ''' {PrintReq} to a ReqPrint link, and with no req code {ReqCode} and {ReqDescr} become (None)
    ''' while {Recruiter} becomes empty.
    ''' </summary>
    Private Const BodyTemplate = "{FirstLast} went {OldStatus} -> {NewStatus} by {ChangedBy} on {ReqCode} {ReqDescr} ({Recruiter}) {StatusNote} {PrintReq}"
    Private Const SubjectTemplate = "Status: {LastFirst} {NewStatus} {ReqCode}"

    <Fact>
    Public Sub StatusChangedCon_mails_each_user_listed_for_the_new_status()
        Dim tag = "", cs = NewStatuses(tag)
        ' {ResumeFile} is appended only here, and the applicant's resumefiletype is set next so
        ' that a resume link gets produced.
        Exec(cs, "update setupsystem set emailappstatus=@p0, emailappstatussubject=@p1", BodyTemplate & " {ResumeFile}", SubjectTemplate)
        Exec(cs, "update applicant set resumefiletype='pdf'")
        Using c = Open(cs)
            ' Arguments are the new status, the old status, the applicant number, the connection,
            ' the changing user, the req code, the note and the connection string; one call is
            ' made with R100 and a note, and one with neither.
            AllCRFunctions.StatusChangedCon("INT", "NEW", "1", c, "CARL", "R100", "Moving on", cs)
            AllCRFunctions.StatusChangedCon("INT", "NEW", "1", c, "CARL", "", "", cs)
        End Using
        For Each u In {"BOB", "RITA"}
            Dim mails = MailTo(Addr(u, tag))
            ' ZED has no login and so no address, which leaves two mails each for BOB and RITA,
            ' one per call.
            Assert.Equal(2, mails.Count)
            Dim withReq = Assert.Single(mails, Function(m) m.Contains("Subject: Status: Doe, Jane Interview R100"))
            Assert.Contains("From: " & Addr("CARL", tag), withReq)
            Assert.Contains("Jane Doe went New applicant -> Interview by Carl Creator on R100 Welder (Rita Recruiter) <font color=red>Moving on</font> <a href=""http://jobs.example.test/ReqPrint.aspx?adata=", withReq)
            Assert.Single(mails, Function(m) m.Contains("Jane Doe went New applicant -> Interview by Carl Creator on (None) (None) ()"))
            ' the resume file link names the recipient, not the user who changed the status
            Assert.Contains("AppResumeFileRemote.aspx?applnum=1&userid=" & u & "&uniqueid=", withReq)
        Next
        ' Two calls times two reachable users gives four log rows, all under the sender CARL.
        Assert.Equal(4, Rows(cs, "select * from emaillog where userid='CARL'").Count)
    End Sub

    <Fact>
    Public Sub StatusChangedCon_without_templates_gives_the_built_in_text()
        Dim tag = "", cs = NewStatuses(tag)
        Using c = Open(cs)
            ' The second call has no old status, which gives the wording without "from"; the third
            ' uses the unknown status XX and reaches no one, so BOB still has only two mails.
            AllCRFunctions.StatusChangedCon("INT", "NEW", "1", c, "CARL", "R100", "", cs)
            AllCRFunctions.StatusChangedCon("INT", "", "1", c, "CARL", "", "", cs)
            AllCRFunctions.StatusChangedCon("XX", "NEW", "1", c, "CARL", "R100", "", cs)
        End Using
        Dim mails = MailTo(Addr("BOB", tag))
        Assert.Equal(2, mails.Count)
        Assert.All(mails, Sub(m) Assert.Contains("Subject: Applicant Status Change - Doe, Jane", m))
        Assert.Single(mails, Function(m) m.Contains("<B>Carl Creator</B> has changed the status of applicant <B>Doe, Jane</B> from <B>New applicant</B> to <B>Interview</B> on <B>"))
        Assert.Single(mails, Function(m) m.Contains("<B>Carl Creator</B> has changed the status of applicant <B>Doe, Jane</B> to <B>Interview</B> on <B>"))
        ' Four rows: the two calls that send each reach BOB and RITA.
        Assert.Equal(4, Rows(cs, "select * from emaillog").Count)
    End Sub

    <Fact>
    Public Sub StatusChangedCon_to_the_recruiter_or_supervisor_of_the_req()
        Dim tag = "", cs = NewStatuses(tag)
        Using c = Open(cs)
            ' This overload takes a target flag before the note: R mails the req's recruiter,
            ' RITA, and S its supervisor, BOB. This call runs before any template is stored, so it
            ' gets the built-in text.
            AllCRFunctions.StatusChangedCon("INT", "NEW", "1", c, "CARL", "R100", "R", "", cs)
            Exec(cs, "update setupsystem set emailappstatus=@p0, emailappstatussubject=@p1", BodyTemplate & " {ResumeFile}", SubjectTemplate)
            Exec(cs, "update applicant set resumefiletype='pdf'")
            AllCRFunctions.StatusChangedCon("INT", "NEW", "1", c, "CARL", "R100", "S", "Moving on", cs)
            ' With no req code the S call reaches nobody, so BOB ends with the single mail that
            ' OneMail expects.
            AllCRFunctions.StatusChangedCon("INT", "NEW", "1", c, "CARL", "", "S", "", cs)
        End Using
        Dim rec = OneMail(Addr("RITA", tag))
        Assert.Contains("Subject: Applicant Status Change - Doe, Jane", rec)
        Assert.Contains("<B>Carl Creator</B> has changed the status of applicant <B>Doe, Jane</B> from <B>New applicant</B> to <B>Interview</B>", rec)
        Dim sup = OneMail(Addr("BOB", tag))
        Assert.Contains("Subject: Status: Doe, Jane Interview R100", sup)
        Assert.Contains("From: " & Addr("CARL", tag), sup)
        Assert.Contains("Jane Doe went New applicant -> Interview by Carl Creator on R100 Welder (Rita Recruiter) <font color=red>Moving on</font> <a href=""http://jobs.example.test/ReqPrint.aspx?adata=", sup)
        ' the resume file link carries its ids in adata, not the user's password
        Assert.Contains("<a href=""http://jobs.example.test/AppResumeFileRemote.aspx?adata=", sup)
        ' Unlike the syn-list path, this path puts no uniqueid into the resume link.
        Assert.DoesNotContain("uniqueid=", sup)
        ' Two rows: the R mail to RITA and the first S mail to BOB.
        Assert.Equal(2, Rows(cs, "select * from emaillog").Count)
    End Sub

    <Fact>
    Public Sub ReqStatusChangedCon_writes_history_notifies_and_posts_the_board_removal_on_close()
        Dim tag = "", cs = NewShop(tag)
        Dim req = "Q" & tag.ToUpper()
        Exec(cs, "insert requisition(code,descr,status) values(@p0,'Painter','O')", req)
        ' Requisition status codes live under wtable RS: C notifies BOB through syn, and H
        ' notifies nobody.
        Exec(cs, "insert codetables(code,descr,wtable,syn) values('C','Closed','RS','BOB')")
        Exec(cs, "insert codetables(code,descr,wtable,syn) values('H','On hold','RS','')")
        ' Posting is enabled and aimed at the local HTTP server, so the board-removal post can be
        ' read back from /received.
        Exec(cs, "insert setupequest(enabled,posturl,returnurldelete) values('Y',@p0,'http://jobs.example.test/back')", "http://127.0.0.1:" & HttpPort & "/equest")
        Exec(cs, "insert equestusers(cruser,equser,eqpwd) values('CARL','carl-eq','secret')")
        Exec(cs, "insert reqequestboards(code,boardid) values(@p0,'B1')", req)
        Exec(cs, "insert reqequestboards(code,boardid) values(@p0,'B2')", req)
        Using c = Open(cs), cx = Open(cs)
            ' Arguments are the new status, the old status, the req, two open connections, the
            ' lower-case changing user and a history date; closing from O posts the removal and
            ' stamps the boards.
            AllCRFunctions.ReqStatusChangedCon("C", "O", req, c, cx, "carl", "03/15/2024")
            ' An empty date makes the history row use today's date, as the second expected row
            ' shows.
            AllCRFunctions.ReqStatusChangedCon("H", "C", req, c, cx, "carl", "")
            ' The unknown status ZZ writes no history row, so only two rows are expected.
            AllCRFunctions.ReqStatusChangedCon("ZZ", "H", req, c, cx, "carl", "")
        End Using
        ' Statuses show by description, with O appearing as Open even though it has no codetables
        ' row, and the changing user is stored upper-cased as CARL.
        Assert.Equal({req & "|3/15/2024|Status changed from <B>Open</B> to <B>Closed</B>|Status changed from Open to Closed|CARL",
                      req & "|" & Today.ToString("M/d/yyyy") & "|Status changed from <B>Closed</B> to <B>On hold</B>|Status changed from Closed to On hold|CARL"},
                     Rows(cs, "select code,histdate,histtype,prettyhistory,changedby from reqhistory order by histdate").Select(Function(r) r.Replace(" 12:00:00 AM", "")))
        ' Both boards of the closed req get today's date in dateremoved.
        Assert.Equal({"B1|" & Today.ToString("M/d/yyyy"), "B2|" & Today.ToString("M/d/yyyy")}, Rows(cs, "select boardid,dateremoved from reqequestboards order by boardid").Select(Function(r) r.Replace(" 12:00:00 AM", "")))
        Dim sup = OneMail(Addr("BOB", tag))
        Assert.Contains("Subject: Requisition Status Change - " & req & ": Painter", sup)
        Assert.Contains("<B>Carl Creator</B> has changed the status of requisition <B>" & req & ": Painter</B> from <B>Open</B> to <B>Closed</B>", sup)
        ' Only the bodies that mention this req are kept, because the server also collects posts
        ' made by other tests.
        Dim posted = New Net.WebClient().DownloadString("http://127.0.0.1:" & HttpPort & "/received").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(b) b.Contains(req)).ToList()
        ' The post carries CARL's eQuest user and password from equestusers, the Delete action,
        ' the return URL, the req number and one board_id field per board, numbered from 1 in
        ' boardid order.
        Assert.Equal("<input type=hidden name=""username"" value=""carl-eq""><input type=hidden name=""password"" value=""secret""><input type=hidden name=""action"" value=""Delete"">" &
                     "<input type=hidden name=""return_url"" value=""http://jobs.example.test/back""><input type=hidden name=""requisition_number"" value=""" & req & """>" &
                     "<input type=hidden name=""board_id_1"" value=""B1""><input type=hidden name=""board_id_2"" value=""B2"">", Assert.Single(posted))
        ' a removal that can't be posted leaves the board unstamped and the history still written
        Exec(cs, "update setupequest set posturl='http://127.0.0.1:1/equest'")
        ' Port 1 refuses the connection, so the removal post for Q2 fails.
        Exec(cs, "insert reqequestboards(code,boardid) values('Q2','B3')")
        Using c = Open(cs), cx = Open(cs)
            AllCRFunctions.ReqStatusChangedCon("C", "O", "Q2", c, cx, "carl", "")
        End Using
        ' B3 keeps an empty dateremoved.
        Assert.Equal({"B3|"}, Rows(cs, "select boardid,dateremoved from reqequestboards where code='Q2'"))
        Assert.Single(Rows(cs, "select * from reqhistory where code='Q2'"))
    End Sub
End Class
