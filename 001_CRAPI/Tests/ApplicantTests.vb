Imports System.Xml.Linq
Imports System.Xml.XPath
Imports CRAPI
Imports P = CRAPI.CRApplicants.PrimaryType
Imports YN = CRAPI.CRApplicants.YesNo

''' <summary>
''' Each test starts from its own new database through NewAuth, so the first applicant added in a
''' test is always number 1 and numbers then count up from there.
''' </summary>
Public Class ApplicantTests
    ''' <summary>
    ''' Passes fixed values for every AddApplicant argument; only the status and the requisition
    ''' code change per call. On success the method returns the new applicant number as text. The
    ''' phone and SSN are given formatted, so the tests can check how they are stored.
    ''' </summary>
    Private Shared Function AddAnn(ByVal a As CRApplicants, ByVal auth As String, Optional ByVal status As String = "", Optional ByVal req As String = "") As String
        Return a.AddApplicant("04/01/2024", status, "", "Ann", "B", "Lee", "1 Main St", "", "Springfield", "IL", "62701", "US", "(217) 555-0101", "", "", "ann@example.test", "", P.Home, P.Work, "", "N", "W", "F", "123-45-6789", "Resume text", "Dear", "ann", "1234", "WEB", req, auth)
    End Function

    <Fact>
    Public Sub AddApplicant_StoresTheApplicantAndItsHistory_AndNeedsBothNames()
        Dim con As String = Nothing, auth = NewAuth(con), a As New CRApplicants
        Assert.Equal("1", AddAnn(a, auth))
        ' The stored row keeps digits only: "(217) 555-0101" becomes 2175550101 and "123-45-6789"
        ' becomes 123456789. The blank status becomes NEW, P.Home and P.Work are stored as H and
        ' W, and changedby is API.
        Assert.Equal(1, CountRows(con, "applicant where applnum=1 and status='NEW' and statusdate='04/01/2024' and homephone='2175550101' and ssn='123456789' and primaryemail='H' and primaryphone='W' and changedby='API'"))
        Assert.Equal(1, CountRows(con, "apphistory where applnum=1 and histtype='Applicant added'"))
        ' No requisition was given, so no applicant-requisition link is made.
        Assert.Equal(0, CountRows(con, "appreq"))
        ' A first name of a single space counts as blank, so the name is trimmed before it is
        ' checked.
        Assert.Equal("First Name cannot be blank", a.AddApplicant("", "", "", " ", "", "Lee", "", "", "", "", "", "", "", "", "", "", "", P.Home, P.Home, "", "", "", "", "", "", "", "", "", "", "", auth))
        Assert.Equal("Last Name cannot be blank", a.AddApplicant("", "", "", "Ann", "", "", "", "", "", "", "", "", "", "", "", "", "", P.Home, P.Home, "", "", "", "", "", "", "", "", "", "", "", auth))
    End Sub

    <Fact>
    Public Sub AddApplicant_WithARequisition_AssignsItAndCopiesItsQuestions()
        Dim con As String = Nothing, auth = NewAuth(con), a As New CRApplicants
        TestEnv.Exec(con, "insert requisition(code,descr) values('R1','Developer')")
        ' Four question rows: R1 with qseq 7, R1 with qseq 9, R1 with no qseq, and R2 with qseq 5.
        ' Only the first two are expected to be copied.
        TestEnv.Exec(con, "insert reqquestions(code,qseq,qorder) values('R1',7,1); insert reqquestions(code,qseq,qorder) values('R1',9,2); insert reqquestions(code,qorder) values('R1',3); insert reqquestions(code,qseq,qorder) values('R2',5,1)")
        ' " r1 " is trimmed and upper-cased to match R1, and the status "screen" is stored on the
        ' link as SCREEN.
        Assert.Equal("1", AddAnn(a, auth, "screen", " r1 "))
        Assert.Equal(1, CountRows(con, "appreq where applnum=1 and reqcode='R1' and status='SCREEN' and assigndate='04/01/2024'"))
        ' The assignment also writes a history line on the requisition, with the name as "last,
        ' first".
        Assert.Equal(1, CountRows(con, "reqhistory where code='R1' and prettyhistory='Applicant Assigned (Lee, Ann)'"))
        ' Each copied question keeps its source qseq as oseq and points at the new link row
        ' through appreqseq.
        Assert.Equal(2, CountRows(con, "appreqquestions q join appreq r on q.appreqseq=r.seq where q.applnum=1 and q.oseq in (7,9)"))
        ' A total of two shows that neither R2's question nor the R1 row without a qseq was
        ' copied.
        Assert.Equal(2, CountRows(con, "appreqquestions"))
        ' A requisition that does not exist is not assigned.
        Assert.Equal("2", AddAnn(a, auth, "", "R9"))
        ' The R9 call still added applicant 2, but no link was made: the count stays at one.
        Assert.Equal(1, CountRows(con, "appreq"))
        ' Without a status the requisition link takes the applicant's default, NEW.
        Assert.Equal("3", AddAnn(a, auth, "", "R1"))
        Assert.Equal(1, CountRows(con, "appreq where applnum=3 and status='NEW'"))
    End Sub

    <Fact>
    Public Sub GetApplicantByApplnum_ReturnsTheApplicantWithEveryRecordAdded()
        Dim con As String = Nothing, auth = NewAuth(con), a As New CRApplicants
        ' A caption containing "&" checks that the XML output escapes it and gives it back
        ' unchanged.
        TestEnv.Exec(con, "insert setup(amisc1caption) values('Shirt & size')")
        ' The login and code rows let the output fill in the user name and the skill description.
        TestEnv.Exec(con, "insert login(userid,username) values('bob','Bob Smith')")
        TestEnv.Exec(con, "insert codetables(code,descr,wtable) values('PY','Python','SK')")
        Dim n = AddAnn(a, auth)
        Assert.Equal("Education record added successfully", a.AddApplicantEducation(n, "MIT", "BS", "CS", "3.8", YN.Yes, "2010", "4", "Cambridge", "MA", "Honors", auth))
        Assert.Equal("Previous Employment record added successfully", a.AddApplicantPreviousEmployment(n, "Initech", "Dev", "5551234", "2010", "2015", "40000", "55000", "YR", "Bill", "Software", "Austin", "TX", "n", "Moved", "Coding", YN.No, auth))
        Assert.Equal("Skill record added successfully", a.AddApplicantSkill(n, "PY", 3.5D, "Scripts", auth))
        ' "not a date" as the investigation date does not stop the add; the output later shows
        ' that field empty.
        Assert.Equal("Security Clearance record added successfully", a.AddApplicantSecurityClearance(n, "DOD", 2D, YN.Yes, "01/01/2012", "01/01/2017", "not a date", "SSBI", "ok", auth))
        Assert.Equal("Military History record added successfully", a.AddApplicantMilitaryHistory(n, "Navy", "LT", "01/01/2000", "01/01/2004", "N123", "Sonar", YN.No, "Honorable", auth))
        ' The note text contains "]]>", so the returned XML must still parse and give the text
        ' back exactly.
        Assert.Equal("Note added successfully", a.AddApplicantNote(n, "PH", "04/02/2024", "", "bob", "Phone screen: a[1]]>b", auth))
        Assert.Equal("History record added successfully", a.AddApplicantHistory(n, "R1", "INT", "04/03/2024", "Interviewed", auth))
        Assert.Equal(1, CountRows(con, "apphistory where applnum=1 and reqcode='R1' and statuscode='INT' and histdate='04/03/2024' and prettyhistory='Interviewed'"))

        ' The result is a string of XML; the applicant is read from the root's Applicant element.
        Dim x = a.GetApplicantByApplnum(1, auth)
        Dim app = XDocument.Parse(x).Root.Element("Applicant")
        ' v joins the values of all matching elements with "|" in document order, so one assertion
        ' checks several fields at once.
        Dim v = Function(path As String) String.Join("|", app.XPathSelectElements(path).Select(Function(e) e.Value))
        ' The phone and SSN come back formatted, although they are stored as digits only.
        Assert.Equal("Ann|Lee|NEW|(217) 555-0101|123-45-6789|Resume text", v("PrimaryInformation/*[self::FirstName or self::LastName or self::Status or self::HomePhone or self::SSN or self::Resume]"))
        Assert.Equal("Shirt & size", app.Element("PrimaryInformation").Element("Misc1").Attribute("caption").Value)
        Assert.Equal("MIT|BS|CS|Y|Honors", v("EducationHistory/Education/*[self::School or self::Degree or self::Major or self::Graduated or self::Note]"))
        Assert.Equal("Initech|55000|N|Moved", v("PreviousEmploymentHistory/PreviousEmployment/*[self::Employer or self::EndSalary or self::CanContact or self::LeaveReason]"))
        ' Skill output is the code, its description from codetables, the years as 3.5, and the
        ' note.
        Assert.Equal("PY|Python|3.5|Scripts", v("Skills/Skill/*"))
        ' Dates come back without leading zeros: 01/01/2000 becomes 1/1/2000.
        Assert.Equal("Navy|LT|1/1/2000|N|Honorable", v("MilitaryHistory/Military/*[self::Branch or self::Rank or self::DateEntered or self::Reserves or self::Note]"))
        ' Clearance type 2D is shown as "2", and the invalid investigation date is shown empty
        ' between the expiry date and Active.
        Assert.Equal("2|DOD|1/1/2017||Y", v("SecurityClearances/SecurityClearance/*[self::ClearanceType or self::Agency or self::DateExpires or self::InvestigationDate or self::Active]"))
        Assert.Equal("bob|Bob Smith|4/2/2024||PH|Phone screen: a[1]]>b", v("Notes/Note/*[not(self::NoteTypeDescr)]"))
        Assert.Equal("No Applicants Found", a.GetApplicantByApplnum(2, auth))
        ' Zero is refused as a missing number, while 2 is a well-formed number with no applicant
        ' behind it.
        Assert.Equal("No applicant number provided", a.GetApplicantByApplnum(0, auth))
    End Sub

    <Fact>
    Public Sub AddApplicantRecords_RefuseABadApplicantNumberOrMissingFields()
        Dim con As String = Nothing, auth = NewAuth(con), a As New CRApplicants
        ' "x" is not a number, so the call is refused before anything is written.
        Assert.Equal("Applicant number invalid", a.AddApplicantEducation("x", "MIT", "", "", "", YN.Yes, "", "", "", "", "", auth))
        Assert.Equal("School cannot be blank", a.AddApplicantEducation("1", " ", "", "", "", YN.Yes, "", "", "", "", "", auth))
        Assert.Equal("Applicant number invalid", a.AddApplicantPreviousEmployment("", "Initech", "", "", "", "", "", "", "", "", "", "", "", "", "", "", YN.No, auth))
        Assert.Equal("Employer cannot be blank", a.AddApplicantPreviousEmployment("1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", YN.No, auth))
        Assert.Equal("Skill cannot be blank", a.AddApplicantSkill("1", "", 1D, "", auth))
        Assert.Equal("Applicant number invalid", a.AddApplicantSecurityClearance("one", "DOD", 1D, YN.Yes, "", "", "", "", "", auth))
        Assert.Equal("Branch cannot be blank", a.AddApplicantMilitaryHistory("1", "", "", "", "", "", "", YN.No, "", auth))
        Assert.Equal("Note Type cannot be blank", a.AddApplicantNote("1", "", "", "", "bob", "n", auth))
        Assert.Equal("Note cannot be blank", a.AddApplicantNote("1", "PH", "", "", "bob", " ", auth))
        Assert.Equal("Date cannot be blank", a.AddApplicantHistory("1", "", "", "", "x", auth))
        Assert.Equal("History record cannot be blank", a.AddApplicantHistory("1", "", "", "04/03/2024", "", auth))
        ' A sum of zero over all seven tables shows that none of the refused calls wrote a row.
        Assert.Equal(0, CountRows(con, "education") + CountRows(con, "prevemp") + CountRows(con, "skills") + CountRows(con, "securityclearance") + CountRows(con, "militaryhistory") + CountRows(con, "appnote") + CountRows(con, "apphistory"))
    End Sub

    <Fact>
    Public Sub GetApplicantsByStatus_ReturnsTheApplicantsInAnyListedStatus()
        Dim con As String = Nothing, auth = NewAuth(con), a As New CRApplicants
        TestEnv.Exec(con, "insert setup(companyname) values('Acme')")
        For Each st In {"NEW", "HIRED", "OTHER"}
            ' Each applicant's status is also used as its last name; the three rows get numbers 1
            ' to 3.
            TestEnv.Exec(con, "insert applicant(firstname,lastname,status) values('A',@p0,@p0)", st)
        Next
        ' A lower-case, comma-separated list matches NEW and HIRED, so the status test ignores
        ' case. The OTHER applicant (3) is left out, and the results come in number order.
        Dim x = XDocument.Parse(a.GetApplicantsByStatus("new,hired", auth))
        Assert.Equal({"1", "2"}, x.Root.Elements("Applicant").Select(Function(e) e.Attribute("applnum").Value))
        Assert.Equal("No Applicants Found", a.GetApplicantsByStatus("withdrawn", auth))
        ' A list of only a space counts as empty.
        Assert.Equal("No statuses provided", a.GetApplicantsByStatus(" ", auth))
    End Sub

    <Fact>
    Public Sub GetApplicantsByReq_ReturnsTheApplicantsAssignedToIt()
        Dim con As String = Nothing, auth = NewAuth(con), a As New CRApplicants
        TestEnv.Exec(con, "insert setup(companyname) values('Acme')")
        For Each n In {"1", "2", "3"}
            TestEnv.Exec(con, "insert applicant(firstname,lastname) values('A',@p0)", n)
        Next
        ' The link for applicant 2 is stored as lower-case "r1 " with a trailing space. The query
        ' " r1" is still expected to match it, so both case and surrounding spaces are ignored.
        TestEnv.Exec(con, "insert appreq(applnum,reqcode) values(2,'r1 '); insert appreq(applnum,reqcode) values(3,'R2')")
        Dim x = XDocument.Parse(a.GetApplicantsByReq(" r1", auth))
        Assert.Equal({"2"}, x.Root.Elements("Applicant").Select(Function(e) e.Attribute("applnum").Value))
        Assert.Equal("No Applicants Found", a.GetApplicantsByReq("R3", auth))
        Assert.Equal("No requisition provided", a.GetApplicantsByReq("", auth))
    End Sub
End Class
