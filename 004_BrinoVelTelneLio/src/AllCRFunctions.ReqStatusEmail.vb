Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports TSHAK.Components
Imports System.Web
Imports System.Web.Mail
Imports System.Math
Imports Telerik.Web.UI
Imports VB = Microsoft.VisualBasic
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Text.UTF8Encoding

Partial Public Class AllCRFunctions
    ''' <summary>
    ''' Builds the subject line of a requisition approval email by reading one requisition row and
    ''' filling the brace-delimited tokens of the configured subject template with the row's fields,
    ''' code-table descriptions, the approver and the requesting user. If no requisition matches, it
    ''' returns an empty string. If the template is blank, it returns a fixed "Requisition Approval
    ''' - code: description" text instead.
    ''' </summary>
    Public Shared Function ReqApprovalEmailSubject(ByVal Req As String, ByVal Approver As String, ByVal UserName As String, ByVal UserCache As Hashtable, ByVal ConString As String, ByVal Reminder As Boolean, ByVal NextInLine As Boolean, ByVal ApprovalList As String, ByVal ApprovalSeq As String) As String
        Dim subjline As String = ""
        Dim objSqlCmd As SqlCommand
        Dim objResultSr As SqlDataReader
        Dim msgTemplate As String = ""
        Dim strConn, strConn2 As SqlConnection

        msgTemplate = FindSetupField("emailreqapprovalsubject", "setupsystem", ConString, "")

        ' Two connections are opened because the open reader keeps strConn busy, so the FD lookups
        ' made while the row is being read go through strConn2.
        strConn = New SqlConnection(ConString)
        strConn2 = New SqlConnection(ConString)
        strConn.Open()
        strConn2.Open()

        ' The left outer join keeps the requisition row even when its status has no matching RS
        ' code-table entry.
        objSqlCmd = New SqlCommand("select r.code,r.descr,r.jobdesc,r.ksa,r.recruiter,r.supervisor,r.status,r.statusdate,r.opendate," & _
            "r.dateneeded,r.jobtype,r.fromsalary,r.tosalary,r.salarygrade,r.whyopen,r.ftpt,r.direct,r.exempt,r.olevel1,r.olevel2,r.olevel3," & _
            "r.olevel4,r.olevel5,r.misc1,r.misc2,r.misc3,r.misc4,r.misc5,r.misc6,r.misc7,r.misc8,r.misc9,r.misc10," & _
            "r.misc11,r.misc12,r.misc13,r.misc14,r.misc15,r.misc16,r.misc17,r.misc18,r.misc19,r.misc20,r.realopenings,ct.descr as StatusDesc from requisition r " & _
            "left outer join codetables ct on r.status=ct.code and ct.wtable='RS' " & _
            "where rtrim(upper(r.code))=@code", strConn)
        ' Req is bound unchanged, while the column side is trimmed and upper-cased, so a match
        ' needs Req in upper case with no trailing spaces. A Nothing Req becomes an empty string
        ' and matches only a blank code.
        objSqlCmd.Parameters.AddWithValue("@code", If(Req, ""))

        ' CloseConnection ties strConn to the reader, so closing the reader below also closes
        ' strConn.
        objResultSr = objSqlCmd.ExecuteReader(CommandBehavior.CloseConnection)

        ' With no matching row nothing is filled in, and the initial empty subject is returned.
        If objResultSr.HasRows Then
            ' Only the first row is read; any further rows matching the same trimmed code are
            ' ignored.
            objResultSr.Read()

            ' A template made only of spaces counts as blank and falls through to the fixed
            ' subject.
            If Len(Trim(msgTemplate)) > 0 Then
                ' Each token includes its closing brace, so "{Supervisor}" leaves "{SupervisorID}"
                ' intact and "{RMisc1}" leaves "{RMisc10}" intact. The order of these calls
                ' therefore matters only when a substituted value itself contains token text,
                ' which the later calls would then also replace.
                msgTemplate = Replace(msgTemplate, "{ReqCode}", TU(FN(objResultSr, "code")))
                msgTemplate = Replace(msgTemplate, "{ReqDescr}", FN(objResultSr, "descr"))
                ' The display name comes from a FUF call with "username" and the supervisor id,
                ' each opening its own lookup through ConString rather than using either open
                ' connection.
                msgTemplate = Replace(msgTemplate, "{Supervisor}", FUF("username", TU(FN(objResultSr, "supervisor")), ConString))
                msgTemplate = Replace(msgTemplate, "{SupervisorID}", TU(FN(objResultSr, "supervisor")))
                msgTemplate = Replace(msgTemplate, "{Recruiter}", FUF("username", TU(FN(objResultSr, "recruiter")), ConString))
                msgTemplate = Replace(msgTemplate, "{RecruiterID}", TU(FN(objResultSr, "recruiter")))
                ' Code columns are passed to FD with a table key (RT, RS, SG, WO, O1 to O5, R1 to
                ' R20) and strConn2, while date, salary, openings and flag columns are inserted
                ' exactly as FN returns them.
                msgTemplate = Replace(msgTemplate, "{ReqType}", FD(TU(FN(objResultSr, "jobtype")), "RT", strConn2))
                msgTemplate = Replace(msgTemplate, "{ReqStatus}", FD(TU(FN(objResultSr, "status")), "RS", strConn2))
                msgTemplate = Replace(msgTemplate, "{ReqStatusDate}", FN(objResultSr, "statusdate"))
                msgTemplate = Replace(msgTemplate, "{ReqOpenDate}", FN(objResultSr, "opendate"))
                msgTemplate = Replace(msgTemplate, "{DateNeeded}", FN(objResultSr, "dateneeded"))
                msgTemplate = Replace(msgTemplate, "{Openings}", FN(objResultSr, "realopenings"))
                msgTemplate = Replace(msgTemplate, "{SalGrade}", FD(FN(objResultSr, "salarygrade"), "SG", strConn2))
                msgTemplate = Replace(msgTemplate, "{FromSal}", FN(objResultSr, "fromsalary"))
                msgTemplate = Replace(msgTemplate, "{ToSal}", FN(objResultSr, "tosalary"))
                msgTemplate = Replace(msgTemplate, "{WhyOpen}", FD(TU(FN(objResultSr, "whyopen")), "WO", strConn2))
                msgTemplate = Replace(msgTemplate, "{FTPT}", FN(objResultSr, "ftpt"))
                msgTemplate = Replace(msgTemplate, "{Direct}", FN(objResultSr, "direct"))
                msgTemplate = Replace(msgTemplate, "{Exempt}", FN(objResultSr, "exempt"))
                msgTemplate = Replace(msgTemplate, "{ReqOrg1}", FD(TU(FN(objResultSr, "olevel1")), "O1", strConn2))
                msgTemplate = Replace(msgTemplate, "{ReqOrg2}", FD(TU(FN(objResultSr, "olevel2")), "O2", strConn2))
                msgTemplate = Replace(msgTemplate, "{ReqOrg3}", FD(TU(FN(objResultSr, "olevel3")), "O3", strConn2))
                msgTemplate = Replace(msgTemplate, "{ReqOrg4}", FD(TU(FN(objResultSr, "olevel4")), "O4", strConn2))
                msgTemplate = Replace(msgTemplate, "{ReqOrg5}", FD(TU(FN(objResultSr, "olevel5")), "O5", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc1}", FD(TU(FN(objResultSr, "misc1")), "R1", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc2}", FD(TU(FN(objResultSr, "misc2")), "R2", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc3}", FD(TU(FN(objResultSr, "misc3")), "R3", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc4}", FD(TU(FN(objResultSr, "misc4")), "R4", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc5}", FD(TU(FN(objResultSr, "misc5")), "R5", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc6}", FD(TU(FN(objResultSr, "misc6")), "R6", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc7}", FD(TU(FN(objResultSr, "misc7")), "R7", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc8}", FD(TU(FN(objResultSr, "misc8")), "R8", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc9}", FD(TU(FN(objResultSr, "misc9")), "R9", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc10}", FD(TU(FN(objResultSr, "misc10")), "R10", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc11}", FD(TU(FN(objResultSr, "misc11")), "R11", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc12}", FD(TU(FN(objResultSr, "misc12")), "R12", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc13}", FD(TU(FN(objResultSr, "misc13")), "R13", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc14}", FD(TU(FN(objResultSr, "misc14")), "R14", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc15}", FD(TU(FN(objResultSr, "misc15")), "R15", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc16}", FD(TU(FN(objResultSr, "misc16")), "R16", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc17}", FD(TU(FN(objResultSr, "misc17")), "R17", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc18}", FD(TU(FN(objResultSr, "misc18")), "R18", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc19}", FD(TU(FN(objResultSr, "misc19")), "R19", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc20}", FD(TU(FN(objResultSr, "misc20")), "R20", strConn2))
                ' Approver comes from the caller rather than the row, so both the looked-up name
                ' and the raw id reflect whoever the caller names.
                msgTemplate = Replace(msgTemplate, "{Approver}", FUF("username", Approver, ConString))
                msgTemplate = Replace(msgTemplate, "{ApproverID}", Approver)
                msgTemplate = Replace(msgTemplate, "{RequestedBy}", Trim(UserName))
                ' MM/dd/yyyy fixes the order of the date parts, while "T" uses the long time
                ' pattern of the current culture, so {CurTime} follows the server's culture
                ' settings.
                msgTemplate = Replace(msgTemplate, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                msgTemplate = Replace(msgTemplate, "{CurTime}", TimeOfDay.ToString("T"))
                subjline = msgTemplate
            Else
                ' The description is fetched with a separate FindReqField call rather than from
                ' the reader. For example, if TU(Req) yields R100 and its description is Nurse,
                ' the subject is "Requisition Approval - R100: Nurse".
                subjline = "Requisition Approval - " & TU(Req) & ": " & FindReqField(TU(Req), "descr", ConString)
            End If
        End If

        ' Closing the reader also closes strConn through CloseConnection; strConn2 has to be
        ' closed on its own.
        objResultSr.Close()
        strConn2.Close()

        Return subjline
    End Function

    ''' <summary>
    ''' Builds the HTML body of a requisition status email from the "emailreqstatus" template,
    ''' adding the approval list, a notice about the supervisor's notification preference with a
    ''' link to change it, and a print link. The matching and fallback behaviour is the same as in
    ''' ReqApprovalEmailSubject: an empty string when no row matches, and the one-line approval text
    ''' when the template is blank.
    ''' </summary>
    Public Shared Function ReqStatusEmail(ByVal Req As String, ByVal ConString As String) As String
        Dim objSqlCmd As SqlCommand
        Dim objResultSr As SqlDataReader
        Dim subjline As String = ""
        Dim msgTemplate As String
        ' As in the subject method, strConn serves the reader and strConn2 serves the FD lookups
        ' made while it is open.
        Dim strConn As New SqlConnection(ConString)
        Dim strConn2 As New SqlConnection(ConString)
        Dim crLink As String
        Dim ApprovalList As String
        Dim urlpath As String
        Dim PrefString As String

        strConn.Open()
        strConn2.Open()

        Dim PrefData As SecureQueryString

        msgTemplate = FindSetupField("emailreqstatus", "setupsystem", ConString, "")
        crLink = FindSetup("crlink", ConString)
        ' Page names are appended directly to crLink, so a base ending in "cr" becomes "cr/" and
        ' the links resolve under it. A base that already ends in a slash is left as it is.
        If Right(Trim(crLink), 1) <> "/" Then crLink = crLink & "/"
        ' The approval list is built on strConn before the reader opens on that connection, while
        ' the connection is still free.
        ApprovalList = GetReqApprovalList(Req, strConn)

        ' The supervisor id is looked up again with FindReqField each time it is needed in this
        ' method, including inside both notice strings.
        urlpath = FUF("reqapprovalpref", TU(FindReqField(TU(Req), "supervisor", ConString)), ConString)
        ' Only a TU result of END selects the notice offering ALL. Any other value, blank
        ' included, selects the notice offering END.
        If TU(urlpath) = "END" Then
            ' The link points to ChangeReqApprovalPref.aspx under crLink, passing the URL-encoded
            ' pwd field of the supervisor as uniqueid, the new pref, and the supervisor id.
            PrefString = "You are currently configured to receive only the final requisition approval notification.  If you'd like to receive a notification after <I>every</I> approval is completed, <a href=""" & crLink & "ChangeReqApprovalPref.aspx?uniqueid=" & URLEncode(FUF("pwd", TU(FindReqField(TU(Req), "supervisor", ConString)), ConString)) & "&pref=ALL&userid=" & TU(FindReqField(TU(Req), "supervisor", ConString)) & """>click here</A>"
        Else
            PrefString = "You are currently configured to receive a requisition approval notification email after every approval is complete.  If you'd like to receive a notification only after the <I>last</I> approval is completed, <a href=""" & crLink & "ChangeReqApprovalPref.aspx?uniqueid=" & URLEncode(FUF("pwd", TU(FindReqField(TU(Req), "supervisor", ConString)), ConString)) & "&pref=END&userid=" & TU(FindReqField(TU(Req), "supervisor", ConString)) & """>click here</A>"
        End If

        ' The column list matches the subject query apart from realopenings, so the body template
        ' has no {Openings} token.
        objSqlCmd = New SqlCommand("select r.code,r.descr,r.jobdesc,r.ksa,r.recruiter,r.supervisor,r.status,r.statusdate,r.opendate," & _
            "r.dateneeded,r.jobtype,r.fromsalary,r.tosalary,r.salarygrade,r.whyopen,r.ftpt,r.direct,r.exempt,r.olevel1,r.olevel2,r.olevel3," & _
            "r.olevel4,r.olevel5,r.misc1,r.misc2,r.misc3,r.misc4,r.misc5,r.misc6,r.misc7,r.misc8,r.misc9,r.misc10," & _
            "r.misc11,r.misc12,r.misc13,r.misc14,r.misc15,r.misc16,r.misc17,r.misc18,r.misc19,r.misc20,ct.descr as StatusDesc from requisition r " & _
            "left outer join codetables ct on r.status=ct.code and ct.wtable='RS' " & _
            "where rtrim(upper(r.code))=@code", strConn)
        objSqlCmd.Parameters.AddWithValue("@code", If(Req, ""))

        objResultSr = objSqlCmd.ExecuteReader(CommandBehavior.CloseConnection)

        If objResultSr.HasRows Then
            objResultSr.Read()

            If Len(Trim(msgTemplate)) > 0 Then
                msgTemplate = Replace(msgTemplate, "{ReqCode}", TU(FN(objResultSr, "code")))
                msgTemplate = Replace(msgTemplate, "{ReqDescr}", FN(objResultSr, "descr"))
                ' ApprovalList and PrefString are inserted first, so any token text they contain
                ' is also filled by the Replace calls that follow.
                msgTemplate = Replace(msgTemplate, "{ApprovalList}", ApprovalList)
                msgTemplate = Replace(msgTemplate, "{PrefString}", PrefString)
                msgTemplate = Replace(msgTemplate, "{Supervisor}", FUF("username", TU(FN(objResultSr, "supervisor")), ConString))
                msgTemplate = Replace(msgTemplate, "{SupervisorID}", TU(FN(objResultSr, "supervisor")))
                msgTemplate = Replace(msgTemplate, "{Recruiter}", FUF("username", TU(FN(objResultSr, "recruiter")), ConString))
                msgTemplate = Replace(msgTemplate, "{RecruiterID}", TU(FN(objResultSr, "recruiter")))
                msgTemplate = Replace(msgTemplate, "{ReqType}", FD(TU(FN(objResultSr, "jobtype")), "RT", strConn2))
                msgTemplate = Replace(msgTemplate, "{ReqStatus}", FD(TU(FN(objResultSr, "status")), "RS", strConn2))
                msgTemplate = Replace(msgTemplate, "{ReqStatusDate}", FN(objResultSr, "statusdate"))
                msgTemplate = Replace(msgTemplate, "{ReqOpenDate}", FN(objResultSr, "opendate"))
                msgTemplate = Replace(msgTemplate, "{DateNeeded}", FN(objResultSr, "dateneeded"))
                ' salarygrade goes to FD without TU, unlike the other code columns.
                msgTemplate = Replace(msgTemplate, "{SalGrade}", FD(FN(objResultSr, "salarygrade"), "SG", strConn2))
                msgTemplate = Replace(msgTemplate, "{FromSal}", FN(objResultSr, "fromsalary"))
                msgTemplate = Replace(msgTemplate, "{ToSal}", FN(objResultSr, "tosalary"))
                msgTemplate = Replace(msgTemplate, "{WhyOpen}", FD(TU(FN(objResultSr, "whyopen")), "WO", strConn2))
                msgTemplate = Replace(msgTemplate, "{FTPT}", FN(objResultSr, "ftpt"))
                msgTemplate = Replace(msgTemplate, "{Direct}", FN(objResultSr, "direct"))
                msgTemplate = Replace(msgTemplate, "{Exempt}", FN(objResultSr, "exempt"))
                msgTemplate = Replace(msgTemplate, "{ReqOrg1}", FD(TU(FN(objResultSr, "olevel1")), "O1", strConn2))
                msgTemplate = Replace(msgTemplate, "{ReqOrg2}", FD(TU(FN(objResultSr, "olevel2")), "O2", strConn2))
                msgTemplate = Replace(msgTemplate, "{ReqOrg3}", FD(TU(FN(objResultSr, "olevel3")), "O3", strConn2))
                msgTemplate = Replace(msgTemplate, "{ReqOrg4}", FD(TU(FN(objResultSr, "olevel4")), "O4", strConn2))
                msgTemplate = Replace(msgTemplate, "{ReqOrg5}", FD(TU(FN(objResultSr, "olevel5")), "O5", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc1}", FD(TU(FN(objResultSr, "misc1")), "R1", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc2}", FD(TU(FN(objResultSr, "misc2")), "R2", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc3}", FD(TU(FN(objResultSr, "misc3")), "R3", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc4}", FD(TU(FN(objResultSr, "misc4")), "R4", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc5}", FD(TU(FN(objResultSr, "misc5")), "R5", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc6}", FD(TU(FN(objResultSr, "misc6")), "R6", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc7}", FD(TU(FN(objResultSr, "misc7")), "R7", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc8}", FD(TU(FN(objResultSr, "misc8")), "R8", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc9}", FD(TU(FN(objResultSr, "misc9")), "R9", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc10}", FD(TU(FN(objResultSr, "misc10")), "R10", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc11}", FD(TU(FN(objResultSr, "misc11")), "R11", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc12}", FD(TU(FN(objResultSr, "misc12")), "R12", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc13}", FD(TU(FN(objResultSr, "misc13")), "R13", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc14}", FD(TU(FN(objResultSr, "misc14")), "R14", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc15}", FD(TU(FN(objResultSr, "misc15")), "R15", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc16}", FD(TU(FN(objResultSr, "misc16")), "R16", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc17}", FD(TU(FN(objResultSr, "misc17")), "R17", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc18}", FD(TU(FN(objResultSr, "misc18")), "R18", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc19}", FD(TU(FN(objResultSr, "misc19")), "R19", strConn2))
                msgTemplate = Replace(msgTemplate, "{RMisc20}", FD(TU(FN(objResultSr, "misc20")), "R20", strConn2))

                Dim localurl As String
                ' The reqprintpage setting names a page that replaces the default ReqPrint.aspx in
                ' the {PrintReq} link; both forms sit under crLink.
                localurl = FindSetupField("reqprintpage", "setupsystem", ConString, "")

                ' Each value is URL-encoded before it is stored, and the SecureQueryString's
                ' ToString output becomes the adata query value of the print link.
                PrefData = New SecureQueryString()
                PrefData("req") = HttpUtility.UrlEncode(TU(FN(objResultSr, "code")))
                ' The userid placed in the print link is the supervisor's, found again through
                ' FindReqField, not the recruiter's or the caller's.
                PrefData("userid") = HttpUtility.UrlEncode(TU(FindReqField(TU(Req), "supervisor", ConString)))
                PrefData("dbase") = HttpUtility.UrlEncode(FindDBase(ConString))

                ' A reqprintpage value that is blank or only spaces falls back to ReqPrint.aspx.
                If Len(Trim(localurl)) > 0 Then
                    msgTemplate = Replace(msgTemplate, "{PrintReq}", "<a href=""" & crLink & localurl & "?adata=" & PrefData.ToString & """ target=""_blank"">Print Requisition</A>")
                Else
                    msgTemplate = Replace(msgTemplate, "{PrintReq}", "<a href=""" & crLink & "ReqPrint.aspx?adata=" & PrefData.ToString & """ target=""_blank"">Print Requisition</A>")
                End If
                ' The date and time tokens are filled last, using the same formats as the subject
                ' method.
                msgTemplate = Replace(msgTemplate, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                msgTemplate = Replace(msgTemplate, "{CurTime}", TimeOfDay.ToString("T"))
                subjline = msgTemplate
            Else
                ' Without a template the body is just this one line, with no approval list,
                ' preference notice or print link.
                subjline = "Requisition Approval - " & TU(Req) & ": " & FindReqField(TU(Req), "descr", ConString)
            End If
        End If

        ' Closing the reader closes strConn through CloseConnection, and strConn2 is closed
        ' explicitly.
        objResultSr.Close()
        strConn2.Close()

        Return subjline
    End Function

End Class
