Imports System.IO
Imports System.Web
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports CRAPI

''' <summary>
''' Each test gets a new database from NewAuth, so requisition codes never clash between tests.
''' </summary>
Public Class RequisitionTests
    ''' <summary>
    ''' Fixed arguments except code, description and status. The True/False flags and openings of 2
    ''' show up in the stored row as direct Y, exempt N, hot job Y, openings 2.
    ''' </summary>
    Private Shared Function AddReq(ByVal r As CRRequisitions, ByVal auth As String, ByVal code As String, ByVal descr As String, ByVal status As String) As String
        Return r.AddRequisition(code, descr, "01/02/2024", status, "", "", True, "E1", False, "FT", "FT", "O1", "", "", "", "", "bob", "sue", "50000", "60000", "G1", "NEW", "ENG", "Writes code", "VB", "Public text", "Other", "02/01/2024", "", "DEFAULT", True, 2, "bob", auth)
    End Function

    <Fact>
    Public Sub AddRequisition_StoresTheReqAndItsHistory_AndRefusesBadInput()
        Dim con As String = Nothing, auth = NewAuth(con), r As New CRRequisitions
        Assert.Equal("Requisition added successfully", AddReq(r, auth, "dev1", "O'Neil's team", "OPEN"))
        ' Both the status date and the close date are passed blank, and the stored row is expected
        ' to hold today's date in MM/dd/yyyy for both.
        Dim today = Date.Today.ToString("MM/dd/yyyy")
        ' "dev1" is stored upper-cased, and the apostrophes in the description are stored as
        ' given; they are doubled only inside this check's SQL literal.
        Assert.Equal(1, CountRows(con, "requisition where code='DEV1' and descr='O''Neil''s team' and opendate='01/02/2024' and statusdate=@p0 and closedate=@p0 and direct='Y' and exempt='N' and hotjob='Y' and openings=2 and recruiter='bob'", today))
        Assert.Equal(1, CountRows(con, "reqhistory where code='DEV1' and prettyhistory='Requisition added'"))
        ' " Dev1" is trimmed and upper-cased before the duplicate check, so it matches DEV1.
        Assert.Equal("A requisition already exists with this code", AddReq(r, auth, " Dev1", "x", "OPEN"))
        Assert.Equal("Code cannot be blank", AddReq(r, auth, " ", "x", "OPEN"))
        Assert.Equal("Description cannot be blank", AddReq(r, auth, "DEV2", "", "OPEN"))
        Assert.Equal("Status cannot be blank", AddReq(r, auth, "DEV2", "x", ""))
        ' None of the refused calls added a row.
        Assert.Equal(1, CountRows(con, "requisition"))
    End Sub

    <Fact>
    Public Sub GetAllRequisitions_ReturnsEachReqWithItsApproversNotesAndCosts()
        Dim con As String = Nothing, auth = NewAuth(con), r As New CRRequisitions
        ' With nothing added yet, the method returns this text rather than XML.
        Assert.Equal("No Requisitions Found", r.GetAllRequisitions(auth))
        TestEnv.Exec(con, "insert setup(rmisc1caption) values('Budget')")
        TestEnv.Exec(con, "insert login(userid,username) values('bob','Bob Smith'); insert login(userid,username) values('sue','Sue Jones')")
        ' The status and cost codes exist so the output can fill in their descriptions.
        TestEnv.Exec(con, "insert codetables(code,descr,wtable) values('OPEN','Open','RS'); insert codetables(code,descr,wtable) values('AD','Advert','RC')")
        AddReq(r, auth, "DEV1", "R&D Developer", "OPEN")
        ' The approval order "x" is not a number; the output later shows ApprovalOrder 1.
        Assert.Equal("Approver added successfully", r.AddRequisitionApprover("DEV1", "sue", "x", "please", False, auth))
        Assert.Equal("Note added successfully", r.AddRequisitionNote("DEV1", "GEN", "03/04/2024", "03/11/2024", "bob", "Called HM: a[1]]>b", auth))
        ' "$1,250.50" is read as 1250.5 and shown as 1250.5000. The next call's "lots" becomes
        ' 0.0000.
        Assert.Equal("Cost item added successfully", r.AddRequisitionCost("DEV1", "AD", "03/05/2024", "$1,250.50", "Job board", auth))
        Assert.Equal("Cost item added successfully", r.AddRequisitionCost("DEV1", "AD", "", "lots", "", auth))
        Assert.Equal("History record added successfully", r.AddRequisitionHistory("DEV1", "03/06/2024", "Posted", auth))
        Assert.Equal(1, CountRows(con, "reqhistory where code='DEV1' and histdate='03/06/2024' and prettyhistory='Posted' and changedby='API'"))

        Dim req = XDocument.Parse(r.GetAllRequisitions(auth)).Root.Element("Requisition")
        Dim v = Function(path As String) String.Join("|", req.XPathSelectElements(path).Select(Function(e) e.Value))
        Assert.Equal("DEV1", req.Attribute("code").Value)
        ' The open date 01/02/2024 comes back as 1/2/2024, the recruiter and supervisor names come
        ' from login, and the hot-job flag True is shown as FeaturedJob Y.
        Assert.Equal("R&D Developer|1/2/2024|OPEN|Open|Bob Smith|Sue Jones|Y", v("PrimaryInformation/*[self::ReqTitle or self::OpenDate or self::Status or self::StatusDescr or self::RecruiterName or self::SupervisorName or self::FeaturedJob]"))
        Assert.Equal("Budget", req.XPathSelectElement("PrimaryInformation/Misc1").Attribute("caption").Value)
        Assert.Equal("sue|Sue Jones|1|please", v("Approvers/Approver/*[self::UserID or self::UserName or self::ApprovalOrder or self::Note]"))
        ' The note text containing "]]>" comes back unchanged, after the user name, both dates and
        ' the type.
        Assert.Equal("bob|Bob Smith|3/4/2024|3/11/2024|GEN||Called HM: a[1]]>b", v("Notes/Note/*"))
        ' The second cost has no date, a zero amount and an empty note. Appending Cost[2]'s Note
        ' pins that empty value, which the first selector skips.
        Assert.Equal("AD|Advert|3/5/2024|1250.5000|AD|Advert||0.0000|", v("Costs/Cost/*[not(self::Note)]") & "|" & v("Costs/Cost[2]/Note"))
    End Sub

    <Fact>
    Public Sub AddRequisitionRecords_RefuseMissingFields()
        Dim con As String = Nothing, auth = NewAuth(con), r As New CRRequisitions
        ' No DEV1 requisition exists in this database, yet each call returns its field message,
        ' and a code of only a space counts as invalid.
        Assert.Equal("Requisition code invalid", r.AddRequisitionApprover(" ", "sue", "1", "", False, auth))
        Assert.Equal("Approver cannot be blank", r.AddRequisitionApprover("DEV1", "", "1", "", False, auth))
        Assert.Equal("Note Type cannot be blank", r.AddRequisitionNote("DEV1", "", "", "", "bob", "n", auth))
        Assert.Equal("Note cannot be blank", r.AddRequisitionNote("DEV1", "GEN", "", "", "bob", "", auth))
        Assert.Equal("Cost item cannot be blank", r.AddRequisitionCost("DEV1", "", "", "1", "", auth))
        Assert.Equal("Requisition code invalid", r.AddRequisitionHistory("", "03/06/2024", "x", auth))
        Assert.Equal("Date cannot be blank", r.AddRequisitionHistory("DEV1", "", "x", auth))
        Assert.Equal("History record cannot be blank", r.AddRequisitionHistory("DEV1", "03/06/2024", " ", auth))
        ' A zero sum shows that no refused call wrote to any of the four tables.
        Assert.Equal(0, CountRows(con, "reqapproval") + CountRows(con, "reqnote") + CountRows(con, "reqcosts") + CountRows(con, "reqhistory"))
    End Sub

    <Fact>
    Public Sub GetRequisitionsByStatus_ReturnsTheReqsInAnyListedStatus()
        Dim con As String = Nothing, auth = NewAuth(con), r As New CRRequisitions
        TestEnv.Exec(con, "insert setup(companyname) values('Acme')")
        For Each st In {"OPEN", "CLOSED", "HOLD"}
            ' Each requisition's code is "R" plus its status, e.g. ROPEN.
            TestEnv.Exec(con, "insert requisition(code,descr,status) values(@p0,'x',@p1)", "R" & st, st)
        Next
        ' A mixed-case list matches OPEN and CLOSED; HOLD is left out, and the results come in
        ' insertion order.
        Dim x = XDocument.Parse(r.GetRequisitionsByStatus("open,Closed", auth))
        Assert.Equal({"ROPEN", "RCLOSED"}, x.Root.Elements("Requisition").Select(Function(e) e.Attribute("code").Value))
        ' A status containing an apostrophe simply finds nothing.
        Assert.Equal("No Requisitions Found", r.GetRequisitionsByStatus("o'pen", auth))
        ' A blank list returns an empty string here, unlike the applicant search's message.
        Assert.Equal("", r.GetRequisitionsByStatus(" ", auth))
    End Sub

    <Fact>
    Public Sub AddRequisitionApprover_EmailsTheNextApproverWhenAsked()
        Dim con As String = Nothing, auth = NewAuth(con), r As New CRRequisitions
        ' A unique address means MailTo sees only this test's message.
        Dim sue = "sue-" & Guid.NewGuid().ToString("N") & "@example.test"
        TestEnv.UseTestMail(con, "hr@example.test")
        ' The approval template has {ReqCode}, {ReqDescr} and {Approver} placeholders; the mail
        ' check expects them filled with DEV1, the description and the approver's user name.
        TestEnv.Exec(con, "insert setupsystem(emailreqapproval) values('Please approve {ReqCode} ({ReqDescr}), {Approver}')")
        TestEnv.Exec(con, "insert login(userid,username,email) values('sue','Sue Jones',@p0)", sue)
        AddReq(r, auth, "DEV1", "Developer", "OPEN")
        ' The method reads the application folder from the request, as under ASP.NET.
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        ' The context exists only for this call and is cleared in Finally, so no later test sees
        ' it.
        HttpContext.Current = New HttpContext(New AppRequest())
        Try
            ' True asks for the approval email to be sent.
            Assert.Equal("Approver added successfully", r.AddRequisitionApprover("DEV1", "sue", "1", "", True, auth))
        Finally
            HttpContext.Current = Nothing
        End Try
        Assert.Contains("Please approve DEV1 (Developer), Sue Jones", Assert.Single(TestEnv.MailTo(sue)))
        ' Sending the email also writes a requisition history line naming the approver.
        Assert.Equal(1, CountRows(con, "reqhistory where prettyhistory='Approval email sent to Sue Jones'"))
    End Sub

    ''' <summary>A request to 001's application folder, outside a web server.</summary>
    Private Class AppRequest
        Inherits Hosting.SimpleWorkerRequest
        ''' <summary>
        ''' The src folder of the service; MapPath resolves every virtual path under it.
        ''' </summary>
        Private Shared ReadOnly Dir As String = Path.Combine(TestEnv.RepoRoot(), "001_CRAPI", "src")
        Sub New()
            ' The request is for CRRequisitions.asmx at "/", with an empty query; the page output
            ' goes to a StringWriter nobody reads.
            MyBase.New("/", Dir, "CRRequisitions.asmx", "", New StringWriter())
        End Sub
        Public Overrides Function MapPath(ByVal virtualPath As String) As String
            ' Joins the folder and the virtual path as text, so "/x" maps to the src folder
            ' followed by "/x".
            Return Dir & virtualPath
        End Function
    End Class
End Class
