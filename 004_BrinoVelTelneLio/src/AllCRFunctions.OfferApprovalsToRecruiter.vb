Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports TSHAK.Components


Partial Public Class AllCRFunctions

    ''' <summary>
    ''' Sends the recruiter of the offer's requisition one HTML mail about offer letter WhichSeq and
    ''' its approvals. One query on con reads the offer, its approvals, the requisition and the
    ''' applicant. The RECRUITEROLNOTIFICATION template is filled from the first row and sent
    ''' through SendCREmailCon with emaillog enabled. While appReader holds con, every further
    ''' lookup goes through con2 or con3, so those must be open connections separate from con.
    ''' Nothing is sent when the offer row, the recruiter or the recruiter's email is missing.
    ''' </summary>
    Public Shared Sub EmailOLApprovalsToRecruiter(ByVal WhichSeq As String, ByRef con As SqlConnection, ByRef con2 As SqlConnection, ByRef con3 As SqlConnection, ByVal ConString As String)

        ' Trim of Nothing gives an empty string, so a Nothing or blank seq also exits before any
        ' query.
        If Len(Trim(WhichSeq)) <= 0 Then Exit Sub

        Dim ApproversList As String
        ' The approver list is computed before appReader opens on con, because the reader keeps
        ' con occupied until it is closed at the end.
        ApproversList = GetOLApprovalListCon(WhichSeq, con, con2)

        Dim CRLink As String
        ' The base address for every link in the mail is read from setup on con, also before
        ' appReader opens.
        CRLink = FindSetupField("crlink", "setup", con, "")
        ' A trailing slash is ensured so page names can be appended directly; for example, "abc"
        ' becomes "abc/".
        If Right(Trim(CRLink), 1) <> "/" Then CRLink = CRLink & "/"

        ' The left outer join returns one row per approval, or a single row with empty approval
        ' columns when there are none. Because of the inner joins, an offer whose requisition or
        ' applicant is missing returns no rows, and no mail goes out. The seq enters the text
        ' through FBN.
        Dim selectcmd As New SqlCommand("select ol.seq,ola.response,ol.applnum,ol.daterequested,ol.expires,ol.offernote,ol.offerreq," & _
                                        "ola.approver,ol.startdate,ol.startingsal,ola.approvaldate,ol.requestedby,ola.approvalorder,ola.approvalnote," & _
                               "r.code,r.descr,r.supervisor,r.recruiter,r.exempt,r.salarygrade,r.fromsalary,r.tosalary,r.direct,r.ftpt,r.eeo," & _
                               "r.functionaltitle,r.whyopen,r.employeereplacing,r.olevel1,r.olevel2,r.olevel3,r.olevel4,r.olevel5,r.misc1," & _
                               "r.misc2,r.misc3,r.misc4,r.misc5,r.misc6,r.misc7,r.misc8,r.misc9,r.misc10,r.misc11,r.misc12,r.misc13,r.misc14," & _
                               "r.misc15,r.misc16,r.misc17,r.misc18,r.misc19,r.misc20,a.lastname,a.firstname,a.homestreet1,a.homestreet2," & _
                               "a.homecity,a.homestate,a.homezip,a.homephone,a.email,a.applicationdate,a.referralsource,a.resume,a.resumefiletype,a.coverletter " & _
                               "from offerletter ol left outer join offerletterapprovals ola " & _
                               "on ol.seq=ola.olseq inner join Requisition r " & _
                               "on ol.offerreq=r.code inner join applicant a " & _
                               "on ol.applnum=a.applnum " & _
                               "where ol.seq=" & FBN(WhichSeq), _
                               con)


        Dim appReader As SqlDataReader
        ' From here until appReader is closed, con is occupied by this reader.
        appReader = selectcmd.ExecuteReader()

        Dim PrefString As String

        Dim MailText As String
        Dim MailSubject As String



        If appReader.HasRows = True Then
            ' Only the first row is read. The approver, response and approval fields used below
            ' therefore come from one approval, and they are empty when the offer has no
            ' approvals.
            appReader.Read()

            ' Nothing is sent when the requisition has no recruiter.
            If Len(Trim(FN(appReader, "recruiter"))) > 0 Then

                'If they want only last approval notification, tell 'em what to do.
                Dim PrefUID As String = FUFCon("offerapprovalpref", TU(FN(appReader, "recruiter")), con2)
                ' The preference text always offers the opposite setting. END users get a link
                ' with pref=ALL; any other value, blank included, gets a link with pref=END. Both
                ' links send uniqueid, pref and the upper-cased userid to
                ' ChangeOfferApprovalPref.aspx.
                If TU(PrefUID) = "END" Then
                    PrefString = "You are currently configured to receive only the final offer approval notification.  If you'd like to receive a notification after <I>every</I> approval is completed, <a href=""" & CRLink & "ChangeOfferApprovalPref.aspx?uniqueid=" & URLEncode(FUFCon("pwd", TU(FN(appReader, "recruiter")), con2)) & "&pref=ALL&userid=" & TU(FN(appReader, "recruiter")) & """>click here</A>"
                Else
                    PrefString = "You are currently configured to receive an offer approval notification email after every approval is complete.  If you'd like to receive a notification only after the <I>last</I> approval is completed, <a href=""" & CRLink & "ChangeOfferApprovalPref.aspx?uniqueid=" & URLEncode(FUFCon("pwd", TU(FN(appReader, "recruiter")), con2)) & "&pref=END&userid=" & TU(FN(appReader, "recruiter")) & """>click here</A>"
                End If


                'email Recruiter in req
                If Len(Trim(FindUserEmail(appReader("recruiter"), con2))) > 0 Then

                    ' Any exception while filling or sending the mail is written to errorlog on
                    ' con2 and is not rethrown, so execution goes on to close appReader.
                    Try

                        ' Text and subject come from the RECRUITEROLNOTIFICATION template. A blank
                        ' value falls back to the built-in text or subject below, and the fallback
                        ' text uses only the {LastFirst}, {ReqCode} and {ApproverList}
                        ' placeholders.
                        MailText = FindStandardTemplateText("RECRUITEROLNOTIFICATION", con2)
                        MailSubject = FindStandardTemplateSubject("RECRUITEROLNOTIFICATION", con2)
                        If Len(Trim(MailText)) <= 0 Then
                            MailText = "This is to inform you of the approval status of the offer letter to {LastFirst} for requisition {ReqCode} " & _
                                        "(You are the recruiter assigned to this requisition). All the necessary approvals for this offer are " & _
                                        "listed below along with whether each approver has approved, disapproved, or not acknowledged the offer." & _
                                        "<BR><BR>" & _
                                        "{ApproverList}"
                        End If
                        If Len(Trim(MailSubject)) <= 0 Then
                            MailSubject = "Offer Approval Notification"
                        End If

                        'put all the email variables in here
                        Dim ApSecureString2 As New SecureQueryString
                        ApSecureString2("applnum") = FN(appReader, "applnum")
                        ApSecureString2("userid") = HttpUtility.UrlEncode(TU(appReader("recruiter")))
                        ApSecureString2("dbase") = HttpUtility.UrlEncode(FindDBase(ConString))

                        ' Placeholders are filled by plain Replace calls in this order. Each
                        ' replacement value is computed even when its placeholder is absent from
                        ' the template, and text inserted earlier is scanned again by later calls.
                        ' Any placeholder without a Replace call stays in the mail as written.
                        MailText = Replace(MailText, "{PrefString}", PrefString)

                        MailText = Replace(MailText, "{Applnum}", Trim(FN(appReader, "applnum")))
                        ' Applicant fields are HTML-encoded in the body because the body is sent
                        ' as HTML. The subject below uses the same fields unencoded.
                        MailText = Replace(MailText, "{LastName}", HttpUtility.HtmlEncode(Trim(FN(appReader, "lastname"))))
                        MailText = Replace(MailText, "{FirstName}", HttpUtility.HtmlEncode(Trim(FN(appReader, "firstname"))))
                        MailText = Replace(MailText, "{LastFirst}", HttpUtility.HtmlEncode(Trim(FN(appReader, "lastname")) & ", " & Trim(FN(appReader, "firstname"))))
                        MailText = Replace(MailText, "{FirstLast}", HttpUtility.HtmlEncode(Trim(FN(appReader, "firstname")) & " " & Trim(FN(appReader, "lastname"))))
                        MailText = Replace(MailText, "{Address}", HttpUtility.HtmlEncode(Trim(FN(appReader, "homestreet1")) & " " & Trim(FN(appReader, "homestreet2"))))
                        MailText = Replace(MailText, "{CityStZip}", HttpUtility.HtmlEncode(Trim(FN(appReader, "homecity")) & ", " & Trim(FN(appReader, "homestate")) & " " & Trim(FN(appReader, "homezip"))))
                        MailText = Replace(MailText, "{HPhone}", HttpUtility.HtmlEncode(Trim(FN(appReader, "homephone"))))
                        MailText = Replace(MailText, "{Email}", HttpUtility.HtmlEncode(Trim(FN(appReader, "email"))))
                        MailText = Replace(MailText, "{AppDate}", HttpUtility.HtmlEncode(Trim(FN(appReader, "applicationdate"))))
                        MailText = Replace(MailText, "{ReferralSource}", FD(FN(appReader, "referralsource"), "RF", con2))
                        ' Resume and cover letter are encoded first, and then CR LF pairs become
                        ' <BR>, so the inserted tags are not themselves encoded.
                        MailText = Replace(MailText, "{Resume}", Replace(HttpUtility.HtmlEncode(Trim(FN(appReader, "resume"))), Chr(13) & Chr(10), "<BR>"))
                        ' {ResumeFile} becomes a link to AppResumeFileRemote.aspx only when a
                        ' resume file type is recorded. Otherwise it is removed.
                        If Len(TU(FN(appReader, "resumefiletype"))) > 0 Then
                            Dim ApSecureString3 As New SecureQueryString
                            ApSecureString3("applnum") = appReader("applnum")
                            ApSecureString3("userid") = HttpUtility.UrlEncode(TU(appReader("recruiter")))
                            ApSecureString3("dbase") = HttpUtility.UrlEncode(FindDBase(ConString))
                            MailText = Replace(MailText, "{ResumeFile}", "<a href=""" & CRLink & "AppResumeFileRemote.aspx?adata=" & ApSecureString3.ToString & """>Click here to view this applicant's formatted resume</A>")
                        Else
                            MailText = Replace(MailText, "{ResumeFile}", "")
                        End If
                        MailText = Replace(MailText, "{Application}", "<a href=""" & CRLink & "AppPrint.aspx?adata=" & ApSecureString2.ToString & """ target=""_blank"">Print Application</A>")
                        MailText = Replace(MailText, "{CoverLetter}", Replace(HttpUtility.HtmlEncode(Trim(FN(appReader, "coverletter"))), Chr(13) & Chr(10), "<BR>"))

                        ' GetOLQuestions is called twice with the same applicant, requisition and
                        ' offer seq on con2 and con3. The last argument is False for {OLQuestions}
                        ' and True for {OLQuestionsAnswersOnly}.
                        MailText = Replace(MailText, "{OLQuestions}", GetOLQuestions(Trim(FN(appReader, "applnum")), TU(FN(appReader, "offerreq")), con2, con3, FN(appReader, "seq"), False))
                        MailText = Replace(MailText, "{OLQuestionsAnswersOnly}", GetOLQuestions(Trim(FN(appReader, "applnum")), TU(FN(appReader, "offerreq")), con2, con3, FN(appReader, "seq"), True))

                        MailText = Replace(MailText, "{ApproverList}", ApproversList)
                        ' {RequestedFrom} uses the approver of the first row read, so with several
                        ' approvals only that one name appears here.
                        MailText = Replace(MailText, "{RequestedFrom}", FUFCon("username", Trim(FN(appReader, "approver")), con2))
                        MailText = Replace(MailText, "{RequestedFromID}", Trim(FN(appReader, "approver")))
                        ' {RequestedBy} and {RequestedByID} come from the offer's requestedby
                        ' user, with the name looked up through FUFCon on con2.
                        MailText = Replace(MailText, "{RequestedBy}", FUFCon("username", Trim(FN(appReader, "requestedby")), con2))
                        MailText = Replace(MailText, "{RequestedByID}", Trim(FN(appReader, "requestedby")))
                        MailText = Replace(MailText, "{OfferDate}", Trim(FN(appReader, "startdate")))
                        MailText = Replace(MailText, "{OfferSal}", Trim(FN(appReader, "startingsal")))
                        MailText = Replace(MailText, "{Expires}", Trim(FN(appReader, "expires")))
                        ' The offer note is encoded, its CR LF pairs are turned into <BR>, and the
                        ' result is wrapped in a red font tag.
                        MailText = Replace(MailText, "{OfferNote}", "<font color=red>" & Replace(HttpUtility.HtmlEncode(FN(appReader, "offernote")), Chr(13) & Chr(10), "<BR>") & "</font>")
                        MailText = Replace(MailText, "{ReqCode}", TU(FN(appReader, "offerreq")))
                        ' Requisition fields are looked up again through FindReqFieldCon on con2,
                        ' one lookup per placeholder, instead of being read from the r columns
                        ' already selected into appReader.
                        MailText = Replace(MailText, "{ReqDescr}", FindReqFieldCon(FN(appReader, "offerreq"), "descr", con2))
                        MailText = Replace(MailText, "{Supervisor}", FUFCon("username", (FindReqFieldCon(TU(FN(appReader, "offerreq")), "supervisor", con2)), con2))
                        MailText = Replace(MailText, "{SupervisorID}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "supervisor", con2))
                        MailText = Replace(MailText, "{Recruiter}", FUFCon("username", (FindReqFieldCon(TU(FN(appReader, "offerreq")), "recruiter", con2)), con2))
                        MailText = Replace(MailText, "{RecruiterID}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "recruiter", con2))
                        ' Coded requisition fields pass through FD with their category code (SG,
                        ' EE, FTPT, RFT, WO, O1 to O5, R1 to R20). Direct, exempt, the salary
                        ' range and employeereplacing are inserted exactly as FindReqFieldCon
                        ' returns them.
                        MailText = Replace(MailText, "{SalGrade}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "salarygrade", con2), "SG", con2))
                        MailText = Replace(MailText, "{ReqDirect}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "direct", con2))
                        MailText = Replace(MailText, "{ReqExempt}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "exempt", con2))
                        MailText = Replace(MailText, "{ReqFromSal}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "fromsalary", con2))
                        MailText = Replace(MailText, "{ReqToSal}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "tosalary", con2))
                        MailText = Replace(MailText, "{ReqEEO}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "eeo", con2), "EE", con2))
                        MailText = Replace(MailText, "{ReqFTPT}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "ftpt", con2), "FTPT", con2))
                        MailText = Replace(MailText, "{ReqFT}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "functionaltitle", con2), "RFT", con2))
                        MailText = Replace(MailText, "{WhyOpen}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "whyopen", con2), "WO", con2))
                        MailText = Replace(MailText, "{EmployeeReplacing}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "employeereplacing", con2))
                        MailText = Replace(MailText, "{ReqOrg1}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "olevel1", con2), "O1", con2))
                        MailText = Replace(MailText, "{ReqOrg2}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "olevel2", con2), "O2", con2))
                        MailText = Replace(MailText, "{ReqOrg3}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "olevel3", con2), "O3", con2))
                        MailText = Replace(MailText, "{ReqOrg4}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "olevel4", con2), "O4", con2))
                        MailText = Replace(MailText, "{ReqOrg5}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "olevel5", con2), "O5", con2))
                        MailText = Replace(MailText, "{RMisc1}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc1", con2), "R1", con2))
                        MailText = Replace(MailText, "{RMisc2}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc2", con2), "R2", con2))
                        MailText = Replace(MailText, "{RMisc3}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc3", con2), "R3", con2))
                        MailText = Replace(MailText, "{RMisc4}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc4", con2), "R4", con2))
                        MailText = Replace(MailText, "{RMisc5}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc5", con2), "R5", con2))
                        MailText = Replace(MailText, "{RMisc6}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc6", con2), "R6", con2))
                        MailText = Replace(MailText, "{RMisc7}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc7", con2), "R7", con2))
                        MailText = Replace(MailText, "{RMisc8}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc8", con2), "R8", con2))
                        MailText = Replace(MailText, "{RMisc9}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc9", con2), "R9", con2))
                        MailText = Replace(MailText, "{RMisc10}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc10", con2), "R10", con2))
                        MailText = Replace(MailText, "{RMisc11}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc11", con2), "R11", con2))
                        MailText = Replace(MailText, "{RMisc12}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc12", con2), "R12", con2))
                        MailText = Replace(MailText, "{RMisc13}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc13", con2), "R13", con2))
                        MailText = Replace(MailText, "{RMisc14}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc14", con2), "R14", con2))
                        MailText = Replace(MailText, "{RMisc15}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc15", con2), "R15", con2))
                        MailText = Replace(MailText, "{RMisc16}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc16", con2), "R16", con2))
                        MailText = Replace(MailText, "{RMisc17}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc17", con2), "R17", con2))
                        MailText = Replace(MailText, "{RMisc18}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc18", con2), "R18", con2))
                        MailText = Replace(MailText, "{RMisc19}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc19", con2), "R19", con2))
                        MailText = Replace(MailText, "{RMisc20}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc20", con2), "R20", con2))
                        ' CurDate uses MM/dd/yyyy and CurTime the culture's long time pattern, the
                        ' same formats the log inserts use.
                        MailText = Replace(MailText, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                        MailText = Replace(MailText, "{CurTime}", TimeOfDay.ToString("T"))
                        ' {CRLink} becomes an anchor whose text and target are both the
                        ' slash-ended CRLink.
                        MailText = Replace(MailText, "{CRLink}", "<A href=""" & CRLink & """>" & CRLink & "</A>")
                        'grab Req Print
                        Dim ReqPrintPg As String = FindSetupField("reqprintpage", "setupsystem", con2, "")
                        Dim ReqSecureString As New SecureQueryString
                        ' ReqSecureString carries the upper-cased requisition code, the recruiter
                        ' id as stored, and the database name.
                        ReqSecureString("req") = HttpUtility.UrlEncode(TU(FN(appReader, "offerreq")))
                        ReqSecureString("userid") = HttpUtility.UrlEncode(FN(appReader, "recruiter"))
                        ReqSecureString("dbase") = HttpUtility.UrlEncode(FindDBase(ConString))
                        If Len(Trim(ReqPrintPg)) > 0 Then
                            MailText = Replace(MailText, "{PrintReq}", "<a href=""" & CRLink & ReqPrintPg & "?adata=" & ReqSecureString.ToString & """ target=""_blank"">Print Requisition</A>")
                        Else
                            MailText = Replace(MailText, "{PrintReq}", "<a href=""" & CRLink & "ReqPrint.aspx?adata=" & ReqSecureString.ToString & """ target=""_blank"">Print Requisition</A>")
                        End If

                        ' The subject gets the same text placeholders as the body, without HTML
                        ' encoding. It gets none of the link, resume, question, note, approver
                        ' list or preference placeholders, which stay as written if the subject
                        ' template contains them.
                        MailSubject = Replace(MailSubject, "{Applnum}", Trim(FN(appReader, "applnum")))
                        MailSubject = Replace(MailSubject, "{LastName}", Trim(FN(appReader, "lastname")))
                        MailSubject = Replace(MailSubject, "{FirstName}", Trim(FN(appReader, "firstname")))
                        MailSubject = Replace(MailSubject, "{LastFirst}", Trim(FN(appReader, "lastname")) & ", " & Trim(FN(appReader, "firstname")))
                        MailSubject = Replace(MailSubject, "{FirstLast}", Trim(FN(appReader, "firstname")) & " " & Trim(FN(appReader, "lastname")))
                        MailSubject = Replace(MailSubject, "{Address}", Trim(FN(appReader, "homestreet1")) & " " & Trim(FN(appReader, "homestreet2")))
                        MailSubject = Replace(MailSubject, "{CityStZip}", Trim(FN(appReader, "homecity")) & ", " & Trim(FN(appReader, "homestate")) & " " & Trim(FN(appReader, "homezip")))
                        MailSubject = Replace(MailSubject, "{HPhone}", Trim(FN(appReader, "homephone")))
                        MailSubject = Replace(MailSubject, "{Email}", Trim(FN(appReader, "email")))
                        MailSubject = Replace(MailSubject, "{AppDate}", Trim(FN(appReader, "applicationdate")))
                        MailSubject = Replace(MailSubject, "{ReferralSource}", FD(FN(appReader, "referralsource"), "RF", con2))
                        MailSubject = Replace(MailSubject, "{RequestedFrom}", FUFCon("username", Trim(FN(appReader, "approver")), con2))
                        MailSubject = Replace(MailSubject, "{RequestedFromID}", Trim(FN(appReader, "approver")))
                        MailSubject = Replace(MailSubject, "{RequestedBy}", FUFCon("username", Trim(FN(appReader, "requestedby")), con2))
                        MailSubject = Replace(MailSubject, "{RequestedByID}", Trim(FN(appReader, "requestedby")))
                        MailSubject = Replace(MailSubject, "{OfferDate}", Trim(FN(appReader, "startdate")))
                        MailSubject = Replace(MailSubject, "{OfferSal}", Trim(FN(appReader, "startingsal")))
                        MailSubject = Replace(MailSubject, "{Expires}", Trim(FN(appReader, "expires")))
                        MailSubject = Replace(MailSubject, "{ReqCode}", TU(FN(appReader, "offerreq")))
                        MailSubject = Replace(MailSubject, "{ReqDescr}", FindReqFieldCon(FN(appReader, "offerreq"), "descr", con2))
                        MailSubject = Replace(MailSubject, "{Supervisor}", FUFCon("username", (FindReqFieldCon(TU(FN(appReader, "offerreq")), "supervisor", con2)), con2))
                        MailSubject = Replace(MailSubject, "{SupervisorID}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "supervisor", con2))
                        MailSubject = Replace(MailSubject, "{Recruiter}", FUFCon("username", (FindReqFieldCon(TU(FN(appReader, "offerreq")), "recruiter", con2)), con2))
                        MailSubject = Replace(MailSubject, "{RecruiterID}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "recruiter", con2))
                        MailSubject = Replace(MailSubject, "{SalGrade}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "salarygrade", con2), "SG", con2))
                        MailSubject = Replace(MailSubject, "{ReqDirect}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "direct", con2))
                        MailSubject = Replace(MailSubject, "{ReqExempt}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "exempt", con2))
                        MailSubject = Replace(MailSubject, "{ReqFromSal}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "fromsalary", con2))
                        MailSubject = Replace(MailSubject, "{ReqToSal}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "tosalary", con2))
                        MailSubject = Replace(MailSubject, "{ReqEEO}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "eeo", con2), "EE", con2))
                        MailSubject = Replace(MailSubject, "{ReqFTPT}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "ftpt", con2), "FTPT", con2))
                        MailSubject = Replace(MailSubject, "{ReqFT}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "functionaltitle", con2), "RFT", con2))
                        MailSubject = Replace(MailSubject, "{WhyOpen}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "whyopen", con2), "WO", con2))
                        MailSubject = Replace(MailSubject, "{EmployeeReplacing}", FindReqFieldCon(TU(FN(appReader, "offerreq")), "employeereplacing", con2))
                        MailSubject = Replace(MailSubject, "{ReqOrg1}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "olevel1", con2), "O1", con2))
                        MailSubject = Replace(MailSubject, "{ReqOrg2}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "olevel2", con2), "O2", con2))
                        MailSubject = Replace(MailSubject, "{ReqOrg3}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "olevel3", con2), "O3", con2))
                        MailSubject = Replace(MailSubject, "{ReqOrg4}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "olevel4", con2), "O4", con2))
                        MailSubject = Replace(MailSubject, "{ReqOrg5}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "olevel5", con2), "O5", con2))
                        MailSubject = Replace(MailSubject, "{RMisc1}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc1", con2), "R1", con2))
                        MailSubject = Replace(MailSubject, "{RMisc2}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc2", con2), "R2", con2))
                        MailSubject = Replace(MailSubject, "{RMisc3}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc3", con2), "R3", con2))
                        MailSubject = Replace(MailSubject, "{RMisc4}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc4", con2), "R4", con2))
                        MailSubject = Replace(MailSubject, "{RMisc5}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc5", con2), "R5", con2))
                        MailSubject = Replace(MailSubject, "{RMisc6}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc6", con2), "R6", con2))
                        MailSubject = Replace(MailSubject, "{RMisc7}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc7", con2), "R7", con2))
                        MailSubject = Replace(MailSubject, "{RMisc8}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc8", con2), "R8", con2))
                        MailSubject = Replace(MailSubject, "{RMisc9}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc9", con2), "R9", con2))
                        MailSubject = Replace(MailSubject, "{RMisc10}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc10", con2), "R10", con2))
                        MailSubject = Replace(MailSubject, "{RMisc11}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc11", con2), "R11", con2))
                        MailSubject = Replace(MailSubject, "{RMisc12}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc12", con2), "R12", con2))
                        MailSubject = Replace(MailSubject, "{RMisc13}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc13", con2), "R13", con2))
                        MailSubject = Replace(MailSubject, "{RMisc14}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc14", con2), "R14", con2))
                        MailSubject = Replace(MailSubject, "{RMisc15}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc15", con2), "R15", con2))
                        MailSubject = Replace(MailSubject, "{RMisc16}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc16", con2), "R16", con2))
                        MailSubject = Replace(MailSubject, "{RMisc17}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc17", con2), "R17", con2))
                        MailSubject = Replace(MailSubject, "{RMisc18}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc18", con2), "R18", con2))
                        MailSubject = Replace(MailSubject, "{RMisc19}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc19", con2), "R19", con2))
                        MailSubject = Replace(MailSubject, "{RMisc20}", FD(FindReqFieldCon(TU(FN(appReader, "offerreq")), "misc20", con2), "R20", con2))
                        MailSubject = Replace(MailSubject, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                        MailSubject = Replace(MailSubject, "{CurTime}", TimeOfDay.ToString("T"))

                        ' The sender is the setup table's fromemail, and the recipient is the
                        ' address already checked to be non-blank.
                        Dim fromaddress As String = FindSetupField("fromemail", "setup", con2, "")
                        Dim toaddress As String = FindUserEmail(FN(appReader, "recruiter"), con2)

                        ' The mail is sent as HTML with no attachments through con2 and logged to
                        ' emaillog under user SYSTEM.
                        SendCREmailCon(fromaddress, toaddress, MailSubject, MailText, con2, "SYSTEM", True, Nothing, "H")

                    Catch ex As Exception
                        ' Failures are logged under user id System on con2.
                        WriteLogCon(ex, "System", con2)
                    End Try


                End If

            End If

        End If
        ' Closing appReader frees con for the caller. This line is reached once the mail has been
        ' sent or skipped, or its failure logged.
        appReader.Close()

    End Sub


End Class
