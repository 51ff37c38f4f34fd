''' <summary>
''' Exercises requisition approval and status mail built from setupsystem templates, whose
''' placeholders such as {ReqCode} and {Note:N1} are filled from the requisition, its notes and its
''' approvals, with accept, deny and print links carrying an adata value. Without templates the
''' built-in text is used, and an unknown requisition yields an empty body and subject.
''' EmailNextReqApprover sends nothing when passed NO. With YES it mails every approver at the
''' lowest pending approval order, sending to a delegate where one is set, and writes reqhistory
''' rows naming the approvers plus emaillog rows. Status mails to supervisor and recruiter add text
''' and a link matching each user's approval preference.
''' </summary>
Public Class ReqApprovalMailTests
    <Fact>
    Public Sub ReqApprovalEmail_and_subject_fill_the_templates()
        Dim tag = "", cs = NewShop(tag)
        Exec(cs, "insert reqapproval(code,approvalname,approvalorder,done,additionalinfo) values('R100','ANN',1,'','Look soon')")
        Exec(cs, "insert codetables(code,descr,wtable) values('N1','Budget','N2')")
        Exec(cs, "insert reqnote(code,notetype,note) values('R100','N1','Funded')")
        Exec(cs, "update setupsystem set emailreqapproval=@p0, emailreqapprovalsubject=@p1",
             "{ReqCode} {ReqDescr} for {Approver} by {RequestedBy}; {Supervisor}/{Recruiter} {ReqStatus} {ApproveNote} {Note:N1} {AcceptDeny} {PrintReq} {ApprovalList}",
             "Approve {ReqCode}: {ReqDescr} ({RecruiterID})")
        Dim body = AllCRFunctions.ReqApprovalEmail("R100", "ANN", "Carl", New Hashtable, cs, False, True, "", "1", "/nowhere")
        Assert.StartsWith("<HTML><BODY>R100 Welder for Ann Approver by Carl; Bob Boss/Rita Recruiter Open <font color=red>Look soon</font> Funded <a href=""http://jobs.example.test/ApproveRequisitionFromEmail15.aspx?adata=", body)
        Assert.Matches(">Accept</a> <a href=""http://jobs.example.test/ApproveRequisitionFromEmail15.aspx\?adata=[-_\w]+"" TARGET=\w+>Deny</a> <a href=""http://jobs.example.test/ReqPrint.aspx\?adata=", body)
        Assert.Contains("Ann Approver</span></TD><TD valign=top>&nbsp;</TD><TD align=center valign=top><span style=""font-family: verdana; font-size: 8pt"">Not Acknowledged", body)
        ' internal mail with the accept/deny images present
        Dim internal = AllCRFunctions.ReqApprovalEmail("R100", "ANN", "Carl", New Hashtable, cs, False, True, "", "1", ImageFolder(), True)
        Assert.Contains("""><img src=""http://jobs.example.test/images/EmailAccept.jpg"" alt=""Accept"" border=0></a>", internal)
        Assert.DoesNotContain("TARGET=", internal)
        Assert.Equal("Approve R100: Welder (RITA)", AllCRFunctions.ReqApprovalEmailSubject("R100", "ANN", "Carl", New Hashtable, cs, False, True, "", "1"))
    End Sub

    <Fact>
    Public Sub ReqApprovalEmail_without_templates_gives_the_built_in_text()
        Dim tag = "", cs = NewShop(tag)
        Exec(cs, "insert reqapproval(code,approvalname,approvalorder,done,additionalinfo) values('R100','ANN',1,'','Look soon')")
        Dim users As New Hashtable From {{"RITA", "Rita R."}}
        Dim asked = AllCRFunctions.ReqApprovalEmail("R100", "ANN", "Carl", users, cs, False, False, "LIST", "1", "/nowhere")
        Assert.StartsWith("<table width=750px><TR><TD colspan=4><B>Carl</B> has requested your approval for requisition <B>R100</B>.<BR><BR><font color=red>Look soon</font>", asked)
        Assert.Contains(">Accept</a>&nbsp;", asked)
        Assert.Contains("<TD><B>Recruiter</B></TD><TD>Rita R.</TD><TD><B>Supervisor</B></TD><TD></TD>", asked)
        Dim nextInLine = AllCRFunctions.ReqApprovalEmail("R100", "ANN", "Carl", users, cs, False, True, "LIST", "1", ImageFolder())
        Assert.Contains("You are the next approver in line for this requisition.<BR><BR>LIST", nextInLine)
        Assert.Contains("<img src=http://jobs.example.test/images/EmailAccept.jpg border=0>", nextInLine)
        Assert.Equal("Requisition Approval - R100: Welder", AllCRFunctions.ReqApprovalEmailSubject("R100", "ANN", "Carl", users, cs, False, True, "", ""))
        Assert.Equal("", AllCRFunctions.ReqApprovalEmail("R999", "ANN", "Carl", users, cs, False, False, "", "", ""))
        Assert.Equal("", AllCRFunctions.ReqApprovalEmailSubject("R999", "ANN", "Carl", users, cs, False, False, "", ""))
    End Sub

    <Fact>
    Public Sub EmailNextReqApprover_mails_the_next_group_and_writes_history()
        Dim tag = "", cs = NewShop(tag)
        For Each a In {"ANN|1|YES", "BOB|2|", "RITA|2|", "CARL|3|"}
            Dim p = a.Split("|"c)
            Exec(cs, "insert reqapproval(code,approvalname,approvalorder,done) values('R100',@p0,@p1,@p2)", p(0), CInt(p(1)), p(2))
        Next
        Exec(cs, "update login set crdelegate='ANN' where userid='RITA'")
        AllCRFunctions.EmailNextReqApprover("R100", cs, "Carl", "NO", New Hashtable, "")
        Assert.Empty(Rows(cs, "select * from reqhistory"))
        AllCRFunctions.EmailNextReqApprover("R100", cs, "Carl", "YES", New Hashtable, "")
        ' the first of the group is mailed from the req's creator, the rest from the setup address
        Dim bob = OneMail(Addr("BOB", tag))
        Assert.Contains("From: " & Addr("CARL", tag), bob)
        Assert.Contains("Subject: Requisition Approval - R100: Welder", bob)
        Assert.Contains("You are the next approver in line", bob)
        Assert.Contains("From: " & Addr("HR", tag), OneMail(Addr("ANN", tag)))
        Assert.Empty(MailTo(Addr("RITA", tag)))
        Assert.Empty(MailTo(Addr("CARL", tag)))
        Assert.Equal({"R100|Approval email sent to <B>Bob Boss</B>|Approval email sent to Bob Boss|Carl",
                      "R100|Approval email sent to <B>Rita Recruiter</B>|Approval email sent to Rita Recruiter|Carl"},
                     Rows(cs, "select code,histtype,prettyhistory,changedby from reqhistory order by histtype"))
        Assert.Equal({Addr("ANN", tag) & "|CARL", Addr("BOB", tag) & "|CARL"}, Rows(cs, "select sentto,userid from emaillog order by sentto"))
    End Sub

    <Fact>
    Public Sub Status_mails_to_supervisor_and_recruiter_fill_the_status_templates()
        Dim tag = "", cs = NewShop(tag)
        Exec(cs, "insert reqapproval(code,approvalname,approvalorder,done,approvaldate) values('R100','ANN',1,'YES','03/04/2024')")
        Exec(cs, "update setupsystem set emailreqstatus=@p0, emailreqstatussubject=@p1, emailreqrecstatus=@p2, emailreqrecstatussubject=@p3",
             "Sup {SupervisorID}: {ReqCode} {ReqStatus} {PrefString} {ApprovalList} {PrintReq}", "Status {ReqCode} {ReqDescr}",
             "Rec {Recruiter}: {ReqCode} {PrefString}", "Rec status {ReqCode} {Supervisor}")
        Exec(cs, "update login set reqapprovalpref='END' where userid='BOB'")
        Using c = Open(cs)
            AllCRFunctions.EmailReqApprovalsToSupervisor("R100", c, cs)
            AllCRFunctions.EmailReqApprovalsToRecruiter2("R100", c, cs)
        End Using
        Dim sup = OneMail(Addr("BOB", tag))
        Assert.Contains("Subject: Status R100 Welder", sup)
        Assert.Contains("Sup BOB: R100 Open You are currently configured to receive only the final", sup)
        Assert.Contains("ChangeReqApprovalPref.aspx?uniqueid=pw&pref=ALL&userid=BOB", sup)
        Assert.Contains(">Ann Approver</span></TD><TD align=center  valign=top><span style=""font-family: verdana; font-size: 8pt"">3/4/2024</span></TD><TD align=center valign=top><span style=""font-family: verdana; font-size: 8pt"">Approved<", sup)
        Assert.Contains("http://jobs.example.test/ReqPrint.aspx?adata=", sup)
        Dim rec = OneMail(Addr("RITA", tag))
        Assert.Contains("Subject: Rec status R100 Bob Boss", rec)
        Assert.Contains("Rec Rita Recruiter: R100 You are currently configured to receive a requisition approval notification email after every", rec)
        Assert.Contains("pref=END&userid=RITA", rec)
        Assert.Equal({Addr("BOB", tag) & "|SYSTEM", Addr("RITA", tag) & "|SYSTEM"}, Rows(cs, "select sentto,userid from emaillog order by sentto"))
    End Sub

    <Fact>
    Public Sub Status_mails_without_templates_use_the_built_in_text()
        Dim tag = "", cs = NewShop(tag)
        Exec(cs, "insert reqapproval(code,approvalname,approvalorder,done) values('R100','ANN',1,'NO')")
        Using c = Open(cs)
            AllCRFunctions.EmailReqApprovalsToSupervisor("R100", c, cs)
            AllCRFunctions.EmailReqApprovalsToRecruiter2("R100", c, cs)
            AllCRFunctions.EmailReqApprovalsToSupervisor("R999", c, cs)
        End Using
        Dim sup = OneMail(Addr("BOB", tag))
        Assert.Contains("Subject: Requisition Approval - R100: Welder", sup)
        Assert.Contains("requisition R100 (You are the supervisor assigned to this req)", sup)
        Assert.Contains(">Disapproved<", sup)
        Assert.Contains("requisition R100 (You are the recruiter assigned to this req)", OneMail(Addr("RITA", tag)))
        Assert.Equal(2, Rows(cs, "select * from emaillog").Count)
        Assert.Equal("", AllCRFunctions.ReqStatusEmail("R999", cs))
        Assert.Equal("", AllCRFunctions.ReqRecStatusEmailSubject("R999", cs))
    End Sub
End Class
