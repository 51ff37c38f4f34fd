Imports TSHAK.Components
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports System.Xml


Partial Public Class AllCRFunctions
#Region "Private Sub CheckForChangesInApprovals"

    ''' <summary>
    ''' Builds and sends one HTML notification email to the supervisor of the requisition behind an
    ''' offer letter, telling them the approval status of that offer. It reads the offer, its
    ''' approval rows, the requisition and the applicant through one joined query on con, then fills
    ''' a stored template, or a built-in default, by replacing brace-delimited tokens in the body
    ''' and the subject. While that reader stays open on con, every later lookup goes through con2
    ''' or con3, and the approver list is gathered before the reader is opened. The body also
    ''' carries a link that lets the supervisor switch between a notice after every approval and a
    ''' notice only after the last one. Exceptions raised while the message is built or sent are
    ''' logged instead of thrown.
    ''' </summary>
    Public Shared Sub EmailOLApprovalsToSupervisor(ByVal WhichSeq As String, ByRef con As SqlConnection, ByRef con2 As SqlConnection, ByRef con3 As SqlConnection, ByVal ConString As String)
        ' A blank or whitespace-only sequence means there is no offer to report on, so nothing is
        ' queried or sent.
        If Len(Trim(WhichSeq)) <= 0 Then Exit Sub
        ' The approver list is built before the reader on con is opened, because SqlClient does
        ' not allow another command on a connection that has an open reader unless multiple active
        ' result sets are enabled. That is also why every later lookup in this method uses con2 or
        ' con3.
        Dim AppList As String = GetOLApprovalListCon(WhichSeq, con, con2)
        Dim CRLink As String = FindSetupField("crlink", "setup", con, "")
        ' Every link below is formed by appending a page name straight onto CRLink, so it must end
        ' in a slash: "site/cr" becomes "site/cr/". An empty setting becomes just "/", because
        ' Right of an empty string is "" and not "/".
        If Right(Trim(CRLink), 1) <> "/" Then CRLink = CRLink & "/"
        Dim cmd As SqlCommand
        ' The left outer join gives one row per approval row, or a single row with null approval
        ' columns if the offer has no approvals. The inner joins mean an offer whose requisition
        ' or applicant row is missing returns no rows at all, so no email is sent. The sequence
        ' value goes into the filter through FBN.
        cmd = New SqlCommand("select ol.applnum,ol.seq,ola.response,ol.applnum,ol.daterequested,ol.expires,ol.offernote,ol.offerreq,ola.approver,ol.startdate,ol.startingsal,ola.approvaldate,ol.requestedby,ola.approvalorder,ola.approvalnote,r.code,r.descr,r.supervisor,r.recruiter,r.exempt,r.salarygrade,r.fromsalary,r.tosalary,r.direct,r.ftpt,r.eeo,r.functionaltitle,r.whyopen,r.employeereplacing,r.olevel1,r.olevel2,r.olevel3,r.olevel4,r.olevel5,r.misc1,r.misc2,r.misc3,r.misc4,r.misc5,r.misc6,r.misc7,r.misc8,r.misc9,r.misc10,r.misc11,r.misc12,r.misc13,r.misc14,r.misc15,r.misc16,r.misc17,r.misc18,r.misc19,r.misc20,a.lastname,a.firstname,a.homestreet1,a.homestreet2,a.homecity,a.homestate,a.homezip,a.homephone,a.email,a.applicationdate,a.referralsource,a.resume,a.resumefiletype,a.coverletter from offerletter ol left outer join offerletterapprovals ola on ol.seq=ola.olseq inner join Requisition r on ol.offerreq=r.code inner join applicant a on ol.applnum=a.applnum where ol.seq=" & FBN(WhichSeq), con)
        Dim dr As SqlDataReader = cmd.ExecuteReader
        ' Only the first row returned is read. Per-approval columns such as approver therefore
        ' come from that one row, while the full set of approvals reaches the email only through
        ' AppList.
        If dr.HasRows Then
            dr.Read()
            ' A requisition with no supervisor has no one to notify, so the whole message is
            ' skipped and control falls through to the reader close.
            If Len(Trim(FN(dr, "supervisor"))) > 0 Then
                ' The supervisor's stored notification preference decides which of the two texts
                ' below goes into {PrefString}.
                Dim PrefString As String = FUFCon("offerapprovalpref", TU(FN(dr, "supervisor")), con2)
                Dim SupNotifySubj As String
                Dim SupNotifyBod As String

                Dim AppPrefString As String
                ' Only a value that equals "END" after TU chooses the final-only text. Any other
                ' value, including a blank one, is treated as the every-approval setting.
                If TU(PrefString) = "END" Then
                    ' The link offers the opposite setting from the current one. Here pref=ALL is
                    ' offered, and the supervisor is identified by the uniqueid and userid query
                    ' values that ChangeOfferApprovalPref.aspx receives.
                    AppPrefString = "You are currently configured to receive only the final offer approval notification.  If you'd like to receive a notification after <I>every</I> approval is completed, <a href=""" & CRLink & "ChangeOfferApprovalPref.aspx?uniqueid=" & URLEncode(FUFCon("pwd", TU(FN(dr, "supervisor")), con2)) & "&pref=ALL&userid=" & TU(FN(dr, "supervisor")) & """>click here</A>"
                Else
                    ' This mirror branch offers pref=END and builds its uniqueid and userid
                    ' exactly the same way.
                    AppPrefString = "You are currently configured to receive an offer approval notification email after every approval is complete.  If you'd like to receive a notification only after the <I>last</I> approval is completed, <a href=""" & CRLink & "ChangeOfferApprovalPref.aspx?uniqueid=" & URLEncode(FUFCon("pwd", TU(FN(dr, "supervisor")), con2)) & "&pref=END&userid=" & TU(FN(dr, "supervisor")) & """>click here</A>"
                End If
                ' A supervisor with no email address on file gets nothing. The same lookup is done
                ' again when the recipient is passed to the send call.
                If Len(Trim(FindUserEmail(dr("supervisor"), con2))) > 0 Then
                    ' Everything from template lookup to sending is guarded, so a failed lookup or
                    ' send is logged and the method still reaches the reader close.
                    Try
                        ' Body and subject come from the standard template named
                        ' SUPERVISOROLNOTIFICATION. Either one can be blank on its own, and each
                        ' then falls back to its own default.
                        SupNotifyBod = FindStandardTemplateText("SUPERVISOROLNOTIFICATION", con2)
                        SupNotifySubj = FindStandardTemplateSubject("SUPERVISOROLNOTIFICATION", con2)
                        ' The default body uses only {LastFirst}, {ReqCode} and {ApproverList}.
                        ' The other replacements below change nothing when this default is in use.
                        If Len(Trim(SupNotifyBod)) <= 0 Then SupNotifyBod = "This is to inform you of the approval status of the offer letter to {LastFirst} for requisition {ReqCode} (You are the supervisor assigned to this requisition). All the necessary approvals for this offer are listed below along with whether each approver has approved, disapproved, or not acknowledged the offer.<BR><BR>{ApproverList}"
                        If Len(Trim(SupNotifySubj)) <= 0 Then SupNotifySubj = "Offer Approval Notification"
                        ' This query string is used for the Print Application link. Its applnum,
                        ' userid and dbase values identify the applicant, the supervisor and the
                        ' database for the remote page.
                        Dim alist As New SecureQueryString
                        alist("applnum") = FN(dr, "applnum")
                        alist("userid") = HttpUtility.UrlEncode(TU(dr("supervisor")))
                        alist("dbase") = HttpUtility.UrlEncode(FindDBase(ConString))
                        ' Replacements run one after another on the growing body, so inserted text
                        ' that happens to contain a later token is replaced too. The closing brace
                        ' keeps near-identical tokens apart: "{RMisc1}" does not match inside
                        ' "{RMisc10}", and "{OLQuestions}" does not match inside
                        ' "{OLQuestionsAnswersOnly}".
                        SupNotifyBod = Replace(SupNotifyBod, "{PrefString}", AppPrefString)
                        SupNotifyBod = Replace(SupNotifyBod, "{Applnum}", Trim(FN(dr, "applnum")))
                        ' Applicant text is HTML-encoded in the body because the message is HTML.
                        ' A name such as "O<B>" then shows literally instead of starting a bold
                        ' tag.
                        SupNotifyBod = Replace(SupNotifyBod, "{LastName}", HttpUtility.HtmlEncode(Trim(FN(dr, "lastname"))))
                        SupNotifyBod = Replace(SupNotifyBod, "{FirstName}", HttpUtility.HtmlEncode(Trim(FN(dr, "firstname"))))
                        SupNotifyBod = Replace(SupNotifyBod, "{LastFirst}", HttpUtility.HtmlEncode(Trim(FN(dr, "lastname")) & ", " & Trim(FN(dr, "firstname"))))
                        SupNotifyBod = Replace(SupNotifyBod, "{FirstLast}", HttpUtility.HtmlEncode(Trim(FN(dr, "firstname")) & " " & Trim(FN(dr, "lastname"))))
                        SupNotifyBod = Replace(SupNotifyBod, "{Address}", HttpUtility.HtmlEncode(Trim(FN(dr, "homestreet1")) & " " & Trim(FN(dr, "homestreet2"))))
                        SupNotifyBod = Replace(SupNotifyBod, "{CityStZip}", HttpUtility.HtmlEncode(Trim(FN(dr, "homecity")) & ", " & Trim(FN(dr, "homestate")) & " " & Trim(FN(dr, "homezip"))))
                        SupNotifyBod = Replace(SupNotifyBod, "{HPhone}", HttpUtility.HtmlEncode(Trim(FN(dr, "homephone"))))
                        SupNotifyBod = Replace(SupNotifyBod, "{Email}", HttpUtility.HtmlEncode(Trim(FN(dr, "email"))))
                        SupNotifyBod = Replace(SupNotifyBod, "{AppDate}", HttpUtility.HtmlEncode(Trim(FN(dr, "applicationdate"))))
                        ' The referral source is inserted as the FD result for its stored value
                        ' and the code "RF", without HTML encoding.
                        SupNotifyBod = Replace(SupNotifyBod, "{ReferralSource}", FD(FN(dr, "referralsource"), "RF", con2))
                        ' The resume is encoded first and its line breaks are turned into <BR>
                        ' afterwards. In the reverse order the inserted <BR> tags would themselves
                        ' be escaped and show as text.
                        SupNotifyBod = Replace(SupNotifyBod, "{Resume}", Replace(HttpUtility.HtmlEncode(Trim(FN(dr, "resume"))), vbCrLf, "<BR>"))
                        ' A formatted resume link is offered only when a resume file type is
                        ' recorded. Otherwise the token is removed so that no empty link appears.
                        If Len(TU(FN(dr, "resumefiletype"))) > 0 Then
                            Dim resumefile As New SecureQueryString
                            resumefile("applnum") = dr("applnum")
                            resumefile("userid") = HttpUtility.UrlEncode(TU(dr("supervisor")))
                            resumefile("dbase") = HttpUtility.UrlEncode(FindDBase(ConString))
                            ' The link points at AppResumeFileRemote.aspx under CRLink and carries
                            ' the encoded query string built just above.
                            SupNotifyBod = Replace(SupNotifyBod, "{ResumeFile}", "<a href=""" & CRLink & "AppResumeFileRemote.aspx?adata=" & resumefile.ToString & """>Click here to view this applicant's formatted resume</A>")
                        Else
                            SupNotifyBod = Replace(SupNotifyBod, "{ResumeFile}", "")
                        End If
                        ' The Print Application link opens in a new window and carries the query
                        ' string built at the start of the Try block.
                        SupNotifyBod = Replace(SupNotifyBod, "{Application}", "<a href=""" & CRLink & "AppPrint.aspx?adata=" & alist.ToString & """ target=""_blank"">Print Application</A>")
                        SupNotifyBod = Replace(SupNotifyBod, "{CoverLetter}", Replace(HttpUtility.HtmlEncode(Trim(FN(dr, "coverletter"))), vbCrLf, "<BR>"))
                        ' The same question text is produced twice by GetOLQuestions, with the
                        ' last argument False for {OLQuestions} and True for
                        ' {OLQuestionsAnswersOnly}. Both calls run on con2 and con3 because con is
                        ' busy with the reader.
                        SupNotifyBod = Replace(SupNotifyBod, "{OLQuestions}", GetOLQuestions(Trim(FN(dr, "applnum")), TU(FN(dr, "offerreq")), con2, con3, FN(dr, "seq"), False))
                        SupNotifyBod = Replace(SupNotifyBod, "{OLQuestionsAnswersOnly}", GetOLQuestions(Trim(FN(dr, "applnum")), TU(FN(dr, "offerreq")), con2, con3, FN(dr, "seq"), True))
                        SupNotifyBod = Replace(SupNotifyBod, "{ApproverList}", AppList)
                        ' {RequestedFrom} and its ID come from the approver column of the single
                        ' row read. With no approval rows, that column is null from the outer
                        ' join.
                        SupNotifyBod = Replace(SupNotifyBod, "{RequestedFrom}", FUFCon("username", Trim(FN(dr, "approver")), con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RequestedFromID}", Trim(FN(dr, "approver")))
                        SupNotifyBod = Replace(SupNotifyBod, "{RequestedBy}", FUFCon("username", Trim(FN(dr, "requestedby")), con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RequestedByID}", Trim(FN(dr, "requestedby")))
                        SupNotifyBod = Replace(SupNotifyBod, "{OfferDate}", Trim(FN(dr, "startdate")))
                        SupNotifyBod = Replace(SupNotifyBod, "{OfferSal}", Trim(FN(dr, "startingsal")))
                        SupNotifyBod = Replace(SupNotifyBod, "{Expires}", Trim(FN(dr, "expires")))
                        ' The offer note is shown in red, HTML-encoded, with line breaks turned
                        ' into <BR>. Unlike most fields, it is not trimmed.
                        SupNotifyBod = Replace(SupNotifyBod, "{OfferNote}", "<font color=red>" & Replace(HttpUtility.HtmlEncode(FN(dr, "offernote")), vbCrLf, "<BR>") & "</font>")

                        ' The code and the description are joined with no separator, so a code
                        ' "R100" with the description "Clerk" gives "R100Clerk".
                        SupNotifyBod = Replace(SupNotifyBod, "{OfferReq}", TU(FN(dr, "offerreq")) & FindReqFieldCon(TU(FN(dr, "offerreq")), "descr", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqCode}", TU(FN(dr, "offerreq")))
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqDescr}", FindReqFieldCon(FN(dr, "offerreq"), "descr", con2))
                        ' Requisition values from here on are fetched again by requisition code
                        ' through FindReqFieldCon on con2, one lookup per token. Supervisor and
                        ' recruiter tokens come in pairs: the name from FUFCon's username field,
                        ' and the raw ID.
                        SupNotifyBod = Replace(SupNotifyBod, "{Supervisor}", FUFCon("username", FindReqFieldCon(TU(FN(dr, "offerreq")), "supervisor", con2), con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{SupervisorID}", FindReqFieldCon(TU(FN(dr, "offerreq")), "supervisor", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{Recruiter}", FUFCon("username", FindReqFieldCon(TU(FN(dr, "offerreq")), "recruiter", con2), con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RecruiterID}", FindReqFieldCon(TU(FN(dr, "offerreq")), "recruiter", con2))
                        ' Coded requisition fields pass through FD with a lookup code for each
                        ' field (SG, EE, FTPT, RFT, WO). Direct, exempt, the salary range and the
                        ' employee being replaced are inserted as stored.
                        SupNotifyBod = Replace(SupNotifyBod, "{SalGrade}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "salarygrade", con2), "SG", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqDirect}", FindReqFieldCon(TU(FN(dr, "offerreq")), "direct", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqExempt}", FindReqFieldCon(TU(FN(dr, "offerreq")), "exempt", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqFromSal}", FindReqFieldCon(TU(FN(dr, "offerreq")), "fromsalary", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqToSal}", FindReqFieldCon(TU(FN(dr, "offerreq")), "tosalary", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqEEO}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "eeo", con2), "EE", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqFTPT}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "ftpt", con2), "FTPT", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqFT}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "functionaltitle", con2), "RFT", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{WhyOpen}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "whyopen", con2), "WO", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{EmployeeReplacing}", FindReqFieldCon(TU(FN(dr, "offerreq")), "employeereplacing", con2))
                        ' The five organization levels pair olevelN with the lookup code ON, so
                        ' olevel3 is resolved with "O3".
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqOrg1}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel1", con2), "O1", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqOrg2}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel2", con2), "O2", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqOrg3}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel3", con2), "O3", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqOrg4}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel4", con2), "O4", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{ReqOrg5}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel5", con2), "O5", con2))
                        ' The twenty miscellaneous fields pair miscN with the lookup code RN, and
                        ' the result goes into the token {RMiscN}. For example misc12 is resolved
                        ' with "R12" and fills {RMisc12}.
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc1}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc1", con2), "R1", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc2}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc2", con2), "R2", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc3}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc3", con2), "R3", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc4}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc4", con2), "R4", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc5}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc5", con2), "R5", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc6}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc6", con2), "R6", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc7}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc7", con2), "R7", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc8}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc8", con2), "R8", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc9}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc9", con2), "R9", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc10}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc10", con2), "R10", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc11}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc11", con2), "R11", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc12}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc12", con2), "R12", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc13}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc13", con2), "R13", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc14}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc14", con2), "R14", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc15}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc15", con2), "R15", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc16}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc16", con2), "R16", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc17}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc17", con2), "R17", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc18}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc18", con2), "R18", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc19}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc19", con2), "R19", con2))
                        SupNotifyBod = Replace(SupNotifyBod, "{RMisc20}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc20", con2), "R20", con2))
                        ' The date uses a fixed month/day/year pattern with two-digit month and
                        ' day. The time uses the "T" long-time pattern of the current culture.
                        SupNotifyBod = Replace(SupNotifyBod, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                        SupNotifyBod = Replace(SupNotifyBod, "{CurTime}", TimeOfDay.ToString("T"))
                        ' The token becomes a clickable link whose visible text is the
                        ' slash-terminated CRLink.
                        SupNotifyBod = Replace(SupNotifyBod, "{CRLink}", "<A href=""" & CRLink & """>" & CRLink & "</A>")
                        ' An optional print page name from setupsystem replaces the default
                        ' ReqPrint.aspx. It is read on con2 because con still holds the open
                        ' reader.
                        Dim reqprint As String = FindSetupField("reqprintpage", "setupsystem", con2, "")

                        ' The requisition print link identifies the requisition, the supervisor
                        ' and the database through this query string, whichever print page is
                        ' chosen below.
                        Dim tmpreqdata As New SecureQueryString
                        tmpreqdata("req") = HttpUtility.UrlEncode(TU(FN(dr, "offerreq")))
                        tmpreqdata("userid") = HttpUtility.UrlEncode(FN(dr, "supervisor"))
                        tmpreqdata("dbase") = HttpUtility.UrlEncode(FindDBase(ConString))
                        ' A configured name such as "CustomReq.aspx" is appended to CRLink just
                        ' like the default, so it must be a path relative to CRLink.
                        If Len(Trim(reqprint)) > 0 Then
                            SupNotifyBod = Replace(SupNotifyBod, "{PrintReq}", "<a href=""" & CRLink & reqprint & "?adata=" & tmpreqdata.ToString & """ target=""_blank"">Print Requisition</A>")
                        Else
                            SupNotifyBod = Replace(SupNotifyBod, "{PrintReq}", "<a href=""" & CRLink & "ReqPrint.aspx?adata=" & tmpreqdata.ToString & """ target=""_blank"">Print Requisition</A>")
                        End If


                        '############SUBJECT

                        SupNotifySubj = Replace(SupNotifySubj, "{Applnum}", Trim(FN(dr, "applnum")))
                        ' The subject is plain text, so values go in without HTML encoding. Its
                        ' token set is smaller than the body's: {PrefString}, {Resume},
                        ' {ResumeFile}, {Application}, {CoverLetter}, {OLQuestions},
                        ' {ApproverList}, {OfferNote}, {PrintReq} and {CRLink} are not replaced
                        ' here, so they stay literal if a subject template uses them.
                        SupNotifySubj = Replace(SupNotifySubj, "{LastName}", Trim(FN(dr, "lastname")))
                        SupNotifySubj = Replace(SupNotifySubj, "{FirstName}", Trim(FN(dr, "firstname")))
                        SupNotifySubj = Replace(SupNotifySubj, "{LastFirst}", Trim(FN(dr, "lastname")) & ", " & Trim(FN(dr, "firstname")))
                        SupNotifySubj = Replace(SupNotifySubj, "{FirstLast}", Trim(FN(dr, "firstname")) & " " & Trim(FN(dr, "lastname")))
                        SupNotifySubj = Replace(SupNotifySubj, "{Address}", Trim(FN(dr, "homestreet1")) & " " & Trim(FN(dr, "homestreet2")))
                        SupNotifySubj = Replace(SupNotifySubj, "{CityStZip}", Trim(FN(dr, "homecity")) & ", " & Trim(FN(dr, "homestate")) & " " & Trim(FN(dr, "homezip")))
                        SupNotifySubj = Replace(SupNotifySubj, "{HPhone}", Trim(FN(dr, "homephone")))
                        SupNotifySubj = Replace(SupNotifySubj, "{Email}", Trim(FN(dr, "email")))
                        SupNotifySubj = Replace(SupNotifySubj, "{AppDate}", Trim(FN(dr, "applicationdate")))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReferralSource}", FD(FN(dr, "referralsource"), "RF", con2))
                        ' In the subject, too, the approver comes from the single row read, so it
                        ' matches the approver shown in the body.
                        SupNotifySubj = Replace(SupNotifySubj, "{RequestedFrom}", FUFCon("username", Trim(FN(dr, "approver")), con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RequestedFromID}", Trim(FN(dr, "approver")))
                        SupNotifySubj = Replace(SupNotifySubj, "{RequestedBy}", FUFCon("username", Trim(FN(dr, "requestedby")), con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RequestedByID}", Trim(FN(dr, "requestedby")))
                        SupNotifySubj = Replace(SupNotifySubj, "{OfferDate}", Trim(FN(dr, "startdate")))
                        SupNotifySubj = Replace(SupNotifySubj, "{OfferSal}", Trim(FN(dr, "startingsal")))
                        SupNotifySubj = Replace(SupNotifySubj, "{Expires}", Trim(FN(dr, "expires")))

                        ' As in the body, the code and the description are joined with no
                        ' separator.
                        SupNotifySubj = Replace(SupNotifySubj, "{OfferReq}", TU(FN(dr, "offerreq")) & FindReqFieldCon(TU(FN(dr, "offerreq")), "descr", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqCode}", TU(FN(dr, "offerreq")))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqDescr}", FindReqFieldCon(FN(dr, "offerreq"), "descr", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{Supervisor}", FUFCon("username", FindReqFieldCon(TU(FN(dr, "offerreq")), "supervisor", con2), con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{SupervisorID}", FindReqFieldCon(TU(FN(dr, "offerreq")), "supervisor", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{Recruiter}", FUFCon("username", FindReqFieldCon(TU(FN(dr, "offerreq")), "recruiter", con2), con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RecruiterID}", FindReqFieldCon(TU(FN(dr, "offerreq")), "recruiter", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{SalGrade}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "salarygrade", con2), "SG", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqDirect}", FindReqFieldCon(TU(FN(dr, "offerreq")), "direct", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqExempt}", FindReqFieldCon(TU(FN(dr, "offerreq")), "exempt", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqFromSal}", FindReqFieldCon(TU(FN(dr, "offerreq")), "fromsalary", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqToSal}", FindReqFieldCon(TU(FN(dr, "offerreq")), "tosalary", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqEEO}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "eeo", con2), "EE", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqFTPT}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "ftpt", con2), "FTPT", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqFT}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "functionaltitle", con2), "RFT", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{WhyOpen}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "whyopen", con2), "WO", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{EmployeeReplacing}", FindReqFieldCon(TU(FN(dr, "offerreq")), "employeereplacing", con2))
                        ' The organization and miscellaneous lookups use the same field-to-code
                        ' pairings as the body, so a token resolves to the same text in both
                        ' places.
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqOrg1}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel1", con2), "O1", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqOrg2}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel2", con2), "O2", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqOrg3}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel3", con2), "O3", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqOrg4}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel4", con2), "O4", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{ReqOrg5}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel5", con2), "O5", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc1}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc1", con2), "R1", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc2}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc2", con2), "R2", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc3}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc3", con2), "R3", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc4}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc4", con2), "R4", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc5}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc5", con2), "R5", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc6}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc6", con2), "R6", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc7}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc7", con2), "R7", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc8}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc8", con2), "R8", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc9}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc9", con2), "R9", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc10}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc10", con2), "R10", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc11}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc11", con2), "R11", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc12}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc12", con2), "R12", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc13}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc13", con2), "R13", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc14}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc14", con2), "R14", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc15}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc15", con2), "R15", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc16}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc16", con2), "R16", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc17}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc17", con2), "R17", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc18}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc18", con2), "R18", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc19}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc19", con2), "R19", con2))
                        SupNotifySubj = Replace(SupNotifySubj, "{RMisc20}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc20", con2), "R20", con2))
                        ' The subject gets its own date and time reading, so near midnight or at a
                        ' second boundary it can differ slightly from the body.
                        SupNotifySubj = Replace(SupNotifySubj, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                        SupNotifySubj = Replace(SupNotifySubj, "{CurTime}", TimeOfDay.ToString("T"))
                        ' Exactly one message is sent per call, from the address stored as
                        ' fromemail in setup to the supervisor's address found again here, with
                        ' the fully replaced subject and body.
                        SendCREmailCon(FindSetupField("fromemail", "setup", con2, ""), FindUserEmail(FN(dr, "supervisor"), con2), SupNotifySubj, SupNotifyBod, con2, "SYSTEM", True, Nothing, "H")
                    Catch ex As Exception
                        ' The exception is logged under "System" on con2 and then discarded, so
                        ' the caller cannot tell whether the email was sent.
                        WriteLogCon(ex, "System", con2)
                    End Try
                End If
            End If
        End If
        ' The reader is closed whether or not a row, a supervisor or an email address was found,
        ' which frees con for the caller's next command.
        dr.Close()
    End Sub
#End Region
End Class
