Imports System.Security.Cryptography

''' <summary>
''' Tests the merge functions that replace {Field} placeholders with applicant, requisition, offer
''' and interview data from a NewShop database, and those that detect or blank out each family of
''' placeholders.
''' </summary>
Public Class MergeTests
    ''' <summary>
    ''' This is the same site NewShop stores as crlink, so links built from either match the
    ''' assertions.
    ''' </summary>
    Private Const Link = "http://jobs.example.test/"

    ''' <summary>The pairs an adata link carries, read back with the key FindQKey gives (setupsystem.installcode).</summary>
    Private Shared Function Adata(ByVal merged As String, ByVal installCode As String) As String
        ' Takes the adata query value and maps URL-safe Base64 back to standard Base64 (- to +, _
        ' to /).
        Dim b64 = Text.RegularExpressions.Regex.Match(merged, "adata=([-_\w]+)").Groups(1).Value.Replace("-"c, "+"c).Replace("_"c, "/"c)
        ' Restores the dropped = padding by rounding the length up to a multiple of four; a
        ' 22-character value gets two = signs to reach 24.
        Dim data = Convert.FromBase64String(b64.PadRight(((b64.Length + 3) \ 4) * 4, "="c))
        Using aes As Aes = Aes.Create(), sha = SHA256.Create()
            ' The AES key is the SHA-256 hash of the install code's UTF-8 bytes, which is IC-1 as
            ' NewShop inserts it into setupsystem.
            aes.Key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(installCode))
            ' The first 16 bytes are the IV. The rest is ciphertext, decrypted with Aes.Create's
            ' default CBC mode and PKCS7 padding and read as UTF-8.
            aes.IV = data.Take(16).ToArray()
            Return Text.Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
        End Using
    End Function

    <Fact>
    Public Sub ReplaceAppFields_fills_applicant_fields_and_links()
        ' NewShop fills tag through its ByRef parameter, so tag is declared first in the same Dim.
        Dim tag = "", cs = NewShop(tag)
        Exec(cs, "insert codetables(code,descr,wtable) values('NEW','New applicant','ST')")
        Exec(cs, "insert codetables(code,descr,wtable) values('A','Alpha','A1')")
        ' misc1 holds a code that codetables turns into Alpha for {AMisc1}, misc2 is merged as
        ' plain text, and the deltekcostpoint row supplies {CPEmpID}.
        Exec(cs, "update applicant set misc1='A', misc2='free text', resumefiletype='PDF'")
        Exec(cs, "insert deltekcostpoint(applnum,employeeid) values(1,'E7')")
        Dim merged = MergeFunctions.ReplaceAppFields("Dear {FirstLast} ({Applnum}) {Email} {HPhone} {Status} {AMisc1}/{Misc2} {CPEmpID} {Application} {ResumeFile}", "1", Link, "BOB", cs)
        ' The email becomes a mailto anchor, the ten digits are formatted as a phone number, and
        ' status code NEW shows as its codetables description.
        Assert.StartsWith("Dear Jane Doe (1) <A href=""mailto: jane@example.test"">jane@example.test</A> (512) 555-1234 New applicant Alpha/free text E7 <a href=""http://jobs.example.test/AppPrint.aspx?dbase=", merged)
        Assert.Contains("""http://jobs.example.test/AppResumeFileRemote.aspx?dbase=", merged)
        ' The application link's encrypted adata carries the applicant number and the user who
        ' asked for the merge.
        Assert.Equal("applnum=1&userid=BOB", Adata(merged, "IC-1"))
        ' Once BOB's login group has printapp N, {Application} is expected to merge to nothing.
        Exec(cs, "insert logingroup(groupname,printapp) values('LIMITED','N')")
        Exec(cs, "update login set logingroup='LIMITED' where userid='BOB'")
        Assert.Equal("Jane .", MergeFunctions.ReplaceAppFields("{FirstName} {Application}.", "1", Link, "BOB", cs))
        ' With an empty link, {ResumeFile} and {ScoreReport} also come out empty.
        Assert.Equal("Doe  ", MergeFunctions.ReplaceAppFields("{LastName} {ResumeFile} {ScoreReport}", "1", "", "ANN", cs))
        ' For an applicant that does not exist, the template comes back unchanged.
        Assert.Equal("{FirstName} {ResumeFile}", MergeFunctions.ReplaceAppFields("{FirstName} {ResumeFile}", "99", Link, "BOB", cs))
    End Sub

    <Fact>
    Public Sub ReplaceReqFields_fills_req_fields_and_the_latest_note()
        Dim tag = "", cs = NewShop(tag)
        Exec(cs, "update requisition set misc1='M1 text'")
        Exec(cs, "insert codetables(code,descr,wtable) values('N1','Budget','N2')")
        Exec(cs, "insert reqnote(code,notetype,note) values('R100','N1','first')")
        Exec(cs, "insert reqnote(code,notetype,note) values('R100','N1','latest')")
        Exec(cs, "insert appreq(applnum,reqcode,assigndate) values(1,'R100','03/02/2024')")
        Const text = "{ReqCode} {ReqDescr} {Recruiter}/{Supervisor} {ReqStatus} {FromSal}-{ToSal} {RMisc1} {ReqNote:N1} {PrintReq}"
        ' The code is passed in lower case yet merges as R100, and {ReqNote:N1} takes the later of
        ' the two N1 notes.
        Dim merged = MergeFunctions.ReplaceReqFields(text, "r100", Link, "ANN", cs)
        Assert.StartsWith("R100 Welder Rita Recruiter/Bob Boss Open 40000-50000 M1 text latest <a href=""http://jobs.example.test/ReqPrint.aspx?adata=", merged)
        Assert.Equal("req=R100&userid=ANN", Adata(merged, "IC-1"))
        ' For an unknown requisition the plain fields go blank, {ReqNote:N1} stays as written, and
        ' {PrintReq} is empty.
        Assert.Equal("  /  -  {ReqNote:N1} ", MergeFunctions.ReplaceReqFields(text, "R999", Link, "ANN", cs))
        Using c = Open(cs)
            ' With an empty link, ReplaceReqFieldsOnly leaves {PrintReq} empty and reads through
            ' the given open connection.
            Assert.Equal("R100 Welder Rita Recruiter/Bob Boss Open 40000-50000 M1 text latest ", MergeFunctions.ReplaceReqFieldsOnly(text, "R100", "", "ANN", cs, c))
            ' {AssignDate} comes from the appreq row as a short date. With an empty requisition
            ' code the placeholder is left as is.
            Assert.Equal("On 3/2/2024", MergeFunctions.ReplaceAppReqFields("On {AssignDate}", "1", "r100", c))
            Assert.Equal("On {AssignDate}", MergeFunctions.ReplaceAppReqFields("On {AssignDate}", "1", "", c))
        End Using
    End Sub

    <Fact>
    Public Sub ReplaceOfferFields_fills_the_offer_and_its_req()
        Dim tag = "", cs = NewShop(tag)
        Exec(cs, "insert offerletter(applnum,offerreq,startdate,startingsal,expires,offernote) values(1,'R100','04/01/2024','55000','03/20/2024','Good fit')")
        Const text = "{OfferReq} {OfferSal} {OfferStart} ({OfferStartLong}, {OfferStartDOW}) until {OfferExpires}: {OfferNote}"
        ' {OfferStartLong} and {OfferStartDOW} are the long date and the weekday name of the start
        ' date.
        Assert.Equal("R100 55000 4/1/2024 (Monday, April 1, 2024, Monday) until 3/20/2024: Good fit", MergeFunctions.ReplaceOfferFields(text, "1", "R100", Link, "ANN", cs))
        ' If the requisition code does not match the offer, every offer field merges to empty.
        Assert.Equal("   (, ) until : ", MergeFunctions.ReplaceOfferFields(text, "1", "R999", Link, "ANN", cs))
        Exec(cs, "insert offerletter(applnum,offerreq,startingsal) values(2,'R100','60000')")
        ' An offer without a start date gives empty start, long-date and weekday fields.
        Assert.Equal("60000  (, )", MergeFunctions.ReplaceOfferFields("{OfferSal} {OfferStart} ({OfferStartLong}, {OfferStartDOW})", "2", "R100", Link, "ANN", cs))
        ' ReplaceOfferFieldsAndReq takes the requisition from the offer row itself, so requisition
        ' fields merge next to the offer fields.
        Assert.Equal("55000 for Welder (Rita Recruiter)", MergeFunctions.ReplaceOfferFieldsAndReq("{OfferSal} for {ReqDescr} ({Recruiter})", "1", Link, "ANN", cs))
    End Sub

    <Fact>
    Public Sub ReplaceInviteFields_fills_the_interview_and_its_evaluation_link()
        Dim tag = "", cs = NewShop(tag)
        Exec(cs, "insert invite(applnum,invitedate,invitetime,location,duration,tosee,reqcode,requestedby,comments) values(1,'03/15/2024','10:00 AM','Room 4','2','BOB','R100','CARL','Bring ID')")
        Const text = "{IntDate} {IntTime} at {IntLocation} for {IntDuration} with {Interviewer} on {IntReq} {IntReqDescr}: {IntNote} {IntEvalLink}"
        Dim merged = MergeFunctions.ReplaceInviteFields(text, "1", Link, "ANN", cs)
        ' " Hours" is appended to the duration, and the interviewer id tosee appears as the user's
        ' name.
        Assert.StartsWith("3/15/2024 10:00 AM at Room 4 for 2 Hours with Bob Boss on R100 Welder: Bring ID <a href=""http://jobs.example.test/InterviewEvalForm.aspx?adata=", merged)
        ' The evaluation link encrypts the applicant, the requester (sentby), the interviewer and
        ' seq 1.
        Assert.Equal("applnum=1&sentby=CARL&tosee=BOB&seq=1", Adata(merged, "IC-1"))
        ' Only the first 60 characters are compared, which end before the encrypted link.
        Assert.Equal(merged.Substring(0, 60), MergeFunctions.ReplaceInviteFieldsUseSeq(text, "1", Link, "ANN", cs).Substring(0, 60))
        ' An empty applicant number returns the text untouched.
        Assert.Equal(text, MergeFunctions.ReplaceInviteFieldsUseSeq(text, "", Link, "ANN", cs))
        ' For an unknown applicant the interview fields are blank, but an evaluation link is still
        ' appended.
        Assert.StartsWith("  at  for  with  on  :  <a href=", MergeFunctions.ReplaceInviteFields(text, "99", Link, "ANN", cs))
    End Sub

    <Fact>
    Public Sub Contains_and_BlankOut_work_on_their_own_placeholders()
        ' Each Contains function answers only for its own family; {Position} and {ReqFuncTitle}
        ' count as requisition fields.
        Assert.True(MergeFunctions.ContainsInviteMergeFields("at {IntLocation}"))
        Assert.False(MergeFunctions.ContainsInviteMergeFields("at {ReqCode}"))
        Assert.True(MergeFunctions.ContainsReqMergeFields("for {Position}"))
        Assert.True(MergeFunctions.ContainsReqMergeFields("as {ReqFuncTitle}"))
        Assert.False(MergeFunctions.ContainsReqMergeFields("for {OfferSal}"))
        Assert.True(MergeFunctions.ContainsOfferMergeFields("at {OfferSal}"))
        Assert.False(MergeFunctions.ContainsOfferMergeFields("at {IntDate}"))
        ' App placeholders, including numbered misc ones, are removed, vbCrLf becomes <BR>, and
        ' {ReqCode} is kept for the requisition pass.
        Assert.Equal("a<BR>b {ReqCode}", MergeFunctions.BlankOutAppFields("a{FirstName}" & vbCrLf & "b{AMisc12} {ReqCode}"))
        ' Each BlankOut removes only its own family and keeps the other placeholders for a later
        ' pass.
        Assert.Equal("ab {OfferSal}", MergeFunctions.BlankOutReqFields("a{ReqCode}b{RMisc20} {OfferSal}"))
        Assert.Equal("ab {IntDate}", MergeFunctions.BlankOutOfferFields("a{OfferSal}b{OfferReqSup} {IntDate}"))
        Assert.Equal("ab {FirstName}", MergeFunctions.BlankOutInviteFields("a{IntDate}b{IntNote} {FirstName}"))
    End Sub
End Class
