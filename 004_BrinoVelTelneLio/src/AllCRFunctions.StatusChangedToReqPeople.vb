Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports Telerik.Web.UI
Imports System.Object
Imports System.Math
Imports System.Net.Mime.MediaTypeNames
Imports System.Net.Mime
Imports System.Web
Imports TSHAK.Components

Partial Public Class AllCRFunctions

    '*****   These functions have to provide a connection per call   *****

    Public Shared Sub StatusChangedCon(ByVal xNewStatus As String, ByVal xOldStatus As String, ByVal xApplnum As String, ByRef con As SqlClient.SqlConnection, ByVal xUser As String, ByVal xReq As String, ByVal ToUser As String, ByVal StatusNote As String, ByVal ConString As String)
        ' Sends a notification email about an applicant's status change to the recruiter or
        ' supervisor of the given requisition. It first resolves the recipient address and stops
        ' quietly if none is found. It then builds an HTML body from the emailappstatus template
        ' in setupsystem, or from a fixed sentence when that setting is blank, and builds the
        ' subject the same way from emailappstatussubject. Placeholders in braces are filled from
        ' applicant, requisition and user lookups that all share the caller's connection, which is
        ' never opened or closed here. The finished subject and body go to SendCREmailCon in one
        ' final call.
        Dim xCRLink As String
        Dim xTo As String = ""
        Dim xBody As String = ""
        ' The base address read here prefixes every link placed in the body, so it is read before
        ' any template work begins.
        xCRLink = FindSetupField("crlink", "setup", con)
        Dim xSubj As String
        Dim Tokens As SecureQueryString
        Dim Tokens2 As SecureQueryString
        Dim PrintPage As String
        Dim SubjField As String

        ' Forces a trailing slash so page names can be appended directly: a stored base ending in
        ' "cr" becomes "cr/", giving "cr/AppPrint.aspx" rather than "crAppPrint.aspx". Trim is
        ' applied only to the test, so surrounding spaces in the stored value stay in the links.
        If Not Right(Trim(xCRLink), 1) = "/" Then xCRLink = xCRLink & "/"

        ' Find the recruiter's or supervisor's email for this requisition
        If Len(Trim(xReq)) > 0 Then
            ' ToUser decides which user id is read from the requisition: "R" takes its recruiter
            ' field and "S" its supervisor field. FindUserEmail then turns that id into an
            ' address. Any other ToUser value leaves xTo empty, so the check below skips the whole
            ' message.
            If ToUser = "R" Then
                xTo = FindUserEmail(FindReqFieldCon(xReq, "recruiter", con), con)
            ElseIf ToUser = "S" Then
                xTo = FindUserEmail(FindReqFieldCon(xReq, "supervisor", con), con)
            End If

            ' With no address, nothing is built or sent and no error is raised; the method simply
            ' returns. The body, the subject and the send all run only inside this block.
            If Len(Trim(xTo)) > 0 Then

                '****************
                ' Try to find a custom body of the message to send
                '****************
                If Len(Trim(FindSetupField("emailappstatus", "setupsystem", con))) > 0 Then
                    ' A non-blank emailappstatus setting becomes the body template; the setting is
                    ' read once for the test and again here. Each brace placeholder handled below
                    ' is replaced in turn, and any brace text not handled stays in the message
                    ' literally.
                    xBody = Trim(FindSetupField("emailappstatus", "setupsystem", con))
                    ' Tokens holds the applicant number and the acting user id. Its ToString
                    ' output becomes the adata value in the resume-file and print-application
                    ' links below.
                    Tokens = New SecureQueryString
                    Tokens("applnum") = xApplnum
                    Tokens("userid") = xUser

                    ' {Applnum} is replaced without an InStr test because the value is already in
                    ' hand. The guarded lines that follow check first, so a database lookup
                    ' happens only for placeholders the template actually contains.
                    xBody = Replace(xBody, "{Applnum}", xApplnum)
                    ' Applicant values are HTML-encoded before insertion because the body is HTML;
                    ' a name holding "<" or "&" would otherwise alter the markup. Each
                    ' FindAppFieldCon call is a separate lookup, so a combined placeholder such as
                    ' {LastFirst} costs two.
                    If InStr(xBody, "{LastName}") > 0 Then xBody = Replace(xBody, "{LastName}", HttpUtility.HtmlEncode(FindAppFieldCon(xApplnum, "lastname", con)))
                    If InStr(xBody, "{FirstName}") > 0 Then xBody = Replace(xBody, "{FirstName}", HttpUtility.HtmlEncode(FindAppFieldCon(xApplnum, "firstname", con)))
                    ' Each part is trimmed before joining, so lastname " X " and firstname "Y "
                    ' give "X, Y". A blank first name still leaves the trailing ", ".
                    If InStr(xBody, "{LastFirst}") > 0 Then xBody = Replace(xBody, "{LastFirst}", HttpUtility.HtmlEncode(Trim(FindAppFieldCon(xApplnum, "lastname", con)) & ", " & Trim(FindAppFieldCon(xApplnum, "firstname", con))))
                    If InStr(xBody, "{FirstLast}") > 0 Then xBody = Replace(xBody, "{FirstLast}", HttpUtility.HtmlEncode(Trim(FindAppFieldCon(xApplnum, "firstname", con)) & " " & Trim(FindAppFieldCon(xApplnum, "lastname", con))))
                    ' The two street lines are joined with one space, so an empty homestreet2
                    ' leaves a trailing space.
                    If InStr(xBody, "{Address}") > 0 Then xBody = Replace(xBody, "{Address}", HttpUtility.HtmlEncode(Trim(FindAppFieldCon(xApplnum, "homestreet1", con)) & " " & Trim(FindAppFieldCon(xApplnum, "homestreet2", con))))
                    ' City, state and zip are joined with a comma and then two spaces before the
                    ' zip, so city "C", state "S" and zip "1" give "C, S  1".
                    If InStr(xBody, "{CityStZip}") > 0 Then xBody = Replace(xBody, "{CityStZip}", HttpUtility.HtmlEncode(Trim(FindAppFieldCon(xApplnum, "homecity", con)) & ", " & Trim(FindAppFieldCon(xApplnum, "homestate", con)) & "  " & Trim(FindAppFieldCon(xApplnum, "homezip", con))))
                    ' The stored phone number passes through FixPhone first, and the result of
                    ' that call is what gets encoded.
                    If InStr(xBody, "{HPhone}") > 0 Then xBody = Replace(xBody, "{HPhone}", HttpUtility.HtmlEncode(FixPhone(FindAppFieldCon(xApplnum, "homephone", con))))
                    If InStr(xBody, "{Email}") > 0 Then xBody = Replace(xBody, "{Email}", HttpUtility.HtmlEncode(FindAppFieldCon(xApplnum, "email", con)))

                    ' Encoding runs before CRLF becomes <BR>. In the reverse order the tags would
                    ' be escaped and show as "&lt;BR&gt;" text, so this order keeps multi-line
                    ' resume text readable as HTML line breaks.
                    If InStr(xBody, "{Resume}") > 0 Then xBody = Replace(xBody, "{Resume}", Replace(HttpUtility.HtmlEncode(Trim(FindAppFieldCon(xApplnum, "resume", con))), vbCrLf, "<BR>"))
                    ' This lookup runs on every call, whether or not the template contains
                    ' {ResumeFile}. A non-blank resumefiletype produces a link to
                    ' AppResumeFileRemote.aspx that carries the token string. Otherwise the
                    ' placeholder is removed, so no link appears.
                    If Len(Trim(FindAppFieldCon(xApplnum, "resumefiletype", con))) > 0 Then
                        xBody = Replace(xBody, "{ResumeFile}", "<a href=" & Chr(34) & xCRLink & "AppResumeFileRemote.aspx?adata=" & Tokens.ToString & Chr(34) & ">Click here to view this applicant's formatted resume</A>")
                    Else
                        xBody = Replace(xBody, "{ResumeFile}", "")
                    End If

                    ' {Application}, {ScoreReport}, {ChangeDate}, {ChangeTime} and {CRLink} are
                    ' replaced without an InStr test because none of them needs a lookup. The
                    ' application print link opens in a new window.
                    xBody = Replace(xBody, "{Application}", "<a href=" & Chr(34) & xCRLink & "AppPrint.aspx?adata=" & Tokens.ToString & Chr(34) & " target=" & Chr(34) & "_blank" & Chr(34) & ">Print Application</A>")

                    ' Unlike the two links above, the score report link puts the applicant number
                    ' directly in an applnum parameter instead of the token string.
                    xBody = Replace(xBody, "{ScoreReport}", "<a href=" & Chr(34) & xCRLink & "ScoreReport.aspx?applnum=" & xApplnum & Chr(34) & " target=" & Chr(34) & "_blank" & Chr(34) & ">Print Score Report</A>")

                    ' The cover letter follows the same rule as the resume: encode first, then
                    ' turn CRLF into <BR>.
                    If InStr(xBody, "{CoverLetter}") > 0 Then xBody = Replace(xBody, "{CoverLetter}", Replace(HttpUtility.HtmlEncode(Trim(FindAppFieldCon(xApplnum, "coverletter", con))), vbCrLf, "<BR>"))
                    If InStr(xBody, "{AppDate}") > 0 Then xBody = Replace(xBody, "{AppDate}", HttpUtility.HtmlEncode(FindAppFieldCon(xApplnum, "applicationdate", con)))
                    ' Both status texts come from FD with the "ST" code and are inserted without
                    ' HtmlEncode, as are the other FD results below.
                    If InStr(xBody, "{OldStatus}") > 0 Then xBody = Replace(xBody, "{OldStatus}", FD(xOldStatus, "ST", con))
                    If InStr(xBody, "{NewStatus}") > 0 Then xBody = Replace(xBody, "{NewStatus}", FD(xNewStatus, "ST", con))
                    ' The note is encoded first and then wrapped in a red font tag. The tag is
                    ' added after encoding so that it stays markup while the note text does not.
                    If InStr(xBody, "{StatusNote}") > 0 Then xBody = Replace(xBody, "{StatusNote}", "<font color=red>" & HttpUtility.HtmlEncode(StatusNote) & "</font>")
                    ' The custom format puts month, day and year in that order, with a two-digit
                    ' month and day and a four-digit year. The "/" takes the current culture's
                    ' date separator, and the "T" time pattern uses the culture's long time
                    ' format. Both values come from the server clock at the moment this method
                    ' runs.
                    xBody = Replace(xBody, "{ChangeDate}", Today.ToString("MM/dd/yyyy"))
                    xBody = Replace(xBody, "{ChangeTime}", TimeOfDay.ToString("T"))
                    ' {ChangedBy} shows the username that FUFCon finds for xUser, not the raw user
                    ' id.
                    If InStr(xBody, "{ChangedBy}") > 0 Then xBody = Replace(xBody, "{ChangedBy}", FUFCon("username", xUser, con))
                    ' The link text and the href are both the normalized base address, trailing
                    ' slash included.
                    xBody = Replace(xBody, "{CRLink}", "<A href=" & Chr(34) & xCRLink & Chr(34) & ">" & xCRLink & "</A>")
                    ' Each {AMiscN} reads applicant field miscN and passes it to FD with code AN,
                    ' for N from 1 to 20. The search text includes the closing brace, so
                    ' "{AMisc1}" never matches inside "{AMisc10}" and the lower numbers cannot
                    ' consume part of the higher ones.
                    If InStr(xBody, "{AMisc1}") > 0 Then xBody = Replace(xBody, "{AMisc1}", FD(FindAppFieldCon(xApplnum, "misc1", con), "A1", con))
                    If InStr(xBody, "{AMisc2}") > 0 Then xBody = Replace(xBody, "{AMisc2}", FD(FindAppFieldCon(xApplnum, "misc2", con), "A2", con))
                    If InStr(xBody, "{AMisc3}") > 0 Then xBody = Replace(xBody, "{AMisc3}", FD(FindAppFieldCon(xApplnum, "misc3", con), "A3", con))
                    If InStr(xBody, "{AMisc4}") > 0 Then xBody = Replace(xBody, "{AMisc4}", FD(FindAppFieldCon(xApplnum, "misc4", con), "A4", con))
                    If InStr(xBody, "{AMisc5}") > 0 Then xBody = Replace(xBody, "{AMisc5}", FD(FindAppFieldCon(xApplnum, "misc5", con), "A5", con))
                    If InStr(xBody, "{AMisc6}") > 0 Then xBody = Replace(xBody, "{AMisc6}", FD(FindAppFieldCon(xApplnum, "misc6", con), "A6", con))
                    If InStr(xBody, "{AMisc7}") > 0 Then xBody = Replace(xBody, "{AMisc7}", FD(FindAppFieldCon(xApplnum, "misc7", con), "A7", con))
                    If InStr(xBody, "{AMisc8}") > 0 Then xBody = Replace(xBody, "{AMisc8}", FD(FindAppFieldCon(xApplnum, "misc8", con), "A8", con))
                    If InStr(xBody, "{AMisc9}") > 0 Then xBody = Replace(xBody, "{AMisc9}", FD(FindAppFieldCon(xApplnum, "misc9", con), "A9", con))
                    If InStr(xBody, "{AMisc10}") > 0 Then xBody = Replace(xBody, "{AMisc10}", FD(FindAppFieldCon(xApplnum, "misc10", con), "A10", con))
                    If InStr(xBody, "{AMisc11}") > 0 Then xBody = Replace(xBody, "{AMisc11}", FD(FindAppFieldCon(xApplnum, "misc11", con), "A11", con))
                    If InStr(xBody, "{AMisc12}") > 0 Then xBody = Replace(xBody, "{AMisc12}", FD(FindAppFieldCon(xApplnum, "misc12", con), "A12", con))
                    If InStr(xBody, "{AMisc13}") > 0 Then xBody = Replace(xBody, "{AMisc13}", FD(FindAppFieldCon(xApplnum, "misc13", con), "A13", con))
                    If InStr(xBody, "{AMisc14}") > 0 Then xBody = Replace(xBody, "{AMisc14}", FD(FindAppFieldCon(xApplnum, "misc14", con), "A14", con))
                    If InStr(xBody, "{AMisc15}") > 0 Then xBody = Replace(xBody, "{AMisc15}", FD(FindAppFieldCon(xApplnum, "misc15", con), "A15", con))
                    If InStr(xBody, "{AMisc16}") > 0 Then xBody = Replace(xBody, "{AMisc16}", FD(FindAppFieldCon(xApplnum, "misc16", con), "A16", con))
                    If InStr(xBody, "{AMisc17}") > 0 Then xBody = Replace(xBody, "{AMisc17}", FD(FindAppFieldCon(xApplnum, "misc17", con), "A17", con))
                    If InStr(xBody, "{AMisc18}") > 0 Then xBody = Replace(xBody, "{AMisc18}", FD(FindAppFieldCon(xApplnum, "misc18", con), "A18", con))
                    If InStr(xBody, "{AMisc19}") > 0 Then xBody = Replace(xBody, "{AMisc19}", FD(FindAppFieldCon(xApplnum, "misc19", con), "A19", con))
                    If InStr(xBody, "{AMisc20}") > 0 Then xBody = Replace(xBody, "{AMisc20}", FD(FindAppFieldCon(xApplnum, "misc20", con), "A20", con))

                    ' Requisition placeholders are resolved from the requisition record through
                    ' FindReqFieldCon, using the same InStr guard so unused fields cost no lookup.
                    If Len(Trim(xReq)) > 0 Then
                        xBody = Replace(xBody, "{ReqCode}", xReq)
                        If InStr(xBody, "{ReqDescr}") > 0 Then xBody = Replace(xBody, "{ReqDescr}", FindReqFieldCon(xReq, "descr", con))
                        ' {Supervisor} and {Recruiter} read the stored user id and then look up
                        ' its username; the ID variants insert the stored id unchanged.
                        If InStr(xBody, "{Supervisor}") > 0 Then xBody = Replace(xBody, "{Supervisor}", FUFCon("username", FindReqFieldCon(xReq, "supervisor", con), con))
                        If InStr(xBody, "{SupervisorID}") > 0 Then xBody = Replace(xBody, "{SupervisorID}", FindReqFieldCon(xReq, "supervisor", con))
                        If InStr(xBody, "{Recruiter}") > 0 Then xBody = Replace(xBody, "{Recruiter}", FUFCon("username", FindReqFieldCon(xReq, "recruiter", con), con))
                        If InStr(xBody, "{RecruiterID}") > 0 Then xBody = Replace(xBody, "{RecruiterID}", FindReqFieldCon(xReq, "recruiter", con))
                        ' The four description fields have CRLF converted to <BR> but are not
                        ' HTML-encoded, so any markup stored in them reaches the email as markup.
                        If InStr(xBody, "{ReqJD}") > 0 Then xBody = Replace(xBody, "{ReqJD}", Replace(FindReqFieldCon(xReq, "jobdesc", con), vbCrLf, "<BR>"))
                        If InStr(xBody, "{ReqKSA}") > 0 Then xBody = Replace(xBody, "{ReqKSA}", Replace(FindReqFieldCon(xReq, "ksa", con), vbCrLf, "<BR>"))
                        If InStr(xBody, "{ReqJDPublic}") > 0 Then xBody = Replace(xBody, "{ReqJDPublic}", Replace(FindReqFieldCon(xReq, "jobdescpublic", con), vbCrLf, "<BR>"))
                        If InStr(xBody, "{ReqOtherJD}") > 0 Then xBody = Replace(xBody, "{ReqOtherJD}", Replace(FindReqFieldCon(xReq, "otherdesc", con), vbCrLf, "<BR>"))
                        ' {WhyOpen} and each {ReqOrgN} pass the stored requisition value to FD
                        ' with "WO" or "ON". {EmployeeReplacing} is inserted as stored.
                        If InStr(xBody, "{WhyOpen}") > 0 Then xBody = Replace(xBody, "{WhyOpen}", FD(FindReqFieldCon(xReq, "whyopen", con), "WO", con))
                        If InStr(xBody, "{EmployeeReplacing}") > 0 Then xBody = Replace(xBody, "{EmployeeReplacing}", FindReqFieldCon(xReq, "employeereplacing", con))
                        If InStr(xBody, "{ReqOrg1}") > 0 Then xBody = Replace(xBody, "{ReqOrg1}", FD(FindReqFieldCon(xReq, "olevel1", con), "O1", con))
                        If InStr(xBody, "{ReqOrg2") > 0 Then xBody = Replace(xBody, "{ReqOrg2}", FD(FindReqFieldCon(xReq, "olevel2", con), "O2", con))
                        If InStr(xBody, "{ReqOrg3}") > 0 Then xBody = Replace(xBody, "{ReqOrg3}", FD(FindReqFieldCon(xReq, "olevel3", con), "O3", con))
                        If InStr(xBody, "{ReqOrg4}") > 0 Then xBody = Replace(xBody, "{ReqOrg4}", FD(FindReqFieldCon(xReq, "olevel4", con), "O4", con))
                        If InStr(xBody, "{ReqOrg5}") > 0 Then xBody = Replace(xBody, "{ReqOrg5}", FD(FindReqFieldCon(xReq, "olevel5", con), "O5", con))
                        ' {RMiscN} mirrors the applicant misc fields: requisition field miscN with
                        ' code RN, for N from 1 to 20, matched in the same closing-brace way.
                        If InStr(xBody, "{RMisc1}") > 0 Then xBody = Replace(xBody, "{RMisc1}", FD(FindReqFieldCon(xReq, "misc1", con), "R1", con))
                        If InStr(xBody, "{RMisc2}") > 0 Then xBody = Replace(xBody, "{RMisc2}", FD(FindReqFieldCon(xReq, "misc2", con), "R2", con))
                        If InStr(xBody, "{RMisc3}") > 0 Then xBody = Replace(xBody, "{RMisc3}", FD(FindReqFieldCon(xReq, "misc3", con), "R3", con))
                        If InStr(xBody, "{RMisc4}") > 0 Then xBody = Replace(xBody, "{RMisc4}", FD(FindReqFieldCon(xReq, "misc4", con), "R4", con))
                        If InStr(xBody, "{RMisc5}") > 0 Then xBody = Replace(xBody, "{RMisc5}", FD(FindReqFieldCon(xReq, "misc5", con), "R5", con))
                        If InStr(xBody, "{RMisc6}") > 0 Then xBody = Replace(xBody, "{RMisc6}", FD(FindReqFieldCon(xReq, "misc6", con), "R6", con))
                        If InStr(xBody, "{RMisc7}") > 0 Then xBody = Replace(xBody, "{RMisc7}", FD(FindReqFieldCon(xReq, "misc7", con), "R7", con))
                        If InStr(xBody, "{RMisc8}") > 0 Then xBody = Replace(xBody, "{RMisc8}", FD(FindReqFieldCon(xReq, "misc8", con), "R8", con))
                        If InStr(xBody, "{RMisc9}") > 0 Then xBody = Replace(xBody, "{RMisc9}", FD(FindReqFieldCon(xReq, "misc9", con), "R9", con))
                        If InStr(xBody, "{RMisc10}") > 0 Then xBody = Replace(xBody, "{RMisc10}", FD(FindReqFieldCon(xReq, "misc10", con), "R10", con))
                        If InStr(xBody, "{RMisc11}") > 0 Then xBody = Replace(xBody, "{RMisc11}", FD(FindReqFieldCon(xReq, "misc11", con), "R11", con))
                        If InStr(xBody, "{RMisc12}") > 0 Then xBody = Replace(xBody, "{RMisc12}", FD(FindReqFieldCon(xReq, "misc12", con), "R12", con))
                        If InStr(xBody, "{RMisc13}") > 0 Then xBody = Replace(xBody, "{RMisc13}", FD(FindReqFieldCon(xReq, "misc13", con), "R13", con))
                        If InStr(xBody, "{RMisc14}") > 0 Then xBody = Replace(xBody, "{RMisc14}", FD(FindReqFieldCon(xReq, "misc14", con), "R14", con))
                        If InStr(xBody, "{RMisc15}") > 0 Then xBody = Replace(xBody, "{RMisc15}", FD(FindReqFieldCon(xReq, "misc15", con), "R15", con))
                        If InStr(xBody, "{RMisc16}") > 0 Then xBody = Replace(xBody, "{RMisc16}", FD(FindReqFieldCon(xReq, "misc16", con), "R16", con))
                        If InStr(xBody, "{RMisc17}") > 0 Then xBody = Replace(xBody, "{RMisc17}", FD(FindReqFieldCon(xReq, "misc17", con), "R17", con))
                        If InStr(xBody, "{RMisc18}") > 0 Then xBody = Replace(xBody, "{RMisc18}", FD(FindReqFieldCon(xReq, "misc18", con), "R18", con))
                        If InStr(xBody, "{RMisc19}") > 0 Then xBody = Replace(xBody, "{RMisc19}", FD(FindReqFieldCon(xReq, "misc19", con), "R19", con))
                        If InStr(xBody, "{RMisc20}") > 0 Then xBody = Replace(xBody, "{RMisc20}", FD(FindReqFieldCon(xReq, "misc20", con), "R20", con))
                    Else
                        xBody = Replace(xBody, "{ReqCode}", "")
                        xBody = Replace(xBody, "{ReqDescr}", "")
                        xBody = Replace(xBody, "{Supervisor}", "")
                        xBody = Replace(xBody, "{SupervisorID}", "")
                        xBody = Replace(xBody, "{Recruiter}", "")
                        xBody = Replace(xBody, "{RecruiterID}", "")
                        xBody = Replace(xBody, "{WhyOpen}", "")
                        xBody = Replace(xBody, "{EmployeeReplacing}", "")
                        xBody = Replace(xBody, "{ReqOrg1}", "")
                        xBody = Replace(xBody, "{ReqOrg2}", "")
                        xBody = Replace(xBody, "{ReqOrg3}", "")
                        xBody = Replace(xBody, "{ReqOrg4}", "")
                        xBody = Replace(xBody, "{ReqOrg5}", "")
                        xBody = Replace(xBody, "{RMisc1}", "")
                        xBody = Replace(xBody, "{RMisc2}", "")
                        xBody = Replace(xBody, "{RMisc3}", "")
                        xBody = Replace(xBody, "{RMisc4}", "")
                        xBody = Replace(xBody, "{RMisc5}", "")
                        xBody = Replace(xBody, "{RMisc6}", "")
                        xBody = Replace(xBody, "{RMisc7}", "")
                        xBody = Replace(xBody, "{RMisc8}", "")
                        xBody = Replace(xBody, "{RMisc9}", "")
                        xBody = Replace(xBody, "{RMisc10}", "")
                        xBody = Replace(xBody, "{RMisc11}", "")
                        xBody = Replace(xBody, "{RMisc12}", "")
                        xBody = Replace(xBody, "{RMisc13}", "")
                        xBody = Replace(xBody, "{RMisc14}", "")
                        xBody = Replace(xBody, "{RMisc15}", "")
                        xBody = Replace(xBody, "{RMisc16}", "")
                        xBody = Replace(xBody, "{RMisc17}", "")
                        xBody = Replace(xBody, "{RMisc18}", "")
                        xBody = Replace(xBody, "{RMisc19}", "")
                        xBody = Replace(xBody, "{RMisc20}", "")
                    End If
                        ' The {PrintReq} link is built after the requisition block, whichever
                        ' branch ran. A non-blank reqprintpage setting names the print page to
                        ' use.
                        PrintPage = FindSetupField("reqprintpage", "setupsystem", con)
                        Tokens2 = New SecureQueryString
                        ' Each value is URL-encoded before it goes into Tokens2. userid carries
                        ' xTo, the recipient address. dbase comes from FindDBase applied to
                        ' ConString, the only place ConString is used in this method.
                        Tokens2("req") = System.Web.HttpUtility.UrlEncode(xReq)
                        Tokens2("userid") = System.Web.HttpUtility.UrlEncode(xTo)
                        Tokens2("dbase") = System.Web.HttpUtility.UrlEncode(FindDBase(ConString))
                        ' For example, a reqprintpage of "P.aspx" yields base & "P.aspx?adata=" &
                        ' token.
                        If Len(Trim(PrintPage)) > 0 Then
                            xBody = Replace(xBody, "{PrintReq}", "<a href=" & Chr(34) & xCRLink & PrintPage & "?adata=" & Tokens2.ToString & Chr(34) & " target=" & Chr(34) & "_blank" & Chr(34) & ">Print Requisition</A>")
                        Else
                            ' With reqprintpage blank, ReqPrint.aspx is used with the same token
                            ' string and new-window target.
                            xBody = Replace(xBody, "{PrintReq}", "<a href=" & Chr(34) & xCRLink & "ReqPrint.aspx?adata=" & Tokens2.ToString & Chr(34) & " target=" & Chr(34) & "_blank" & Chr(34) & ">Print Requisition</A>")
                        End If


                ElseIf Len(Trim(xOldStatus)) > 0 Then
                    ' Without a template, a fixed HTML sentence is used instead. This form is
                    ' chosen when an old status exists and reads "from <old> to <new>", with the
                    ' user name, the encoded applicant name, the status texts, the date and the
                    ' time in bold.
                    xBody = "This is to inform you that <B>" & FUFCon("username", xUser, con) & "</B> has changed the status of applicant <B>" & HttpUtility.HtmlEncode(FindApplicantName(xApplnum, con)) & "</B> from <B>" & FD(xOldStatus, "ST", con) & "</B> to <B>" & FD(xNewStatus, "ST", con) & "</B> on <B>" & Today.ToString("MM/dd/yyyy") & "</B> at <B>" & TimeOfDay.ToString("T") & "</B>"
                Else
                    ' When the old status is blank the "from" part is dropped, so a first status
                    ' assignment reads only "to <new>".
                    xBody = "This is to inform you that <B>" & FUFCon("username", xUser, con) & "</B> has changed the status of applicant <B>" & HttpUtility.HtmlEncode(FindApplicantName(xApplnum, con)) & "</B> to <B>" & FD(xNewStatus, "ST", con) & "</B> on <B>" & Today.ToString("MM/dd/yyyy") & "</B> at <B>" & TimeOfDay.ToString("T") & "</B>"
                End If

                '******************
                ' END Try to find a custom body for the message
                '******************

                '*****************
                '   SUBJECT
                '*****************

                '----- Find the subject line
                '***************
                xSubj = ""
                ' The subject is built the same way from emailappstatussubject, again read twice.
                ' A blank setting falls through to a default built from the applicant name.
                If Len(Trim(FindSetupField("emailappstatussubject", "setupsystem", con))) > 0 Then
                    SubjField = Trim(FindSetupField("emailappstatussubject", "setupsystem", con))
                    ' Values here are inserted without HTML encoding. The subject handles only
                    ' these plain-text placeholders, so {Resume}, {CoverLetter}, {StatusNote},
                    ' {ChangedBy}, {CRLink}, every link placeholder and the four description
                    ' fields stay literal if they appear in a subject template.
                    SubjField = Replace(SubjField, "{Applnum}", xApplnum)
                    If InStr(SubjField, "{LastName}") > 0 Then SubjField = Replace(SubjField, "{LastName}", FindAppFieldCon(xApplnum, "lastname", con))
                    If InStr(SubjField, "{FirstName}") > 0 Then SubjField = Replace(SubjField, "{FirstName}", FindAppFieldCon(xApplnum, "firstname", con))
                    If InStr(SubjField, "{LastFirst}") > 0 Then SubjField = Replace(SubjField, "{LastFirst}", Trim(FindAppFieldCon(xApplnum, "lastname", con)) & ", " & Trim(FindAppFieldCon(xApplnum, "firstname", con)))
                    If InStr(SubjField, "{FirstLast}") > 0 Then SubjField = Replace(SubjField, "{FirstLast}", Trim(FindAppFieldCon(xApplnum, "firstname", con)) & " " & Trim(FindAppFieldCon(xApplnum, "lastname", con)))
                    If InStr(SubjField, "{Address}") > 0 Then SubjField = Replace(SubjField, "{Address}", Trim(FindAppFieldCon(xApplnum, "homestreet1", con)) & " " & Trim(FindAppFieldCon(xApplnum, "homestreet2", con)))
                    If InStr(SubjField, "{CityStZip}") > 0 Then SubjField = Replace(SubjField, "{CityStZip}", Trim(FindAppFieldCon(xApplnum, "homecity", con)) & ", " & Trim(FindAppFieldCon(xApplnum, "homestate", con)) & "  " & Trim(FindAppFieldCon(xApplnum, "homezip", con)))
                    If InStr(SubjField, "{HPhone}") > 0 Then SubjField = Replace(SubjField, "{HPhone}", FixPhone(FindAppFieldCon(xApplnum, "homephone", con)))
                    If InStr(SubjField, "{Email}") > 0 Then SubjField = Replace(SubjField, "{Email}", FindAppFieldCon(xApplnum, "email", con))
                    If InStr(SubjField, "{AppDate}") > 0 Then SubjField = Replace(SubjField, "{AppDate}", FindAppFieldCon(xApplnum, "applicationdate", con))
                    If InStr(SubjField, "{OldStatus}") > 0 Then SubjField = Replace(SubjField, "{OldStatus}", FD(xOldStatus, "ST", con))
                    If InStr(SubjField, "{NewStatus}") > 0 Then SubjField = Replace(SubjField, "{NewStatus}", FD(xNewStatus, "ST", con))
                    ' Date and time are taken again here in the same formats as in the body. If
                    ' the clock crosses a second or midnight between the two reads, the body and
                    ' subject can show different values.
                    SubjField = Replace(SubjField, "{ChangeDate}", Today.ToString("MM/dd/yyyy"))
                    SubjField = Replace(SubjField, "{ChangeTime}", TimeOfDay.ToString("T"))
                    ' The applicant misc fields use the same field names and FD codes as in the
                    ' body.
                    If InStr(SubjField, "{AMisc1}") > 0 Then SubjField = Replace(SubjField, "{AMisc1}", FD(FindAppFieldCon(xApplnum, "misc1", con), "A1", con))
                    If InStr(SubjField, "{AMisc2}") > 0 Then SubjField = Replace(SubjField, "{AMisc2}", FD(FindAppFieldCon(xApplnum, "misc2", con), "A2", con))
                    If InStr(SubjField, "{AMisc3}") > 0 Then SubjField = Replace(SubjField, "{AMisc3}", FD(FindAppFieldCon(xApplnum, "misc3", con), "A3", con))
                    If InStr(SubjField, "{AMisc4}") > 0 Then SubjField = Replace(SubjField, "{AMisc4}", FD(FindAppFieldCon(xApplnum, "misc4", con), "A4", con))
                    If InStr(SubjField, "{AMisc5}") > 0 Then SubjField = Replace(SubjField, "{AMisc5}", FD(FindAppFieldCon(xApplnum, "misc5", con), "A5", con))
                    If InStr(SubjField, "{AMisc6}") > 0 Then SubjField = Replace(SubjField, "{AMisc6}", FD(FindAppFieldCon(xApplnum, "misc6", con), "A6", con))
                    If InStr(SubjField, "{AMisc7}") > 0 Then SubjField = Replace(SubjField, "{AMisc7}", FD(FindAppFieldCon(xApplnum, "misc7", con), "A7", con))
                    If InStr(SubjField, "{AMisc8}") > 0 Then SubjField = Replace(SubjField, "{AMisc8}", FD(FindAppFieldCon(xApplnum, "misc8", con), "A8", con))
                    If InStr(SubjField, "{AMisc9}") > 0 Then SubjField = Replace(SubjField, "{AMisc9}", FD(FindAppFieldCon(xApplnum, "misc9", con), "A9", con))
                    If InStr(SubjField, "{AMisc10}") > 0 Then SubjField = Replace(SubjField, "{AMisc10}", FD(FindAppFieldCon(xApplnum, "misc10", con), "A10", con))
                    If InStr(SubjField, "{AMisc11}") > 0 Then SubjField = Replace(SubjField, "{AMisc11}", FD(FindAppFieldCon(xApplnum, "misc11", con), "A11", con))
                    If InStr(SubjField, "{AMisc12}") > 0 Then SubjField = Replace(SubjField, "{AMisc12}", FD(FindAppFieldCon(xApplnum, "misc12", con), "A12", con))
                    If InStr(SubjField, "{AMisc13}") > 0 Then SubjField = Replace(SubjField, "{AMisc13}", FD(FindAppFieldCon(xApplnum, "misc13", con), "A13", con))
                    If InStr(SubjField, "{AMisc14}") > 0 Then SubjField = Replace(SubjField, "{AMisc14}", FD(FindAppFieldCon(xApplnum, "misc14", con), "A14", con))
                    If InStr(SubjField, "{AMisc15}") > 0 Then SubjField = Replace(SubjField, "{AMisc15}", FD(FindAppFieldCon(xApplnum, "misc15", con), "A15", con))
                    If InStr(SubjField, "{AMisc16}") > 0 Then SubjField = Replace(SubjField, "{AMisc16}", FD(FindAppFieldCon(xApplnum, "misc16", con), "A16", con))
                    If InStr(SubjField, "{AMisc17}") > 0 Then SubjField = Replace(SubjField, "{AMisc17}", FD(FindAppFieldCon(xApplnum, "misc17", con), "A17", con))
                    If InStr(SubjField, "{AMisc18}") > 0 Then SubjField = Replace(SubjField, "{AMisc18}", FD(FindAppFieldCon(xApplnum, "misc18", con), "A18", con))
                    If InStr(SubjField, "{AMisc19}") > 0 Then SubjField = Replace(SubjField, "{AMisc19}", FD(FindAppFieldCon(xApplnum, "misc19", con), "A19", con))
                    If InStr(SubjField, "{AMisc20}") > 0 Then SubjField = Replace(SubjField, "{AMisc20}", FD(FindAppFieldCon(xApplnum, "misc20", con), "A20", con))

                    ' Requisition fields in the subject use the same lookups and codes as the body
                    ' block, minus the description fields.
                    If Len(Trim(xReq)) > 0 Then
                        SubjField = Replace(SubjField, "{ReqCode}", xReq)
                        If InStr(SubjField, "{ReqDescr}") > 0 Then SubjField = Replace(SubjField, "{ReqDescr}", FindReqFieldCon(xReq, "descr", con))
                        If InStr(SubjField, "{Supervisor}") > 0 Then SubjField = Replace(SubjField, "{Supervisor}", FUFCon("username", FindReqFieldCon(xReq, "supervisor", con), con))
                        If InStr(SubjField, "{SupervisorID}") > 0 Then SubjField = Replace(SubjField, "{SupervisorID}", FindReqFieldCon(xReq, "supervisor", con))
                        If InStr(SubjField, "{Recruiter}") > 0 Then SubjField = Replace(SubjField, "{Recruiter}", FUFCon("username", FindReqFieldCon(xReq, "recruiter", con), con))
                        If InStr(SubjField, "{RecruiterID}") > 0 Then SubjField = Replace(SubjField, "{RecruiterID}", FindReqFieldCon(xReq, "recruiter", con))
                        If InStr(SubjField, "{WhyOpen}") > 0 Then SubjField = Replace(SubjField, "{WhyOpen}", FD(FindReqFieldCon(xReq, "whyopen", con), "WO", con))
                        If InStr(SubjField, "{EmployeeReplacing}") > 0 Then SubjField = Replace(SubjField, "{EmployeeReplacing}", FindReqFieldCon(xReq, "employeereplacing", con))
                        If InStr(SubjField, "{ReqOrg1}") > 0 Then SubjField = Replace(SubjField, "{ReqOrg1}", FD(FindReqFieldCon(xReq, "olevel1", con), "O1", con))
                        If InStr(SubjField, "{ReqOrg2") > 0 Then SubjField = Replace(SubjField, "{ReqOrg2}", FD(FindReqFieldCon(xReq, "olevel2", con), "O2", con))
                        If InStr(SubjField, "{ReqOrg3}") > 0 Then SubjField = Replace(SubjField, "{ReqOrg3}", FD(FindReqFieldCon(xReq, "olevel3", con), "O3", con))
                        If InStr(SubjField, "{ReqOrg4}") > 0 Then SubjField = Replace(SubjField, "{ReqOrg4}", FD(FindReqFieldCon(xReq, "olevel4", con), "O4", con))
                        If InStr(SubjField, "{ReqOrg5}") > 0 Then SubjField = Replace(SubjField, "{ReqOrg5}", FD(FindReqFieldCon(xReq, "olevel5", con), "O5", con))
                        If InStr(SubjField, "{RMisc1}") > 0 Then SubjField = Replace(SubjField, "{RMisc1}", FD(FindReqFieldCon(xReq, "misc1", con), "R1", con))
                        If InStr(SubjField, "{RMisc2}") > 0 Then SubjField = Replace(SubjField, "{RMisc2}", FD(FindReqFieldCon(xReq, "misc2", con), "R2", con))
                        If InStr(SubjField, "{RMisc3}") > 0 Then SubjField = Replace(SubjField, "{RMisc3}", FD(FindReqFieldCon(xReq, "misc3", con), "R3", con))
                        If InStr(SubjField, "{RMisc4}") > 0 Then SubjField = Replace(SubjField, "{RMisc4}", FD(FindReqFieldCon(xReq, "misc4", con), "R4", con))
                        If InStr(SubjField, "{RMisc5}") > 0 Then SubjField = Replace(SubjField, "{RMisc5}", FD(FindReqFieldCon(xReq, "misc5", con), "R5", con))
                        If InStr(SubjField, "{RMisc6}") > 0 Then SubjField = Replace(SubjField, "{RMisc6}", FD(FindReqFieldCon(xReq, "misc6", con), "R6", con))
                        If InStr(SubjField, "{RMisc7}") > 0 Then SubjField = Replace(SubjField, "{RMisc7}", FD(FindReqFieldCon(xReq, "misc7", con), "R7", con))
                        If InStr(SubjField, "{RMisc8}") > 0 Then SubjField = Replace(SubjField, "{RMisc8}", FD(FindReqFieldCon(xReq, "misc8", con), "R8", con))
                        If InStr(SubjField, "{RMisc9}") > 0 Then SubjField = Replace(SubjField, "{RMisc9}", FD(FindReqFieldCon(xReq, "misc9", con), "R9", con))
                        If InStr(SubjField, "{RMisc10}") > 0 Then SubjField = Replace(SubjField, "{RMisc10}", FD(FindReqFieldCon(xReq, "misc10", con), "R10", con))
                        If InStr(SubjField, "{RMisc11}") > 0 Then SubjField = Replace(SubjField, "{RMisc11}", FD(FindReqFieldCon(xReq, "misc11", con), "R11", con))
                        If InStr(SubjField, "{RMisc12}") > 0 Then SubjField = Replace(SubjField, "{RMisc12}", FD(FindReqFieldCon(xReq, "misc12", con), "R12", con))
                        If InStr(SubjField, "{RMisc13}") > 0 Then SubjField = Replace(SubjField, "{RMisc13}", FD(FindReqFieldCon(xReq, "misc13", con), "R13", con))
                        If InStr(SubjField, "{RMisc14}") > 0 Then SubjField = Replace(SubjField, "{RMisc14}", FD(FindReqFieldCon(xReq, "misc14", con), "R14", con))
                        If InStr(SubjField, "{RMisc15}") > 0 Then SubjField = Replace(SubjField, "{RMisc15}", FD(FindReqFieldCon(xReq, "misc15", con), "R15", con))
                        If InStr(SubjField, "{RMisc16}") > 0 Then SubjField = Replace(SubjField, "{RMisc16}", FD(FindReqFieldCon(xReq, "misc16", con), "R16", con))
                        If InStr(SubjField, "{RMisc17}") > 0 Then SubjField = Replace(SubjField, "{RMisc17}", FD(FindReqFieldCon(xReq, "misc17", con), "R17", con))
                        If InStr(SubjField, "{RMisc18}") > 0 Then SubjField = Replace(SubjField, "{RMisc18}", FD(FindReqFieldCon(xReq, "misc18", con), "R18", con))
                        If InStr(SubjField, "{RMisc19}") > 0 Then SubjField = Replace(SubjField, "{RMisc19}", FD(FindReqFieldCon(xReq, "misc19", con), "R19", con))
                        If InStr(SubjField, "{RMisc20}") > 0 Then SubjField = Replace(SubjField, "{RMisc20}", FD(FindReqFieldCon(xReq, "misc20", con), "R20", con))
                    Else
                        SubjField = Replace(SubjField, "{ReqCode}", "")
                        SubjField = Replace(SubjField, "{ReqDescr}", "")
                        SubjField = Replace(SubjField, "{Supervisor}", "")
                        SubjField = Replace(SubjField, "{SupervisorID}", "")
                        SubjField = Replace(SubjField, "{Recruiter}", "")
                        SubjField = Replace(SubjField, "{RecruiterID}", "")
                        SubjField = Replace(SubjField, "{WhyOpen}", "")
                        SubjField = Replace(SubjField, "{EmployeeReplacing}", "")
                        SubjField = Replace(SubjField, "{ReqOrg1}", "")
                        SubjField = Replace(SubjField, "{ReqOrg2}", "")
                        SubjField = Replace(SubjField, "{ReqOrg3}", "")
                        SubjField = Replace(SubjField, "{ReqOrg4}", "")
                        SubjField = Replace(SubjField, "{ReqOrg5}", "")
                        SubjField = Replace(SubjField, "{RMisc1}", "")
                        SubjField = Replace(SubjField, "{RMisc2}", "")
                        SubjField = Replace(SubjField, "{RMisc3}", "")
                        SubjField = Replace(SubjField, "{RMisc4}", "")
                        SubjField = Replace(SubjField, "{RMisc5}", "")
                        SubjField = Replace(SubjField, "{RMisc6}", "")
                        SubjField = Replace(SubjField, "{RMisc7}", "")
                        SubjField = Replace(SubjField, "{RMisc8}", "")
                        SubjField = Replace(SubjField, "{RMisc9}", "")
                        SubjField = Replace(SubjField, "{RMisc10}", "")
                        SubjField = Replace(SubjField, "{RMisc11}", "")
                        SubjField = Replace(SubjField, "{RMisc12}", "")
                        SubjField = Replace(SubjField, "{RMisc13}", "")
                        SubjField = Replace(SubjField, "{RMisc14}", "")
                        SubjField = Replace(SubjField, "{RMisc15}", "")
                        SubjField = Replace(SubjField, "{RMisc16}", "")
                        SubjField = Replace(SubjField, "{RMisc17}", "")
                        SubjField = Replace(SubjField, "{RMisc18}", "")
                        SubjField = Replace(SubjField, "{RMisc19}", "")
                        SubjField = Replace(SubjField, "{RMisc20}", "")
                    End If

                    ' The filled template becomes the subject; any unreplaced braces are kept
                    ' exactly as written.
                    xSubj = SubjField
                Else
                    ' The default subject is a fixed prefix followed by the FindApplicantName
                    ' result, inserted without encoding.
                    xSubj = "Applicant Status Change - " & FindApplicantName(xApplnum, con)
                End If

                ' The first argument is FindUserFromEmail applied to xUser, followed by the
                ' recipient, subject and body built above and the same connection. This is the
                ' method's only send, and it runs once per call after both parts are complete.
                SendCREmailCon(FindUserFromEmail(xUser, con), xTo, xSubj, xBody, con, xUser, True, Nothing, "H")

            End If
        End If

    End Sub

End Class
