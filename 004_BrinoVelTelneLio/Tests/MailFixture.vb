Imports System.IO

''' <summary>
''' Data the mail and merge tests share: a new database whose setup table points at the test SMTP
''' server (links under http://jobs.example.test/), users BOB (supervisor), ANN, RITA (recruiter)
''' and CARL (creator) with addresses unique to the test, requisition R100 (status O = Open) and
''' applicant 1 (Jane Doe).
''' </summary>
Friend Module MailFixture
    Friend Function NewShop(ByRef tag As String) As String
        tag = Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim cs = NewDatabase()
        UseTestMail(cs, Addr("HR", tag))
        Exec(cs, "update setup set crlink='http://jobs.example.test'")
        Exec(cs, "insert setupsystem(installcode) values('IC-1')")
        For Each u In {"BOB|Bob Boss", "ANN|Ann Approver", "RITA|Rita Recruiter", "CARL|Carl Creator"}
            Dim p = u.Split("|"c)
            Exec(cs, "insert login(userid,username,email,pwd) values(@p0,@p1,@p2,'pw')", p(0), p(1), Addr(p(0), tag))
        Next
        Exec(cs, "insert codetables(code,descr,wtable) values('O','Open','RS')")
        Exec(cs, "insert requisition(code,descr,recruiter,supervisor,status,createdby,opendate,fromsalary,tosalary,jobdesc) values('R100','Welder','RITA','BOB','O','CARL','03/01/2024','40000','50000','Welds things')")
        Exec(cs, "insert applicant(lastname,firstname,email,homecity,homestate,homezip,homephone,resume,status) values('Doe','Jane','jane@example.test','Austin','TX','78701','5125551234','Resume text','NEW')")
        Return cs
    End Function

    Friend Function Addr(ByVal user As String, ByVal tag As String) As String
        Return user.ToLower() & "-" & tag & "@example.test"
    End Function

    ''' <summary>The one message received for the address (fails when there is not exactly one).</summary>
    Friend Function OneMail(ByVal address As String) As String
        Return Assert.Single(MailTo(address))
    End Function

    ''' <summary>A folder holding images/EmailAccept.jpg, for the image-link branch of the approval mails.</summary>
    Friend Function ImageFolder() As String
        Dim d = Path.Combine(Path.GetTempPath(), "img" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(d, "images"))
        File.WriteAllBytes(Path.Combine(d, "images", "EmailAccept.jpg"), {0})
        Return d
    End Function
End Module
