Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.Configuration
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports TSHAK.Components
Imports System.Web.Mail

Partial Public Class AllCRFunctions

#Region "Offerletter emailoutgoing"

    ''' <summary>
    ''' Builds and returns the HTML body of an offer-approval email; it sends nothing itself. Seq is
    ''' the key of the offerletterapprovals row, not of the offer letter. A non-blank
    ''' "emailolapproval" setup template has its placeholders filled from the offer, the applicant
    ''' and the requisition; otherwise a fixed table layout is built. When no approval row matches
    ''' Seq, the empty string is returned.
    ''' </summary>
    Public Shared Function OfferLetterEmail(ByVal Seq As String, ByVal Approver As String, ByVal UserName As String, ByVal ConString As String, ByVal JustApproved As String, ByVal PhysPath As String) As String

        ' sRet stays empty unless the query finds a row. Each branch appends exactly one body to
        ' it.
        Dim sRet As String = ""
        Dim sPhysPath As String = PhysPath
        ' Every link and image path below is made by plain concatenation, so the base must end in
        ' "/". A crlink of "abc" becomes "abc/", and "AppPrint.aspx" then joins as
        ' "abc/AppPrint.aspx" rather than "abcAppPrint.aspx".
        Dim sRefURL As String = FindSetup("crlink", ConString)
        If Right(Trim(sRefURL), 1) <> "/" Then
            sRefURL += "/"
        End If
        ' sPhysPath is used only to test on disk whether the accept image exists. It gets the same
        ' trailing "/" so "images/EmailAccept.jpg" can be appended directly.
        If Right(Trim(sPhysPath), 1) <> "/" Then
            sPhysPath += "/"
        End If

        Dim Body As String
        ' dbase goes into each secure query string built in the template branch.
        Dim dbase As String = FindDBase(ConString)
        ' Three connections are kept. dr holds objDataCon for the whole method, so every lookup
        ' made while it is open goes over bCon, and GetOLQuestions gets aCon as well.
        Dim objDataCon As New SqlConnection(ConString)
        Dim bCon As New SqlConnection(ConString)
        Dim aCon As New SqlConnection(ConString)
        Dim objCmd As SqlCommand
        Dim dr As SqlDataReader
        Dim tSec As SecureQueryString

        Dim dSec As SecureQueryString
        Dim nSec As SecureQueryString
        Dim rSec As SecureQueryString
        Dim hSec As SecureQueryString

        Dim strPrintReqURL As String

        Dim yesSec As SecureQueryString
        Dim noSec As SecureQueryString

        ' All three connections are opened before the reader runs and are closed together at the
        ' end.
        objDataCon.Open()
        bCon.Open()
        aCon.Open()


        ' The template is read before the offer query. Whether it is blank decides which branch
        ' builds the body.
        Body = FindSetupField("emailolapproval", "setupsystem", objDataCon, "")
        ' The query starts from the approval row (ola.seq = Seq) and joins its offer letter and
        ' applicant. Because the filter is on ola.seq, an offer without this approval row returns
        ' nothing despite the left join.
        objCmd = New SqlCommand("select o.seq,o.applnum,o.daterequested,o.expires,o.offernote,o.offerreq,ola.approver,o.startdate,o.startingsal,o.requestedby,ola.olseq,a.lastname,a.firstname,a.nickname,a.homestreet1,a.homestreet2,a.homecity,a.homestate,a.homezip,a.homephone,a.email,a.workemail,a.primaryemail,a.applicationdate,a.resume,a.coverletter,a.resumefile,a.resumefiletype,a.referralsource,a.misc1,a.misc2,a.misc3,a.misc4,a.misc5,a.misc6,a.misc7,a.misc8,a.misc9,a.misc10,a.misc11,a.misc12,a.misc13,a.misc14,a.misc15,a.misc16,a.misc17,a.misc18,a.misc19,a.misc20 from offerletter o left outer join offerletterapprovals ola on o.seq=ola.olseq inner join applicant a on o.applnum=a.applnum where ola.seq=" & FBN(Seq), objDataCon)
        dr = objCmd.ExecuteReader
        ' Only the first row is read. With no row, neither branch runs and the result stays empty.
        If dr.HasRows Then
            dr.Read()

            ' A template that is only whitespace counts as blank and falls through to the built-in
            ' layout.
            If Len(Trim(Body)) > 0 Then
                Body = "<HTML><BODY>" & Body & "</BODY></HTML>"

                ' dSec and hSec carry the same three values: applicant number, approver and
                ' database. dSec backs the Print Application link and hSec the formatted-resume
                ' link.
                dSec = New SecureQueryString
                dSec("applnum") = System.Web.HttpUtility.UrlEncode(FN(dr, "applnum"))
                dSec("userid") = System.Web.HttpUtility.UrlEncode(TU(Approver))
                dSec("dbase") = System.Web.HttpUtility.UrlEncode(dbase)

                hSec = New SecureQueryString
                hSec("applnum") = System.Web.HttpUtility.UrlEncode(FN(dr, "applnum"))
                hSec("userid") = System.Web.HttpUtility.UrlEncode(TU(Approver))
                hSec("dbase") = System.Web.HttpUtility.UrlEncode(dbase)

                ' tSec and nSec differ only in response, ACCEPT or DENY. They back the two links
                ' in {AcceptDeny}. The response is a fixed word, so it is not UrlEncoded.
                tSec = New SecureQueryString
                nSec = New SecureQueryString
                tSec("req") = System.Web.HttpUtility.UrlEncode(TU(FN(dr, "offerreq")))
                tSec("seq") = System.Web.HttpUtility.UrlEncode(TU(Seq))
                tSec("applnum") = System.Web.HttpUtility.UrlEncode(FN(dr, "applnum"))
                tSec("approver") = System.Web.HttpUtility.UrlEncode(TU(Approver))
                tSec("response") = "ACCEPT"
                tSec("dbase") = System.Web.HttpUtility.UrlEncode(dbase)
                nSec("req") = System.Web.HttpUtility.UrlEncode(TU(FN(dr, "offerreq")))
                nSec("seq") = System.Web.HttpUtility.UrlEncode(TU(Seq))
                nSec("applnum") = System.Web.HttpUtility.UrlEncode(FN(dr, "applnum"))
                nSec("approver") = System.Web.HttpUtility.UrlEncode(TU(Approver))
                nSec("response") = "DENY"
                nSec("dbase") = System.Web.HttpUtility.UrlEncode(dbase)


                ' Each placeholder is replaced by literal, case-sensitive substitution, and every
                ' occurrence is replaced. Applicant text is HtmlEncoded before insertion, so
                ' characters such as "<" in a name show as text.
                Body = Replace(Body, "{Applnum}", Trim(FN(dr, "applnum")))
                Body = Replace(Body, "{LastName}", System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "lastname"))))
                Body = Replace(Body, "{FirstName}", System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "firstname"))))
                Body = Replace(Body, "{NickName}", System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "nickname"))))
                ' Last name L and first name F give "L, F" for {LastFirst} and "F L" for
                ' {FirstLast}. The separators are added even when a part is blank.
                Body = Replace(Body, "{LastFirst}", System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "lastname")) & ", " & Trim(FN(dr, "firstname"))))
                Body = Replace(Body, "{FirstLast}", System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "firstname")) & " " & Trim(FN(dr, "lastname"))))
                Body = Replace(Body, "{Address}", System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "homestreet1")) & " " & Trim(FN(dr, "homestreet2"))))
                ' City C, state S and zip Z give "C, S Z".
                Body = Replace(Body, "{CityStZip}", System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "homecity")) & ", " & Trim(FN(dr, "homestate")) & " " & Trim(FN(dr, "homezip"))))
                Body = Replace(Body, "{HPhone}", System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "homephone"))))
                ' The primaryemail value picks the address. "W" selects workemail, and any other
                ' value, including blank, selects email.
                If TU(FN(dr, "primaryemail")) = "W" Then
                    Body = Replace(Body, "{Email}", System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "workemail"))))
                Else
                    Body = Replace(Body, "{Email}", System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "email"))))
                End If

                Body = Replace(Body, "{AppDate}", System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "applicationdate"))))
                Body = Replace(Body, "{ReferralSource}", FD(FN(dr, "referralsource"), "RF", bCon))
                ' Encoding comes before the CRLF-to-<BR> swap. In the other order, the inserted
                ' <BR> tags would themselves be encoded and show as text.
                Body = Replace(Body, "{Resume}", Replace(System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "resume"))), Chr(13) & Chr(10), "<BR>"))
                ' The formatted-resume link appears only when a resume file type is recorded.
                ' Otherwise the placeholder is removed.
                If Len(TU(FN(dr, "resumefiletype"))) > 0 Then
                    Body = Replace(Body, "{ResumeFile}", "<a href=""" & sRefURL & "AppResumeFileRemote.aspx?adata=" & hSec.ToString & """>Click here to view this applicant's formatted resume</A>")
                Else
                    Body = Replace(Body, "{ResumeFile}", "")
                End If
                ' The Print Application link is withheld only when FindSecurity returns exactly
                ' "N" for the approver stored on the row. Any other result shows the link.
                If FindSecurity("printapp", TU(FN(dr, "approver")), bCon) = "N" Then
                    Body = Replace(Body, "{Application}", "")
                Else
                    Body = Replace(Body, "{Application}", "<a href=""" & sRefURL & "AppPrint.aspx?adata=" & dSec.ToString & """ target=""_blank"">Print Application</A>")
                End If

                ' The score report link passes the applicant number as a plain query value, not
                ' through a secure query string.
                Body = Replace(Body, "{ScoreReport}", "<a href=""" & sRefURL & "ScoreReport.aspx?applnum=" & TU(FN(dr, "applnum")) & """ target=""_blank"">Print Score Report</A>")

                Body = Replace(Body, "{CoverLetter}", Replace(System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "coverletter"))), Chr(13) & Chr(10), "<BR>"))
                ' Both question placeholders call GetOLQuestions with the same arguments except
                ' the last flag: False for {OLQuestions} and True for {OLQuestionsAnswersOnly}.
                ' Like every Replace here, each call runs even when the template lacks its
                ' placeholder.
                Body = Replace(Body, "{OLQuestions}", GetOLQuestions(Trim(FN(dr, "applnum")), TU(FN(dr, "offerreq")), bCon, aCon, FN(dr, "seq"), False))
                Body = Replace(Body, "{OLQuestionsAnswersOnly}", GetOLQuestions(Trim(FN(dr, "applnum")), TU(FN(dr, "offerreq")), bCon, aCon, FN(dr, "seq"), True))


                ' The approver list is keyed by olseq, the offer letter's seq, not by the approval
                ' row's Seq.
                Body = Replace(Body, "{ApproverList}", GetOLApprovalList(Trim(FN(dr, "olseq")), ConString))

                ' {RequestedFrom} uses the approver stored on the row, while the links use the
                ' Approver parameter.
                Body = Replace(Body, "{RequestedFrom}", FUFCon("username", Trim(FN(dr, "approver")), bCon))
                Body = Replace(Body, "{RequestedFromID}", Trim(FN(dr, "approver")))

                ' A non-blank JustApproved replaces the stored requestedby as the requester, for
                ' both the name and the ID.
                If Len(Trim(JustApproved)) > 0 Then
                    Body = Replace(Body, "{RequestedBy}", FUFCon("username", Trim(JustApproved), bCon))
                    Body = Replace(Body, "{RequestedByID}", Trim(JustApproved))
                Else

                    Body = Replace(Body, "{RequestedBy}", FUFCon("username", Trim(FN(dr, "requestedby")), bCon))
                    Body = Replace(Body, "{RequestedByID}", Trim(FN(dr, "requestedby")))
                End If
                ' {OfferDate} gets the stored text as is. The month, day and year parts are filled
                ' only when IsDate accepts that text, and they come out as integers without
                ' leading zeros. A blank or unparsable start date empties all three.
                Body = Replace(Body, "{OfferDate}", Trim(FN(dr, "startdate")))
                If Len(Trim(FN(dr, "startdate"))) > 0 Then
                    If IsDate(Trim(FN(dr, "startdate"))) Then
                        Body = Replace(Body, "{OfferDateMonth}", Month(CDate(FN(dr, "startdate"))).ToString)
                        Body = Replace(Body, "{OfferDateDay}", Day(CDate(FN(dr, "startdate"))).ToString)
                        Body = Replace(Body, "{OfferDateYear}", Year(CDate(FN(dr, "startdate"))).ToString)
                    Else
                        Body = Replace(Body, "{OfferDateMonth}", "")
                        Body = Replace(Body, "{OfferDateDay}", "")
                        Body = Replace(Body, "{OfferDateYear}", "")
                    End If
                Else
                    Body = Replace(Body, "{OfferDateMonth}", "")
                    Body = Replace(Body, "{OfferDateDay}", "")
                    Body = Replace(Body, "{OfferDateYear}", "")
                End If


                ' The salary and expiry follow the same pattern as the start date: raw text for
                ' the main placeholder, parts only for a parsable date.
                Body = Replace(Body, "{OfferSal}", Trim(FN(dr, "startingsal")))
                Body = Replace(Body, "{Expires}", Trim(FN(dr, "expires")))
                If Len(Trim(FN(dr, "expires"))) > 0 Then
                    If IsDate(Trim(FN(dr, "expires"))) Then
                        Body = Replace(Body, "{ExpiresMonth}", Month(CDate(FN(dr, "expires"))).ToString)
                        Body = Replace(Body, "{ExpiresDay}", Day(CDate(FN(dr, "expires"))).ToString)
                        Body = Replace(Body, "{ExpiresYear}", Year(CDate(FN(dr, "expires"))).ToString)
                    Else
                        Body = Replace(Body, "{ExpiresMonth}", "")
                        Body = Replace(Body, "{ExpiresDay}", "")
                        Body = Replace(Body, "{ExpiresYear}", "")
                    End If
                Else
                    Body = Replace(Body, "{ExpiresMonth}", "")
                    Body = Replace(Body, "{ExpiresDay}", "")
                    Body = Replace(Body, "{ExpiresYear}", "")
                End If
                ' Unlike the other fields, the offer note is not trimmed. It is wrapped in red
                ' font markup even when empty.
                Body = Replace(Body, "{OfferNote}", "<font color=red>" & Replace(System.Web.HttpUtility.HtmlEncode(FN(dr, "offernote")), Chr(13) & Chr(10), "<BR>") & "</font>")
                Body = Replace(Body, "{ReqCode}", TU(FN(dr, "offerreq")))
                ' Each requisition field is fetched by FindReqFieldCon on bCon, one column per
                ' call, so every placeholder here costs a query. The supervisor and recruiter
                ' columns are each fetched twice: once to resolve the user name and once for the
                ' ID.
                Body = Replace(Body, "{ReqDescr}", FindReqFieldCon(FN(dr, "offerreq"), "descr", bCon))
                Body = Replace(Body, "{Supervisor}", FUFCon("username", FindReqFieldCon(TU(FN(dr, "offerreq")), "supervisor", bCon), bCon))
                Body = Replace(Body, "{SupervisorID}", FindReqFieldCon(TU(FN(dr, "offerreq")), "supervisor", bCon))
                Body = Replace(Body, "{Recruiter}", FUFCon("username", FindReqFieldCon(TU(FN(dr, "offerreq")), "recruiter", bCon), bCon))
                Body = Replace(Body, "{RecruiterID}", FindReqFieldCon(TU(FN(dr, "offerreq")), "recruiter", bCon))
                ' Coded requisition columns go through FD with a tag of their own, such as "SG" or
                ' "EE". The direct, exempt, salary range and employeereplacing values are inserted
                ' as returned.
                Body = Replace(Body, "{SalGrade}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "salarygrade", bCon), "SG", bCon))

                Body = Replace(Body, "{ReqDirect}", FindReqFieldCon(TU(FN(dr, "offerreq")), "direct", bCon))
                Body = Replace(Body, "{ReqExempt}", FindReqFieldCon(TU(FN(dr, "offerreq")), "exempt", bCon))
                Body = Replace(Body, "{ReqFromSal}", FindReqFieldCon(TU(FN(dr, "offerreq")), "fromsalary", bCon))
                Body = Replace(Body, "{ReqToSal}", FindReqFieldCon(TU(FN(dr, "offerreq")), "tosalary", bCon))
                Body = Replace(Body, "{ReqEEO}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "eeo", bCon), "EE", bCon))
                Body = Replace(Body, "{ReqFTPT}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "ftpt", bCon), "FTPT", bCon))
                Body = Replace(Body, "{ReqFT}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "functionaltitle", bCon), "RFT", bCon))
                Body = Replace(Body, "{WhyOpen}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "whyopen", bCon), "WO", bCon))
                Body = Replace(Body, "{EmployeeReplacing}", FindReqFieldCon(TU(FN(dr, "offerreq")), "employeereplacing", bCon))
                Body = Replace(Body, "{ReqOrg1}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel1", bCon), "O1", bCon))
                Body = Replace(Body, "{ReqOrg2}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel2", bCon), "O2", bCon))
                Body = Replace(Body, "{ReqOrg3}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel3", bCon), "O3", bCon))
                Body = Replace(Body, "{ReqOrg4}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel4", bCon), "O4", bCon))
                Body = Replace(Body, "{ReqOrg5}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "olevel5", bCon), "O5", bCon))
                ' RMisc1 to RMisc20 read misc1 to misc20 from the requisition and pass them to FD
                ' with tags R1 to R20.
                Body = Replace(Body, "{RMisc1}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc1", bCon), "R1", bCon))
                Body = Replace(Body, "{RMisc2}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc2", bCon), "R2", bCon))
                Body = Replace(Body, "{RMisc3}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc3", bCon), "R3", bCon))
                Body = Replace(Body, "{RMisc4}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc4", bCon), "R4", bCon))
                Body = Replace(Body, "{RMisc5}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc5", bCon), "R5", bCon))
                Body = Replace(Body, "{RMisc6}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc6", bCon), "R6", bCon))
                Body = Replace(Body, "{RMisc7}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc7", bCon), "R7", bCon))
                Body = Replace(Body, "{RMisc8}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc8", bCon), "R8", bCon))
                Body = Replace(Body, "{RMisc9}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc9", bCon), "R9", bCon))
                Body = Replace(Body, "{RMisc10}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc10", bCon), "R10", bCon))
                Body = Replace(Body, "{RMisc11}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc11", bCon), "R11", bCon))
                Body = Replace(Body, "{RMisc12}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc12", bCon), "R12", bCon))
                Body = Replace(Body, "{RMisc13}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc13", bCon), "R13", bCon))
                Body = Replace(Body, "{RMisc14}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc14", bCon), "R14", bCon))
                Body = Replace(Body, "{RMisc15}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc15", bCon), "R15", bCon))
                Body = Replace(Body, "{RMisc16}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc16", bCon), "R16", bCon))
                Body = Replace(Body, "{RMisc17}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc17", bCon), "R17", bCon))
                Body = Replace(Body, "{RMisc18}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc18", bCon), "R18", bCon))
                Body = Replace(Body, "{RMisc19}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc19", bCon), "R19", bCon))
                Body = Replace(Body, "{RMisc20}", FD(FindReqFieldCon(TU(FN(dr, "offerreq")), "misc20", bCon), "R20", bCon))
                ' AMisc1 to AMisc20 use the applicant's misc columns already in the reader, with
                ' tags A1 to A20, so they need no requisition lookup.
                Body = Replace(Body, "{AMisc1}", FD(TU(FN(dr, "misc1")), "A1", bCon))
                Body = Replace(Body, "{AMisc2}", FD(TU(FN(dr, "misc2")), "A2", bCon))
                Body = Replace(Body, "{AMisc3}", FD(TU(FN(dr, "misc3")), "A3", bCon))
                Body = Replace(Body, "{AMisc4}", FD(TU(FN(dr, "misc4")), "A4", bCon))
                Body = Replace(Body, "{AMisc5}", FD(TU(FN(dr, "misc5")), "A5", bCon))
                Body = Replace(Body, "{AMisc6}", FD(TU(FN(dr, "misc6")), "A6", bCon))
                Body = Replace(Body, "{AMisc7}", FD(TU(FN(dr, "misc7")), "A7", bCon))
                Body = Replace(Body, "{AMisc8}", FD(TU(FN(dr, "misc8")), "A8", bCon))
                Body = Replace(Body, "{AMisc9}", FD(TU(FN(dr, "misc9")), "A9", bCon))
                Body = Replace(Body, "{AMisc10}", FD(TU(FN(dr, "misc10")), "A10", bCon))
                Body = Replace(Body, "{AMisc11}", FD(TU(FN(dr, "misc11")), "A11", bCon))
                Body = Replace(Body, "{AMisc12}", FD(TU(FN(dr, "misc12")), "A12", bCon))
                Body = Replace(Body, "{AMisc13}", FD(TU(FN(dr, "misc13")), "A13", bCon))
                Body = Replace(Body, "{AMisc14}", FD(TU(FN(dr, "misc14")), "A14", bCon))
                Body = Replace(Body, "{AMisc15}", FD(TU(FN(dr, "misc15")), "A15", bCon))
                Body = Replace(Body, "{AMisc16}", FD(TU(FN(dr, "misc16")), "A16", bCon))
                Body = Replace(Body, "{AMisc17}", FD(TU(FN(dr, "misc17")), "A17", bCon))
                Body = Replace(Body, "{AMisc18}", FD(TU(FN(dr, "misc18")), "A18", bCon))
                Body = Replace(Body, "{AMisc19}", FD(TU(FN(dr, "misc19")), "A19", bCon))
                Body = Replace(Body, "{AMisc20}", FD(TU(FN(dr, "misc20")), "A20", bCon))
                ' The date and time are the server's at the moment the body is built. The date
                ' format is fixed as MM/dd/yyyy, while "T" follows the current culture's long time
                ' pattern.
                Body = Replace(Body, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                Body = Replace(Body, "{CurTime}", TimeOfDay.ToString("T"))

                ' {CRLink} shows the base URL, with its trailing "/", as both the target and the
                ' visible text.
                Body = Replace(Body, "{CRLink}", "<A href=""" & sRefURL & """>" & sRefURL & "</A>")
                ' Only EmailAccept.jpg is checked on disk, yet the deny link also uses
                ' EmailDeny.jpg from the same folder. The check uses sPhysPath while the img src
                ' uses sRefURL, so both must point at the same site. Without the image, plain
                ' Accept and Deny text links are used.
                If File.Exists(sPhysPath & "images/EmailAccept.jpg") Then
                    Body = Replace(Body, "{AcceptDeny}", "<a href=""" & sRefURL & "ApproveOfferLetterFromEmail15.aspx?adata=" & tSec.ToString & """ TARGET=CREmail><img src=""" & sRefURL & "images/EmailAccept.jpg"" alt=""Accept"" border=0></a> <a href=""" & sRefURL & "ApproveOfferLetterFromEmail15.aspx?adata=" & nSec.ToString & """ TARGET=CREmail><img src=""" & sRefURL & "images/EmailDeny.jpg"" alt=""Deny"" border=0></a>")
                Else
                    Body = Replace(Body, "{AcceptDeny}", "<a href=""" & sRefURL & "ApproveOfferLetterFromEmail15.aspx?adata=" & tSec.ToString & """ TARGET=CREmail>Accept</a> <a href=""" & sRefURL & "ApproveOfferLetterFromEmail15.aspx?adata=" & nSec.ToString & """ TARGET=CREmail>Deny</a>")
                End If

                ' A non-blank reqprintpage setting replaces the default ReqPrint.aspx. It is
                ' appended to sRefURL, so it has to be a path relative to that base.
                strPrintReqURL = FindSetupField("reqprintpage", "setupsystem", bCon, "")
                ' rSec carries requisition, approver and database for the Print Requisition link.
                ' It is built whether or not the template contains {PrintReq}.
                rSec = New SecureQueryString
                rSec("req") = System.Web.HttpUtility.UrlEncode(TU(FN(dr, "offerreq")))
                rSec("userid") = System.Web.HttpUtility.UrlEncode(TU(Approver))
                rSec("dbase") = System.Web.HttpUtility.UrlEncode(FindDBase(ConString))

                If Len(Trim(strPrintReqURL)) > 0 Then
                    Body = Replace(Body, "{PrintReq}", "<a href=""" & sRefURL & strPrintReqURL & "?adata=" & rSec.ToString & """ target=""_blank"">Print Requisition</A>")
                Else
                    Body = Replace(Body, "{PrintReq}", "<a href=""" & sRefURL & "ReqPrint.aspx?adata=" & rSec.ToString & """ target=""_blank"">Print Requisition</A>")
                End If

                ' sRet is still empty at this point, so the result is just the filled template.
                sRet = sRet + Body
            Else
                ' The built-in layout needs its own accept and deny tokens, with the same fields
                ' as tSec and nSec. Here the applicant number is passed through TU before
                ' encoding.
                yesSec = New SecureQueryString
                noSec = New SecureQueryString

                yesSec("req") = System.Web.HttpUtility.UrlEncode(TU(FN(dr, "offerreq")))
                yesSec("seq") = System.Web.HttpUtility.UrlEncode(TU(Seq))
                yesSec("applnum") = System.Web.HttpUtility.UrlEncode(TU(FN(dr, "applnum")))
                yesSec("approver") = System.Web.HttpUtility.UrlEncode(TU(Approver))
                yesSec("response") = "ACCEPT"
                yesSec("dbase") = System.Web.HttpUtility.UrlEncode(FindDBase(ConString))
                noSec("req") = System.Web.HttpUtility.UrlEncode(TU(FN(dr, "offerreq")))
                noSec("seq") = System.Web.HttpUtility.UrlEncode(TU(Seq))
                noSec("applnum") = System.Web.HttpUtility.UrlEncode(TU(FN(dr, "applnum")))
                noSec("approver") = System.Web.HttpUtility.UrlEncode(TU(Approver))
                noSec("response") = "DENY"
                noSec("dbase") = System.Web.HttpUtility.UrlEncode(FindDBase(ConString))
                ' The fixed layout is a 750px, four-column table. It holds the request sentence,
                ' the offer note, an instruction line, the accept and deny links, and then label
                ' and value pairs for the offer.
                Body = "<body>"
                Body = Body & "<table width=750px>"
                Body = Body & "<TR><TD colspan=4>"
                ' The requisition number and description appear in the sentence only when offerreq
                ' is non-blank. The requester is JustApproved when given, otherwise the stored
                ' requestedby.
                If Len(Trim(FN(dr, "offerreq"))) > 0 Then
                    If Len(Trim(JustApproved)) > 0 Then
                        Body = Body & "<B>" & FUFCon("username", TU(JustApproved), bCon) & "</B> has requested an offer approval for applicant <B>" & System.Web.HttpUtility.HtmlEncode(FindApplicantName(FN(dr, "applnum"), bCon)) & "</B> regarding requisition <B>" & FN(dr, "offerreq") & ": " & FindReqFieldCon(FN(dr, "offerreq"), "descr", bCon) & "</B>."
                    Else
                        Body = Body & "<B>" & FUFCon("username", TU(FN(dr, "requestedby")), bCon) & "</B> has requested an offer approval for applicant <B>" & System.Web.HttpUtility.HtmlEncode(FindApplicantName(FN(dr, "applnum"), bCon)) & "</B> regarding requisition <B>" & FN(dr, "offerreq") & ": " & FindReqFieldCon(FN(dr, "offerreq"), "descr", bCon) & "</B>."
                    End If

                Else
                    If Len(Trim(JustApproved)) > 0 Then
                        Body = Body & "<B>" & FUFCon("username", TU(JustApproved), bCon) & "</B> has requested an offer approval for applicant <B>" & System.Web.HttpUtility.HtmlEncode(FindApplicantName(FN(dr, "applnum"), bCon)) & "</B>."
                    Else
                        Body = Body & "<B>" & FUFCon("username", TU(FN(dr, "requestedby")), bCon) & "</B> has requested an offer approval for applicant <B>" & System.Web.HttpUtility.HtmlEncode(FindApplicantName(FN(dr, "applnum"), bCon)) & "</B>."
                    End If
                End If

                Body = Body & "</TD></TR>"
                ' The rows holding only a non-breaking space act as vertical spacers between
                ' sections.
                Body = Body & "<TR><TD colspan=4>&nbsp;</TD></TR>"
                Body = Body & "<TR><TD colspan=4><Font color=red>" & Replace(FN(dr, "offernote"), Chr(13) & Chr(10), "<BR>") & "</font></TD></TR>"
                Body = Body & "<TR><TD colspan=4>&nbsp;</TD></TR>"
                Body = Body & "<TR><TD colspan=4>"
                Body = Body & "You may accept/deny this offer directly from this email by clicking the appropriate response.  More information about this offer can be found below."
                Body = Body & "</TD></TR>"
                Body = Body & "<TR><TD colspan=4>&nbsp;</TD></TR>"
                Body = Body & "<TR><TD colspan=4>"
                ' The fallback links use the same image test as the template branch and open in
                ' the same named window, CREmail.
                If File.Exists(sPhysPath & "images/EmailAccept.jpg") Then
                    Body = Body & "<a href=""" & sRefURL & "ApproveOfferLetterFromEmail15.aspx?adata=" & yesSec.ToString & """ TARGET=CREmail><img src=" & sRefURL & "images/EmailAccept.jpg border=0></a>"
                    Body = Body & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
                    Body = Body & "<a href=""" & sRefURL & "ApproveOfferLetterFromEmail15.aspx?adata=" & noSec.ToString & """ TARGET=CREmail><img src=" & sRefURL & "images/EmailDeny.jpg border=0></a>"
                Else
                    Body = Body & "<a href=""" & sRefURL & "ApproveOfferLetterFromEmail15.aspx?adata=" & yesSec.ToString & """ TARGET=CREmail>Accept</a>"
                    Body = Body & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
                    Body = Body & "<a href=""" & sRefURL & "ApproveOfferLetterFromEmail15.aspx?adata=" & noSec.ToString & """ TARGET=CREmail>Deny</a>"
                End If
                Body = Body & "</TD></TR>"
                Body = Body & "<TR><TD colspan=4>&nbsp;</TD></TR>"
                Body = Body & "<TR>"
                Body = Body & "<TD><B>Date Requested</B></TD>"
                ' The table cells show the stored values as returned. "Requested By" shows the
                ' stored ID, not the user name, and ignores JustApproved.
                Body = Body & "<TD>" & FN(dr, "daterequested") & "</TD>"
                Body = Body & "<TD><B>Expires</B></TD>"
                Body = Body & "<TD>" & FN(dr, "expires") & "</TD>"
                Body = Body & "</TR>"
                Body = Body & "<TR>"
                Body = Body & "<TD><B>Requested By</B></TD>"
                Body = Body & "<TD>" & FN(dr, "requestedby") & "</TD>"
                Body = Body & "<TD><B>Requisition</B></TD>"
                ' Without a requisition, the cell gets a non-breaking space so the table keeps
                ' four columns in that row.
                If Len(Trim(FN(dr, "offerreq"))) > 0 Then
                    Body = Body & "<TD>" & FN(dr, "offerreq") & "<BR>" & FindReqFieldCon(FN(dr, "offerreq"), "descr", bCon) & "</TD>"
                Else
                    Body = Body & "<TD>&nbsp;</TD>"
                End If
                Body = Body & "</TR>"
                Body = Body & "<TR>"
                Body = Body & "<TD><B>Start Date</B></TD>"
                Body = Body & "<TD>" & FN(dr, "startdate") & "</TD>"
                Body = Body & "<TD><B>Starting Salary</B></TD>"
                Body = Body & "<TD>" & FN(dr, "startingsal") & "</TD>"
                Body = Body & "</TR>"
                Body = Body & "</table>"
                Body = Body & "</body>"

                sRet = sRet + Body
            End If
        End If
        ' The reader is closed before its connection whether or not a row was found. The other two
        ' connections are closed after it.
        dr.Close()
        objDataCon.Close()
        bCon.Close()
        aCon.Close()


        ' The result is the empty string or exactly one complete HTML body.
        Return sRet

    End Function


#End Region


End Class
