''' <summary>
''' Checks the offer-letter approval mails. NewOffer builds on NewShop an offer for applicant 1 on
''' R100 with four approval rows in three approval orders, and only the order-1 row is answered.
''' Each test then renders a body or subject, or sends mail, through AllCRFunctions. Bodies and
''' subjects come from setupsystem or standardcorrtemplates templates with merge fields, or from
''' built-in HTML when no template is stored. The sending tests read back the captured messages with
''' OneMail and MailTo, and the rows written to apphistory and emaillog.
''' </summary>
Public Class OfferLetterMailTests
    ' Offer 1 for applicant 1 on R100; approvals 1 ANN (order 1, approved), 2 BOB and 3 RITA (order 2), 4 CARL (order 3).
    Private Shared Function NewOffer(ByRef tag As String) As String
        Dim cs = NewShop(tag)
        ' CARL is the offer's requester, and the mails name CARL unless another requester id is
        ' passed.
        Exec(cs, "insert offerletter(applnum,offerreq,requestedby,startdate,startingsal,expires,offernote,daterequested) values(1,'R100','CARL','04/01/2024','55000','03/20/2024','Good fit','03/10/2024')")
        ' Only this order-1 approval is answered, so it is the only one shown as Approved in
        ' approver lists.
        Exec(cs, "insert offerletterapprovals(olseq,approver,approvalorder,response,approvaldate,approvalnote) values(1,'ANN',1,'YES','03/12/2024','ok by me')")
        ' BOB and RITA share order 2, which makes them the next group to mail after ANN; CARL at
        ' order 3 must wait.
        For Each a In {"BOB|2", "RITA|2", "CARL|3"}
            Exec(cs, "insert offerletterapprovals(olseq,approver,approvalorder,response) values(1,@p0,@p1,'')", a.Split("|"c)(0), CInt(a.Split("|"c)(1)))
        Next
        ' Every approval row gets requestedby CARL, which becomes {RequestedByID} and the emaillog
        ' user id.
        Exec(cs, "update offerletterapprovals set requestedby='CARL'")
        Return cs
    End Function

    <Fact>
    Public Sub OfferLetterEmail_and_subject_fill_the_templates()
        Dim tag = "", cs = NewOffer(tag)
        ' The ampersand checks that the offer note is HTML-encoded as &amp; inside the red font
        ' tag.
        Exec(cs, "update offerletter set offernote='Good fit & keen'")
        ' Templates in setupsystem replace the built-in body and subject. The {OfferDate...} parts
        ' are expected to come from the offer's start date.
        Exec(cs, "update setupsystem set emailolapproval=@p0, emailolapprovalsubject=@p1",
             "Offer for {FirstLast} ({Applnum}) on {ReqCode} {ReqDescr}: {OfferSal} from {OfferDateMonth}/{OfferDateDay}/{OfferDateYear}, ask {RequestedFrom} by {RequestedBy} {OfferNote} {AcceptDeny} {ApproverList}",
             "Offer: {LastFirst} {ReqCode} for {RequestedFromID} by {RequestedByID}")
        ' Approval seq 2 is BOB's row and Carl is the display name of the sender. The empty
        ' requester means the offer's own requester, CARL.
        Dim body = AllCRFunctions.OfferLetterEmail("2", "BOB", "Carl", cs, "", "/nowhere")
        ' The body is wrapped in HTML and BODY tags, and {AcceptDeny} becomes the encrypted
        ' approval link.
        Assert.StartsWith("<HTML><BODY>Offer for Jane Doe (1) on R100 Welder: 55000 from 4/1/2024, ask Bob Boss by Carl Creator <font color=red>Good fit &amp; keen</font> <a href=""http://jobs.example.test/ApproveOfferLetterFromEmail15.aspx?adata=", body)
        ' In the {ApproverList} table, an answered approval shows its date, Approved and its note,
        ' while an open one shows a blank date cell and Not Acknowledged.
        Assert.Contains(">Ann Approver</span></TD><TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">3/12/2024</span></TD><TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">Approved</span></TD><TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">ok by me<", body)
        Assert.Contains(">Bob Boss</span></TD><TD align=left>&nbsp;</TD><TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">Not Acknowledged<", body)
        ' Passing ANN as the requester puts ANN's name where the requester's name goes.
        Assert.Contains("by Ann Approver", AllCRFunctions.OfferLetterEmail("2", "BOB", "Carl", cs, "ANN", ImageFolder()))
        Assert.Equal("Offer: Doe, Jane R100 for BOB by CARL", AllCRFunctions.OfferLetterEmailSubject("2", "BOB", "Carl", cs, ""))
        Assert.Equal("Offer: Doe, Jane R100 for BOB by ANN", AllCRFunctions.OfferLetterEmailSubject("2", "BOB", "Carl", cs, "ANN"))
        ' An unknown approval seq gives an empty subject and body, and a blank offer seq gives an
        ' empty approver list.
        Assert.Equal("", AllCRFunctions.OfferLetterEmailSubject("99", "BOB", "Carl", cs, ""))
        Assert.Equal("", AllCRFunctions.OfferLetterEmail("99", "BOB", "Carl", cs, "", ""))
        Assert.Equal("", AllCRFunctions.GetOLApprovalList(" ", cs))
    End Sub

    <Fact>
    Public Sub OfferLetterEmail_without_templates_gives_the_built_in_text()
        Dim tag = "", cs = NewOffer(tag)
        ' With no templates the built-in HTML body is used, and with the image folder the accept
        ' link shows images/EmailAccept.jpg under the crlink site.
        Dim body = AllCRFunctions.OfferLetterEmail("2", "BOB", "Carl", cs, "", ImageFolder())
        Assert.StartsWith("<body><table width=750px><TR><TD colspan=4><B>Carl Creator</B> has requested an offer approval for applicant <B>Doe, Jane</B> regarding requisition <B>R100: Welder</B>.</TD></TR>", body)
        Assert.Contains("<img src=http://jobs.example.test/images/EmailAccept.jpg border=0></a>", body)
        Assert.Contains("<TD><B>Start Date</B></TD><TD>4/1/2024</TD><TD><B>Starting Salary</B></TD><TD>55000</TD>", body)
        ' When the offer has no requisition, the built-in text drops the clause about the
        ' requisition.
        Exec(cs, "update offerletter set offerreq=''")
        Assert.StartsWith("<body><table width=750px><TR><TD colspan=4><B>Ann Approver</B> has requested an offer approval for applicant <B>Doe, Jane</B>.</TD>", AllCRFunctions.OfferLetterEmail("2", "BOB", "Carl", cs, "ANN", ""))
        Assert.Equal("Offer Approval - Doe, Jane", AllCRFunctions.OfferLetterEmailSubject("2", "BOB", "Carl", cs, ""))
    End Sub

    <Fact>
    Public Sub EmailNextOLApprover_mails_the_next_group_and_writes_apphistory()
        Dim tag = "", cs = NewOffer(tag)
        Using c = Open(cs), c2 = Open(cs)
            ' A NO response is expected to send no mail and write no history.
            AllCRFunctions.EmailNextOLApprover("1", cs, c, c2, "Carl", "NO", New Hashtable, "ANN", "")
            Assert.Empty(Rows(cs, "select * from apphistory"))
            ' A YES response mails the next approval order, so BOB and RITA get one mail each,
            ' sent from ANN's address because ANN is the requester, and CARL gets none.
            AllCRFunctions.EmailNextOLApprover("1", cs, c, c2, "Carl", "YES", New Hashtable, "ANN", "")
        End Using
        For Each u In {"BOB", "RITA"}
            Dim m = OneMail(Addr(u, tag))
            Assert.Contains("From: " & Addr("ANN", tag), m)
            Assert.Contains("Subject: Offer Approval - Doe, Jane", m)
            Assert.Contains("<B>Ann Approver</B> has requested an offer approval for applicant <B>Doe, Jane</B>", m)
        Next
        Assert.Empty(MailTo(Addr("CARL", tag)))
        ' One apphistory row is expected for this step, naming Bob Boss, with the display name
        ' Carl as changedby.
        Assert.Equal({"1|R100|Offer approval sent to <B>Bob Boss</B> by <B>Carl</B> for req <B>R100: Welder</B>|Offer Letter approval sent to Bob Boss by Carl for req R100: Welder|Carl"},
                     Rows(cs, "select applnum,reqcode,histtype,prettyhistory,changedby from apphistory"))
        ' emaillog gets one row per recipient, stored under the approvals' requestedby, CARL.
        Assert.Equal({Addr("BOB", tag) & "|CARL", Addr("RITA", tag) & "|CARL"}, Rows(cs, "select sentto,userid from emaillog order by sentto"))
    End Sub

    <Fact>
    Public Sub Offer_status_mails_to_supervisor_and_recruiter()
        Dim tag = "", cs = NewOffer(tag)
        ' This standardcorrtemplates row supplies the supervisor's subject and body, and
        ' {PrefString} depends on the supervisor's offerapprovalpref.
        Exec(cs, "insert standardcorrtemplates(emailtype,emailsubject,emailtext) values('SUPERVISOROLNOTIFICATION','Offer {LastFirst} on {ReqCode}','{FirstLast} for {ReqDescr} at {OfferSal}. {PrefString} {ApproverList} {OfferNote}')")
        Exec(cs, "update offerletter set offernote='Good fit & keen'")
        ' With END, the supervisor's text says only the final notification is sent and includes a
        ' ChangeOfferApprovalPref link to switch to ALL.
        Exec(cs, "update login set offerapprovalpref='END' where userid='BOB'")
        Using c = Open(cs), c2 = Open(cs), c3 = Open(cs)
            ' The supervisor BOB and the recruiter RITA both come from requisition R100.
            AllCRFunctions.EmailOLApprovalsToSupervisor("1", c, c2, c3, cs)
            AllCRFunctions.EmailOLApprovalsToRecruiter("1", c, c2, c3, cs)
        End Using
        Dim sup = OneMail(Addr("BOB", tag))
        Assert.Contains("Subject: Offer Doe, Jane on R100", sup)
        Assert.Contains("Jane Doe for Welder at 55000. You are currently configured to receive only the final offer approval notification.", sup)
        Assert.Contains("ChangeOfferApprovalPref.aspx?uniqueid=pw&pref=ALL&userid=BOB", sup)
        Assert.Contains(">ok by me<", sup)
        Assert.Contains("<font color=red>Good fit &amp; keen</font>", sup)
        Dim rec = OneMail(Addr("RITA", tag))
        ' No recruiter template is stored, so the built-in subject and text are used.
        Assert.Contains("Subject: Offer Approval Notification", rec)
        Assert.Contains("the offer letter to Doe, Jane for requisition R100 (You are the recruiter assigned to this requisition)", rec)
        ' Both notices are logged under user SYSTEM rather than a requester.
        Assert.Equal({Addr("BOB", tag) & "|SYSTEM", Addr("RITA", tag) & "|SYSTEM"}, Rows(cs, "select sentto,userid from emaillog order by sentto"))
    End Sub
End Class
