''' <summary>
''' Exercises the routing notification builders. The body and subject come from the setupsystem
''' templates when these are set, and from built-in text otherwise. Tokens are filled from the
''' routing row, the applicant, the requisition, login display names and notes. Each builder has a
''' connection-string form and a Con form taking open connections, and both are expected to give
''' identical output. The status list becomes response links limited to statuses the routed-to login
''' may set, and a routing sequence with no row yields an empty string.
''' </summary>
Public Class RoutingMailTests
    ' Routing 1 sends applicant 1 (appreq status INT on R100) from CARL to BOB, a recruiter, so the
    ' response links list only the statuses whose n1 allows recruiters (NEW, not INT).
    Private Shared Function NewRouting(ByRef tag As String) As String
        Dim cs = NewShop(tag)
        Exec(cs, "insert codetables(code,descr,wtable,n1) values('NEW','New applicant','ST','1')")
        Exec(cs, "insert codetables(code,descr,wtable,n1) values('INT','Interview','ST','2')")
        ' These notes fill the {App Note:NT1} and {Req Note:N1} tokens in the first test; NT1 is
        ' listed under NT and N1 under N2.
        Exec(cs, "insert codetables(code,descr,wtable) values('NT1','Phone screen','NT')")
        Exec(cs, "insert codetables(code,descr,wtable) values('N1','Budget','N2')")
        Exec(cs, "insert appnote(applnum,notetype,note) values(1,'NT1','Called')")
        Exec(cs, "insert reqnote(code,notetype,note) values('R100','N1','Funded')")
        Exec(cs, "insert appreq(applnum,reqcode,status) values(1,'R100','INT')")
        Exec(cs, "insert routing(applnum,code,routeto,routedby,comments,routedate) values(1,'R100','BOB','CARL','Please review','03/05/2024')")
        Exec(cs, "update login set recruiter='Y' where userid='BOB'")
        Return cs
    End Function

    <Fact>
    Public Sub RoutingEmail_and_subjects_fill_the_templates()
        Dim tag = "", cs = NewRouting(tag)
        Exec(cs, "update setupsystem set emailrouting=@p0, emailroutingsubject=@p1",
             "Routed {FirstLast} to {RouteTo} from {RouteFrom} on {ReqCode} {ReqDescr}:" & vbCrLf & "{Status} / {ReqStatus} {RouteNote} {App Note:NT1} {Req Note:N1} {StatusList}",
             "Route: {LastFirst} {ReqCode} {RouteTo} {RouteNote}")
        ' The template's line break becomes <BR> and the route note is wrapped in red.
        ' {StatusList} expands to a single link with an encoded adata query, for NEW only.
        Dim expected = "^<HTML><BODY>Routed Jane Doe to Bob Boss from Carl Creator on R100 Welder:<BR>New applicant / Interview <font color=red>Please review</font> Called Funded " &
                       "<a href=""http://jobs.example.test/AckRoutingFromEmail15.aspx\?adata=[-_\w]+"" TARGET=\w+>New applicant</A><BR></BODY></HTML>$"
        Assert.Matches(expected, AllCRFunctions.RoutingEmail("1", "1", "Jane Doe", "R100", "Carl", cs, "BOB", "carl@example.test", "", "Y", False))
        Using c = Open(cs), c2 = Open(cs), c3 = Open(cs)
            Assert.Matches(expected, AllCRFunctions.RoutingEmailCon("1", "1", "Jane Doe", "R100", "Carl", cs, c, c2, c3, "BOB", "carl@example.test", "", "Y", False))
            ' With no response address and the flag set to N, {StatusList} produces nothing, so
            ' the body ends right after the notes.
            Assert.EndsWith("Called Funded </BODY></HTML>", AllCRFunctions.RoutingEmailCon("1", "1", "Jane Doe", "R100", "Carl", cs, c, c2, c3, "BOB", "", "", "N", False))
            ' {LastFirst} turns the passed first-last name into last, first. {RouteTo} shows the
            ' routed-to login's display name rather than its userid.
            Assert.Equal("Route: Doe, Jane R100 Bob Boss Please review", AllCRFunctions.RoutingEmailSubjectCon("1", "1", "Jane Doe", "R100", "Carl", c, c2, "BOB", "", ""))
        End Using
        Assert.Equal("Route: Doe, Jane R100 Bob Boss Please review", AllCRFunctions.RoutingEmailSubject("1", "1", "Jane Doe", "R100", "Carl", cs, "BOB", "", ""))
    End Sub

    <Fact>
    Public Sub Routing_without_templates_gives_the_built_in_text_and_no_row_gives_nothing()
        Dim tag = "", cs = NewRouting(tag)
        Dim body = AllCRFunctions.RoutingEmail("1", "1", "Jane Doe", "R100", "Carl", cs, "BOB", "carl@example.test", "Look", "Y", False)
        ' Without templates the body is a fixed HTML table. It says who routed whom, gives the
        ' requisition code and description, and shows the route note in red.
        Assert.StartsWith("<body><form name=frmCR><table width=750px><TR><TD><B>Carl</B> has routed the resume of applicant <B>Jane Doe</B> to your attention regarding requisition <B>R100: Welder</B>.<BR><BR></TD></TR><TR><TD><font color=red>Look</font></TD></TR>", body)
        Assert.Matches("AckRoutingFromEmail15.aspx\?adata=[-_\w]+"" TARGET=\w+>New applicant</A><BR></TD></TR><TR><TD><HR noshade color=""black""></TD></TR><TR><TD>Resume text</TD></TR></table></form></body>$", body)
        Using c = Open(cs), c2 = Open(cs), c3 = Open(cs)
            ' A blank requisition code with the final flag True drops the requisition wording. The
            ' link then carries its values as a plain query string instead of the encoded adata.
            Dim generic = AllCRFunctions.RoutingEmailCon("1", "1", "Jane Doe", "", "Carl", cs, c, c2, c3, "BOB", "carl@example.test", "", "Y", True)
            Assert.Contains("<B>Jane Doe</B> to your attention.<BR><BR></TD></TR><TR><TD>&nbsp;</TD></TR>", generic)
            Assert.Matches("AckRoutingFromEmail15.aspx\?dbase=\w+&req=&seq=1&applnum=1&routeto=BOB&responseemail=carl@example.test&status=NEW"" TARGET=\w+>New applicant<", generic)
            ' The built-in subject is "Applicant Routing - " followed by the reversed name.
            Assert.Equal("Applicant Routing - Doe, Jane", AllCRFunctions.RoutingEmailSubjectCon("1", "1", "Jane Doe", "", "Carl", c, c2, "BOB", "", ""))
            ' Routing sequence 9 has no row, so body and subject are both empty; a blank sequence
            ' further down behaves the same.
            Assert.Equal("", AllCRFunctions.RoutingEmailCon("9", "1", "Jane Doe", "R100", "Carl", cs, c, c2, c3, "BOB", "", "", "Y", False))
            Assert.Equal("", AllCRFunctions.RoutingEmailSubjectCon("9", "1", "Jane Doe", "R100", "Carl", c, c2, "BOB", "", ""))
        End Using
        Assert.Equal("Applicant Routing - Doe, Jane", AllCRFunctions.RoutingEmailSubject("1", "1", "Jane Doe", "R100", "Carl", cs, "BOB", "", ""))
        Assert.Equal("", AllCRFunctions.RoutingEmail("9", "1", "Jane Doe", "R100", "Carl", cs, "BOB", "", "", "Y", False))
        Assert.Equal("", AllCRFunctions.RoutingEmail("", "1", "Jane Doe", "R100", "Carl", cs, "BOB", "", "", "Y", False))
        Assert.Equal("", AllCRFunctions.RoutingEmailSubject("9", "1", "Jane Doe", "R100", "Carl", cs, "BOB", "", ""))
    End Sub

    <Fact>
    Public Sub AddToEmails_adds_each_semicolon_separated_address()
        Dim msg As New Net.Mail.MailMessage
        ' Addresses are split on semicolons and trimmed, and the To list keeps their order.
        AllCRFunctions.AddToEmails(msg, "a@example.test; b@example.test;c@example.test", "")
        Assert.Equal("a@example.test, b@example.test, c@example.test", msg.To.ToString())
        ' A blank string adds no address, so the count stays at three.
        AllCRFunctions.AddToEmails(msg, " ", "")
        Assert.Equal(3, msg.To.Count)
    End Sub
End Class
