Imports System
Imports System.IO
Imports System.Xml.XPath
Imports System.Collections
Imports System.Data.SqlClient
Imports TSHAK.Components
Imports System.Web
Imports System.Web.Mail
Imports Telerik.Web.UI

Partial Public Class AllCRFunctions

#Region "Shared Functions"

    ''' <summary>
    ''' Builds and returns the HTML body of an approval-request email for one requisition, or an
    ''' empty string when no requisition row matches Req. Three connections are opened on ConString
    ''' because readers stay open while other queries run: RS holds CN, lookups and the note-type
    ''' list run on CN2, and per-type note queries run on CN3. When the "emailreqapproval" setup
    ''' text is non-blank it is used as a template whose placeholders are filled from the
    ''' requisition row, lookups and generated links. Otherwise a fixed table layout is built. Both
    ''' branches embed Accept and Deny links to ApproveRequisitionFromEmail15.aspx whose adata value
    ''' is a SecureQueryString payload.
    ''' </summary>
    Public Shared Function ReqApprovalEmail(ByVal Req As String, ByVal Approver As String, ByVal UserName As String, ByVal UserCache As Hashtable, ByVal ConString As String, ByVal Reminder As Boolean, ByVal NextInLine As Boolean, ByVal ApprovalList As String, ByVal ApprovalSeq As String, ByVal PhysPath As String, Optional ByVal InternalEmail As Boolean = False) As String

        ' Start empty, so a requisition code with no matching row returns "".
        ReqApprovalEmail = ""
        Dim strPhysPath As String = PhysPath

        ' A SqlDataReader keeps its connection busy until closed, so nested queries need their own
        ' connection unless the connection string enables multiple active result sets; merging CN,
        ' CN2 and CN3 would make ExecuteReader fail while an outer reader is open.
        Dim CN As SqlClient.SqlConnection
        Dim CN2 As SqlClient.SqlConnection
        Dim CN3 As SqlClient.SqlConnection
        CN = New SqlClient.SqlConnection(ConString)
        CN2 = New SqlClient.SqlConnection(ConString)
        CN3 = New SqlClient.SqlConnection(ConString)

        Dim RS, RS2, RS3 As SqlClient.SqlDataReader
        Dim CM, CM2, CM3 As SqlClient.SqlCommand
        CN.Open()
        CN2.Open()
        CN3.Open()

        ' The link base is made to end in "/" so page and image names can be appended directly,
        ' e.g. "host/cr" becomes "host/cr/" and the accept link becomes
        ' "host/cr/ApproveRequisitionFromEmail15.aspx?adata=...".
        Dim CRLink As String = FindSetupField("crlink", "setup", CN, "")
        If Right(Trim(CRLink), 1) <> "/" Then
            CRLink = CRLink & "/"
        End If

        ' The physical path gets the same trailing "/" because it is used only to test whether
        ' images/EmailAccept.jpg exists on disk.
        If Right(Trim(strPhysPath), 1) <> "/" Then
            strPhysPath = strPhysPath & "/"
        End If

        ' AdditionalInfo is derived from ApprovalSeq and shown in red in both branches; all three
        ' setup reads run on CN before RS takes it over.
        Dim AdditionalInfo As String = FindAdditionalInfoCon(ApprovalSeq, CN)
        Dim mail_body As String = FindSetupField("emailreqapproval", "setupsystem", CN, "")
        Dim sReqPrintPageName As String = FindSetupField("reqprintpage", "setupsystem", CN, "")

        ' Matches the requisition on its trimmed, upper-cased code. The left join to codetables
        ' with wtable 'RS' keeps the row even when the status has no description, and only the
        ' first row read is used.
        CM = New SqlClient.SqlCommand("select r.code,r.descr,r.jobdesc,r.ksa,r.jobdescpublic,r.otherdesc,r.recruiter,r.supervisor,r.status,r.statusdate,r.opendate,r.dateneeded,r.jobtype,r.fromsalary,r.tosalary,r.salarygrade,r.whyopen,r.ftpt,r.direct,r.exempt,r.olevel1,r.olevel2,r.olevel3,r.olevel4,r.olevel5,r.misc1,r.misc2,r.misc3,r.misc4,r.misc5,r.misc6,r.misc7,r.misc8,r.misc9,r.misc10,r.misc11,r.misc12,r.misc13,r.misc14,r.misc15,r.misc16,r.misc17,r.misc18,r.misc19,r.misc20,r.employeereplacing,r.realopenings,ct.descr as StatusDesc from requisition r left outer join codetables ct on r.status=ct.code and ct.wtable='RS' where rtrim(upper(r.code))=@code", CN)
        CM.Parameters.AddWithValue("@code", TU(Req))
        RS = CM.ExecuteReader
        ' With no matching row neither branch runs, and the readers and connections are still
        ' closed below.
        If RS.HasRows = True Then
            RS.Read()
            If Len(Trim(mail_body)) > 0 Then
                ' The template is wrapped in HTML and BODY tags; its trimmed length alone decides
                ' between the template and the fixed layout.
                mail_body = "<HTML><BODY>" & mail_body & "</BODY></HTML>"
                ' data and data3 carry the same req, approver and dbase values and differ only in
                ' response, ACCEPT versus DENY; each value is URL-encoded before being stored, and
                ' the ToString result becomes the adata query value.
                Dim data As New TSHAK.Components.SecureQueryString()
                Dim data3 As New TSHAK.Components.SecureQueryString()
                data("req") = System.Web.HttpUtility.UrlEncode(TU(Req))
                data("approver") = System.Web.HttpUtility.UrlEncode(TU(Approver))
                data("response") = "ACCEPT"
                data("dbase") = System.Web.HttpUtility.UrlEncode(FindDBase(ConString))

                data3("req") = System.Web.HttpUtility.UrlEncode(TU(Req))
                data3("approver") = System.Web.HttpUtility.UrlEncode(TU(Approver))
                data3("response") = "DENY"
                data3("dbase") = System.Web.HttpUtility.UrlEncode(FindDBase(ConString))

                ' Each Replace swaps every occurrence and matches case-sensitively; placeholders
                ' absent from the template are skipped, and placeholders the code does not handle
                ' stay in the body as literal text.
                mail_body = Replace(mail_body, "{ReqCode}", TU(FN(RS, "code")))
                mail_body = Replace(mail_body, "{ReqDescr}", FN(RS, "descr"))
                ' Name and description lookups go through CN2 because RS is still open on CN.
                mail_body = Replace(mail_body, "{Supervisor}", FUFCon("username", TU(FN(RS, "supervisor")), CN2))
                mail_body = Replace(mail_body, "{SupervisorID}", TU(FN(RS, "supervisor")))
                mail_body = Replace(mail_body, "{Recruiter}", FUFCon("username", TU(FN(RS, "recruiter")), CN2))
                mail_body = Replace(mail_body, "{RecruiterID}", TU(FN(RS, "recruiter")))
                mail_body = Replace(mail_body, "{ReqType}", FD(TU(FN(RS, "jobtype")), "RT", CN2))
                mail_body = Replace(mail_body, "{ReqStatus}", FD(TU(FN(RS, "status")), "RS", CN2))
                mail_body = Replace(mail_body, "{ReqStatusDate}", FN(RS, "statusdate"))
                mail_body = Replace(mail_body, "{ReqOpenDate}", FN(RS, "opendate"))
                mail_body = Replace(mail_body, "{DateNeeded}", FN(RS, "dateneeded"))
                mail_body = Replace(mail_body, "{Openings}", FN(RS, "realopenings"))
                mail_body = Replace(mail_body, "{SalGrade}", FD(FN(RS, "salarygrade"), "SG", CN2))
                mail_body = Replace(mail_body, "{FromSal}", FN(RS, "fromsalary"))
                mail_body = Replace(mail_body, "{ToSal}", FN(RS, "tosalary"))
                mail_body = Replace(mail_body, "{WhyOpen}", FD(TU(FN(RS, "whyopen")), "WO", CN2))
                mail_body = Replace(mail_body, "{FTPT}", FN(RS, "ftpt"))
                mail_body = Replace(mail_body, "{Direct}", FN(RS, "direct"))
                ' {Exempt} is replaced only when the value is Y or N after TU; for a blank or any
                ' other value the placeholder stays in the body.
                If Len(Trim(FN(RS, "exempt"))) > 0 Then
                    If TU(FN(RS, "exempt")) = "Y" Then
                        mail_body = Replace(mail_body, "{Exempt}", "Exempt")
                    ElseIf TU(FN(RS, "exempt")) = "N" Then
                        mail_body = Replace(mail_body, "{Exempt}", "Non-exempt")
                    End If
                End If
                mail_body = Replace(mail_body, "{EmpRep}", FN(RS, "employeereplacing"))
                ' Multi-line fields turn CRLF into <BR> so their line breaks show in HTML; a bare
                ' LF is not converted.
                mail_body = Replace(mail_body, "{ReqJD}", Replace(FN(RS, "jobdesc"), vbCrLf, "<BR>"))
                mail_body = Replace(mail_body, "{ReqKSA}", Replace(FN(RS, "ksa"), vbCrLf, "<BR>"))
                mail_body = Replace(mail_body, "{ReqPublicJD}", Replace(FN(RS, "jobdescpublic"), vbCrLf, "<BR>"))
                mail_body = Replace(mail_body, "{ReqOther}", Replace(FN(RS, "otherdesc"), vbCrLf, "<BR>"))
                mail_body = Replace(mail_body, "{ReqOrg1}", FD(TU(FN(RS, "olevel1")), "O1", CN2))
                mail_body = Replace(mail_body, "{ReqOrg2}", FD(TU(FN(RS, "olevel2")), "O2", CN2))
                mail_body = Replace(mail_body, "{ReqOrg3}", FD(TU(FN(RS, "olevel3")), "O3", CN2))
                mail_body = Replace(mail_body, "{ReqOrg4}", FD(TU(FN(RS, "olevel4")), "O4", CN2))
                mail_body = Replace(mail_body, "{ReqOrg5}", FD(TU(FN(RS, "olevel5")), "O5", CN2))
                ' The twenty misc fields go to FD with table codes R1 to R20 and, unlike the org
                ' levels above, without TU.
                mail_body = Replace(mail_body, "{RMisc1}", FD(FN(RS, "misc1"), "R1", CN2))
                mail_body = Replace(mail_body, "{RMisc2}", FD(FN(RS, "misc2"), "R2", CN2))
                mail_body = Replace(mail_body, "{RMisc3}", FD(FN(RS, "misc3"), "R3", CN2))
                mail_body = Replace(mail_body, "{RMisc4}", FD(FN(RS, "misc4"), "R4", CN2))
                mail_body = Replace(mail_body, "{RMisc5}", FD(FN(RS, "misc5"), "R5", CN2))
                mail_body = Replace(mail_body, "{RMisc6}", FD(FN(RS, "misc6"), "R6", CN2))
                mail_body = Replace(mail_body, "{RMisc7}", FD(FN(RS, "misc7"), "R7", CN2))
                mail_body = Replace(mail_body, "{RMisc8}", FD(FN(RS, "misc8"), "R8", CN2))
                mail_body = Replace(mail_body, "{RMisc9}", FD(FN(RS, "misc9"), "R9", CN2))
                mail_body = Replace(mail_body, "{RMisc10}", FD(FN(RS, "misc10"), "R10", CN2))
                mail_body = Replace(mail_body, "{RMisc11}", FD(FN(RS, "misc11"), "R11", CN2))
                mail_body = Replace(mail_body, "{RMisc12}", FD(FN(RS, "misc12"), "R12", CN2))
                mail_body = Replace(mail_body, "{RMisc13}", FD(FN(RS, "misc13"), "R13", CN2))
                mail_body = Replace(mail_body, "{RMisc14}", FD(FN(RS, "misc14"), "R14", CN2))
                mail_body = Replace(mail_body, "{RMisc15}", FD(FN(RS, "misc15"), "R15", CN2))
                mail_body = Replace(mail_body, "{RMisc16}", FD(FN(RS, "misc16"), "R16", CN2))
                mail_body = Replace(mail_body, "{RMisc17}", FD(FN(RS, "misc17"), "R17", CN2))
                mail_body = Replace(mail_body, "{RMisc18}", FD(FN(RS, "misc18"), "R18", CN2))
                mail_body = Replace(mail_body, "{RMisc19}", FD(FN(RS, "misc19"), "R19", CN2))
                mail_body = Replace(mail_body, "{RMisc20}", FD(FN(RS, "misc20"), "R20", CN2))
                ' Approver is used exactly as passed for both the name lookup and {ApproverID},
                ' while the payloads use TU(Approver).
                mail_body = Replace(mail_body, "{Approver}", FUFCon("username", Approver, CN2))
                mail_body = Replace(mail_body, "{ApproverID}", Approver)
                mail_body = Replace(mail_body, "{RequestedBy}", Trim(UserName))
                ' {ApproveNote} is always wrapped in red font tags, so an empty AdditionalInfo
                ' still inserts an empty font element.
                mail_body = Replace(mail_body, "{ApproveNote}", "<font color=red>" & Replace(AdditionalInfo, vbCrLf, "<BR>") & "</font>")
                ' The date has a fixed MM/dd/yyyy form, while the "T" pattern makes the time
                ' follow the current culture's long time format.
                mail_body = Replace(mail_body, "{CurDate}", Today().ToString("MM/dd/yyyy"))
                mail_body = Replace(mail_body, "{CurTime}", TimeOfDay.ToString("T"))
                mail_body = Replace(mail_body, "{CRLink}", "<A href=""" & CRLink & """>" & CRLink & "</A>")
                ' The approval list shown here comes from GetReqApprovalList for the row's code on
                ' CN2, not from the ApprovalList parameter.
                mail_body = Replace(mail_body, "{ApprovalList}", GetReqApprovalList(TU(FN(RS, "code")), CN2))

                ' The internal flag must be set before the payloads are serialised in the link
                ' strings below. Internal links open without a TARGET, while external ones open in
                ' the named window CREmail.
                If InternalEmail = True Then
                    data("internal") = "Y"
                    data3("internal") = "Y"
                    ' Image buttons are used only when EmailAccept.jpg exists under the physical
                    ' path; EmailDeny.jpg is referenced without its own check, and otherwise plain
                    ' Accept/Deny text links are written.
                    If File.Exists(strPhysPath & "images/EmailAccept.jpg") = True Then
                        mail_body = Replace(mail_body, "{AcceptDeny}", "<a href=""" & CRLink & "ApproveRequisitionFromEmail15.aspx?adata=" & data.ToString & """><img src=""" & CRLink & "images/EmailAccept.jpg"" alt=""Accept"" border=0></a> <a href=""" & CRLink & "ApproveRequisitionFromEmail15.aspx?adata=" & data3.ToString & """><img src=""" & CRLink & "images/EmailDeny.jpg"" alt=""Deny"" border=0></a>")
                    Else
                        mail_body = Replace(mail_body, "{AcceptDeny}", "<a href=""" & CRLink & "ApproveRequisitionFromEmail15.aspx?adata=" & data.ToString & """>Accept</a> <a href=""" & CRLink & "ApproveRequisitionFromEmail15.aspx?adata=" & data3.ToString & """>Deny</a>")
                    End If
                Else
                    If File.Exists(strPhysPath & "images/EmailAccept.jpg") = True Then
                        mail_body = Replace(mail_body, "{AcceptDeny}", "<a href=""" & CRLink & "ApproveRequisitionFromEmail15.aspx?adata=" & data.ToString & """ TARGET=CREmail><img src=""" & CRLink & "images/EmailAccept.jpg"" alt=""Accept"" border=0></a> <a href=""" & CRLink & "ApproveRequisitionFromEmail15.aspx?adata=" & data3.ToString & """ TARGET=CREmail><img src=""" & CRLink & "images/EmailDeny.jpg"" alt=""Deny"" border=0></a>")
                    Else
                        mail_body = Replace(mail_body, "{AcceptDeny}", "<a href=""" & CRLink & "ApproveRequisitionFromEmail15.aspx?adata=" & data.ToString & """ TARGET=CREmail>Accept</a> <a href=""" & CRLink & "ApproveRequisitionFromEmail15.aspx?adata=" & data3.ToString & """ TARGET=CREmail>Deny</a>")
                    End If
                End If

                ' The print payload uses the code from the row rather than the Req argument,
                ' stores the approver under "userid", and carries no response.
                Dim data2 As New TSHAK.Components.SecureQueryString()
                data2("req") = System.Web.HttpUtility.UrlEncode(TU(FN(RS, "code")))
                data2("userid") = System.Web.HttpUtility.UrlEncode(TU(Approver))
                data2("dbase") = System.Web.HttpUtility.UrlEncode(FindDBase(ConString))

                ' A non-blank reqprintpage setup value replaces ReqPrint.aspx as the print page;
                ' either way the link opens in a new window.
                If Len(Trim(sReqPrintPageName)) > 0 Then
                    mail_body = Replace(mail_body, "{PrintReq}", "<a href=""" & CRLink & sReqPrintPageName & "?adata=" & data2.ToString & """ target=""_blank"">Print Requisition</A>")
                Else
                    mail_body = Replace(mail_body, "{PrintReq}", "<a href=""" & CRLink & "ReqPrint.aspx?adata=" & data2.ToString & """ target=""_blank"">Print Requisition</A>")
                End If

                ' Each note type listed in codetables with wtable 'N2' fills its own {Note:CODE}
                ' placeholder. For example, a type X with notes "a" and "b" turns {Note:X} into
                ' "a<BR><BR>b", and a type with no notes removes the placeholder.
                CM2 = New SqlClient.SqlCommand("select code,descr from codetables where wtable='N2'", CN2)
                RS2 = CM2.ExecuteReader
                If RS2.HasRows = True Then
                    While RS2.Read
                        ' The command is rebuilt for each note type on CN3, because RS2 occupies
                        ' CN2 and RS occupies CN.
                        CM3 = New SqlClient.SqlCommand("select note from reqnote where rtrim(upper(code))=@code and rtrim(upper(notetype))=@notetype", CN3)
                        CM3.Parameters.AddWithValue("@code", TU(FN(RS, "code")))
                        CM3.Parameters.AddWithValue("@notetype", TU(FN(RS2, "code")))
                        RS3 = CM3.ExecuteReader
                        If RS3.HasRows = True Then
                            Dim str As String = ""
                            ' firstrecord keeps the "<BR><BR>" separator from being placed before
                            ' the first note.
                            Dim firstrecord As Boolean = False
                            While RS3.Read
                                If firstrecord = False Then
                                    str = FN(RS3, "note")
                                    firstrecord = True
                                Else
                                    str = str & "<BR><BR>" & FN(RS3, "note")
                                End If
                            End While
                            mail_body = Replace(mail_body, "{Note:" & TU(FN(RS2, "code")) & "}", str)
                        Else
                            mail_body = Replace(mail_body, "{Note:" & TU(FN(RS2, "code")) & "}", "")
                        End If
                        ' RS3 must be closed on every pass so CN3 is free for the next
                        ' ExecuteReader in the loop.
                        RS3.Close()
                    End While
                End If
                RS2.Close()

                ' The function value is still "" here, so the result is exactly the filled
                ' template.
                ReqApprovalEmail = ReqApprovalEmail & mail_body
            Else
                ' This is the fixed layout used when the template is blank. Here data2 is the DENY
                ' payload, not the print payload of the template branch.
                Dim data As New TSHAK.Components.SecureQueryString()
                Dim data2 As New TSHAK.Components.SecureQueryString()
                data("req") = System.Web.HttpUtility.UrlEncode(TU(Req))
                data("approver") = System.Web.HttpUtility.UrlEncode(TU(Approver))
                data("response") = "ACCEPT"
                data("dbase") = System.Web.HttpUtility.UrlEncode(FindDBase(ConString))

                data2("req") = System.Web.HttpUtility.UrlEncode(TU(Req))
                data2("approver") = System.Web.HttpUtility.UrlEncode(TU(Approver))
                data2("response") = "DENY"
                data2("dbase") = System.Web.HttpUtility.UrlEncode(FindDBase(ConString))

                ' Assignment rather than appending starts the table string from scratch.
                ReqApprovalEmail = "<table width=750px>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR><TD colspan=4>"
                ' Reminder is checked before NextInLine. The Reminder case and the case with
                ' neither flag write the same request sentence, and only NextInLine adds the
                ' status explanation followed by the caller-supplied ApprovalList HTML.
                If Reminder = True Then
                    ' Req and UserName are inserted as given here, while the NextInLine text uses
                    ' TU(Req).
                    ReqApprovalEmail = ReqApprovalEmail & "<B>" & UserName & "</B> has requested your approval for requisition <B>" & Req & "</B>."
                ElseIf NextInLine = True Then
                    ReqApprovalEmail = ReqApprovalEmail & "This is to inform you of the approval status of requisition <B>" & TU(Req) & "</B>. All the necessary approvals for this requisition are listed below along with whether each approver has approved, disapproved, or not acknowledged the req.  You are the next approver in line for this requisition.<BR><BR>" & ApprovalList
                Else
                    ReqApprovalEmail = ReqApprovalEmail & "<B>" & UserName & "</B> has requested your approval for requisition <B>" & Req & "</B>."
                End If
                ' Unlike the template branch, the red note is added only when AdditionalInfo is
                ' non-blank.
                If Len(Trim(AdditionalInfo)) > 0 Then
                    ReqApprovalEmail = ReqApprovalEmail & "<BR><BR><font color=red>" & Replace(AdditionalInfo, vbCrLf, "<BR>") & "</font>"
                End If
                ReqApprovalEmail = ReqApprovalEmail & "</TD></TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR><TD colspan=4>&nbsp;</TD></TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR><TD colspan=4>"
                ReqApprovalEmail = ReqApprovalEmail & "You may accept/deny this requisition directly from this email by clicking the appropriate response.  More information about this requisition can be found below."
                ReqApprovalEmail = ReqApprovalEmail & "</TD></TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR><TD colspan=4>&nbsp;</TD></TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR><TD colspan=4>"
                ' InternalEmail has no effect in this branch: the links always target CREmail and
                ' the payloads carry no internal flag. The same image-file test picks image or
                ' text links.
                If File.Exists(strPhysPath & "images/EmailAccept.jpg") = True Then
                    ReqApprovalEmail = ReqApprovalEmail & "<a href=""" & CRLink & "ApproveRequisitionFromEmail15.aspx?adata=" & data.ToString & """ TARGET=CREmail><img src=" & CRLink & "images/EmailAccept.jpg border=0></a>"
                    ReqApprovalEmail = ReqApprovalEmail & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
                    ReqApprovalEmail = ReqApprovalEmail & "<a href=""" & CRLink & "ApproveRequisitionFromEmail15.aspx?adata=" & data2.ToString & """ TARGET=CREmail><img src=" & CRLink & "images/EmailDeny.jpg border=0></a>"
                Else
                    ReqApprovalEmail = ReqApprovalEmail & "<a href=""" & CRLink & "ApproveRequisitionFromEmail15.aspx?adata=" & data.ToString & """ TARGET=CREmail>Accept</a>"
                    ReqApprovalEmail = ReqApprovalEmail & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
                    ReqApprovalEmail = ReqApprovalEmail & "<a href=""" & CRLink & "ApproveRequisitionFromEmail15.aspx?adata=" & data2.ToString & """ TARGET=CREmail>Deny</a>"
                End If
                ReqApprovalEmail = ReqApprovalEmail & "</TD></TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR><TD colspan=4>&nbsp;</TD></TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TD><B>Code</B></TD>"
                ReqApprovalEmail = ReqApprovalEmail & "<TD>" & FN(RS, "code") & "</TD>"
                ReqApprovalEmail = ReqApprovalEmail & "<TD><B>Status</B></TD>"
                ' statusdesc is the alias from the codetables join and is empty when no status
                ' description matched.
                ReqApprovalEmail = ReqApprovalEmail & "<TD>" & FN(RS, "statusdesc") & "</TD>"
                ReqApprovalEmail = ReqApprovalEmail & "</TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TD><B>Title</B></TD>"
                ReqApprovalEmail = ReqApprovalEmail & "<TD>" & FN(RS, "descr") & "</TD>"
                ReqApprovalEmail = ReqApprovalEmail & "<TD><B>Open Date</B></TD>"
                ReqApprovalEmail = ReqApprovalEmail & "<TD>" & FN(RS, "opendate") & "</TD>"
                ReqApprovalEmail = ReqApprovalEmail & "</TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TD><B>Recruiter</B></TD>"
                ' Recruiter and supervisor names are looked up in UserCache by the raw field
                ' value, and the lookup is skipped when the field is blank.
                If Len(Trim(FN(RS, "recruiter"))) > 0 Then
                    ReqApprovalEmail = ReqApprovalEmail + "<TD>" + UserCache(FN(RS, "recruiter")) + "</TD>"
                Else
                    ReqApprovalEmail = ReqApprovalEmail & "<TD></TD>"
                End If
                ' The caption comes from FindSetup with key reqsupervisorcaption and "Supervisor"
                ' as its third argument, read through ConString rather than CN.
                ReqApprovalEmail = ReqApprovalEmail & "<TD><B>" & FindSetup("reqsupervisorcaption", ConString, "Supervisor") & "</B></TD>"
                If Len(Trim(FN(RS, "supervisor"))) > 0 Then
                    ReqApprovalEmail = ReqApprovalEmail + "<TD>" + UserCache(FN(RS, "supervisor")) + "</TD>"
                Else
                    ReqApprovalEmail = ReqApprovalEmail & "<TD></TD>"
                End If
                ReqApprovalEmail = ReqApprovalEmail & "</TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TD><B>Salary Range</B></TD>"
                ' Only fromsalary is trimmed, so any padding on tosalary stays in the output.
                ReqApprovalEmail = ReqApprovalEmail & "<TD colspan=3>" & Trim(FN(RS, "fromsalary")) & " - " & FN(RS, "tosalary") & "</TD>"
                ReqApprovalEmail = ReqApprovalEmail & "</TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR><TD colspan=4>&nbsp;</TD></TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TD valign=top><B>Job Desc</B></TD>"
                ' Job description and KSA text go in without the CRLF-to-<BR> conversion that the
                ' template branch applies.
                ReqApprovalEmail = ReqApprovalEmail & "<TD colspan=3>" & FN(RS, "jobdesc") & "</TD>"
                ReqApprovalEmail = ReqApprovalEmail & "</TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR><TD colspan=4>&nbsp;</TD></TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TR>"
                ReqApprovalEmail = ReqApprovalEmail & "<TD valign=top><B>KSA</B></TD>"
                ReqApprovalEmail = ReqApprovalEmail & "<TD colspan=3>" & FN(RS, "ksa") & "</TD>"
                ReqApprovalEmail = ReqApprovalEmail & "</TR>"
                ReqApprovalEmail = ReqApprovalEmail & "</table>"
            End If
        End If

        ' Readers and connections are closed only at this point, on both branches and when no row
        ' was found.
        RS.Close()
        CN.Close()
        CN2.Close()
        CN3.Close()

    End Function

#End Region

End Class
