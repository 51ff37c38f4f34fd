Imports System.Data.SqlClient
Imports Telerik.Web.UI
Imports System.Xml
Imports System.Web
Imports System.Web.Mail
Imports TSHAK.Components
Partial Public Class AllCRFunctions
    ''' <summary>
    ''' Builds the subject line for a requisition status email. It fills the "emailreqstatussubject"
    ''' template from setupsystem with values from the requisition row. If the template is blank, it
    ''' uses a fixed "Requisition Approval - code: description" text instead. If no requisition row
    ''' matches Req, it returns an empty string.
    ''' </summary>
    Public Shared Function ReqStatusEmailSubject(Req As String, ConString As String) As String
        Dim ReturnValue As String = ""
        Dim RejectString As String
        Dim Cmd As SqlClient.SqlCommand
        ' The template is read through its own ConString call, before either local connection is
        ' opened.
        RejectString = FindSetupField("emailreqstatussubject", "setupsystem", ConString, "")
        ' Two connections are needed because FindCon stays busy with the open data reader while
        ' the FD lookups run commands of their own. An ADO.NET connection cannot run a second
        ' command while a reader is open on it, so those lookups use OtherCon.
        Dim FindCon As New SqlClient.SqlConnection(ConString)
        Dim OtherCon As New SqlClient.SqlConnection(ConString)
        FindCon.Open()
        OtherCon.Open()
        ' The left join to codetables (wtable 'RS') keeps the requisition row even when its status
        ' has no code-table entry. StatusDesc is selected but is not read below; {ReqStatus} is
        ' filled through FD instead.
        Cmd = New SqlClient.SqlCommand("select r.code,r.descr,r.jobdesc,r.ksa,r.recruiter,r.supervisor,r.status," & _
         "r.statusdate,r.opendate,r.dateneeded,r.jobtype,r.fromsalary,r.tosalary,r.salarygrade,r.whyopen,r.ftpt,r.direct," & _
         "r.exempt,r.olevel1,r.olevel2,r.olevel3,r.olevel4,r.olevel5,r.misc1,r.misc2,r.misc3,r.misc4,r.misc5,r.misc6,r.misc7," & _
         "r.misc8,r.misc9,r.misc10,r.misc11,r.misc12,r.misc13,r.misc14,r.misc15,r.misc16,r.misc17,r.misc18,r.misc19,r.misc20," & _
         "ct.descr as StatusDesc from requisition r left outer join codetables ct on r.status=ct.code and ct.wtable='RS' where rtrim(upper(r.code))=@Req", FindCon)
        ' If(Req, "") turns Nothing into an empty string so the parameter always has a value. Req
        ' is passed as given, so a match depends on it comparing equal to the upper-cased,
        ' right-trimmed code under the database's comparison rules.
        Cmd.Parameters.AddWithValue("@Req", If(Req, ""))
        Dim RR As SqlClient.SqlDataReader
        ' CommandBehavior.CloseConnection ties FindCon to the reader, so RR.Close() further down
        ' also closes FindCon. OtherCon has to be closed separately.
        RR = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        ' When no row matches, ReturnValue keeps its initial empty string, and neither the
        ' template nor the fallback text is produced.
        If RR.HasRows Then
            ' Only the first row is read, so any further rows with the same trimmed, upper-cased
            ' code are ignored.
            RR.Read()
            ' Len(Trim(...)) counts a template of only spaces as blank. For example, "   " trims
            ' to length 0 and takes the fallback branch.
            If Len(Trim(RejectString)) > 0 Then
                ' Replace is case-sensitive here, so a token must match exactly, such as
                ' "{ReqCode}". A token spelled differently, or one not listed below, stays in the
                ' text unchanged.
                RejectString = Replace(RejectString, "{ReqCode}", TU(FN(RR, "code")))
                RejectString = Replace(RejectString, "{ReqDescr}", FN(RR, "descr"))
                ' "{Supervisor}" cannot match inside "{SupervisorID}" because the closing brace
                ' differs, so the order of these two replacements does not matter. The same holds
                ' for {Recruiter}/{RecruiterID} and {RMisc1}/{RMisc10}.
                RejectString = Replace(RejectString, "{Supervisor}", FUF("username", TU(FN(RR, "supervisor")), ConString))
                RejectString = Replace(RejectString, "{SupervisorID}", TU(FN(RR, "supervisor")))
                RejectString = Replace(RejectString, "{Recruiter}", FUF("username", TU(FN(RR, "recruiter")), ConString))
                RejectString = Replace(RejectString, "{RecruiterID}", TU(FN(RR, "recruiter")))
                ' Each coded field is passed to FD together with its code-table key ("RT", "RS",
                ' "WO", "O1".."O5", "R1".."R20") and OtherCon.
                RejectString = Replace(RejectString, "{ReqType}", FD(TU(FN(RR, "jobtype")), "RT", OtherCon))
                RejectString = Replace(RejectString, "{ReqStatus}", FD(TU(FN(RR, "status")), "RS", OtherCon))
                ' Dates and salaries are inserted exactly as FN returns them, with no formatting
                ' applied here.
                RejectString = Replace(RejectString, "{ReqStatusDate}", FN(RR, "statusdate"))
                RejectString = Replace(RejectString, "{ReqOpenDate}", FN(RR, "opendate"))
                RejectString = Replace(RejectString, "{DateNeeded}", FN(RR, "dateneeded"))
                ' Unlike the other coded fields, salarygrade goes to FD without passing through
                ' TU.
                RejectString = Replace(RejectString, "{SalGrade}", FD(FN(RR, "salarygrade"), "SG", OtherCon))
                RejectString = Replace(RejectString, "{FromSal}", FN(RR, "fromsalary"))
                RejectString = Replace(RejectString, "{ToSal}", FN(RR, "tosalary"))
                RejectString = Replace(RejectString, "{WhyOpen}", FD(TU(FN(RR, "whyopen")), "WO", OtherCon))
                RejectString = Replace(RejectString, "{FTPT}", FN(RR, "ftpt"))
                RejectString = Replace(RejectString, "{Direct}", FN(RR, "direct"))
                RejectString = Replace(RejectString, "{Exempt}", FN(RR, "exempt"))
                RejectString = Replace(RejectString, "{ReqOrg1}", FD(TU(FN(RR, "olevel1")), "O1", OtherCon))
                RejectString = Replace(RejectString, "{ReqOrg2}", FD(TU(FN(RR, "olevel2")), "O2", OtherCon))
                RejectString = Replace(RejectString, "{ReqOrg3}", FD(TU(FN(RR, "olevel3")), "O3", OtherCon))
                RejectString = Replace(RejectString, "{ReqOrg4}", FD(TU(FN(RR, "olevel4")), "O4", OtherCon))
                RejectString = Replace(RejectString, "{ReqOrg5}", FD(TU(FN(RR, "olevel5")), "O5", OtherCon))
                ' The twenty misc columns pair one-to-one with code-table keys R1 to R20, in
                ' column order.
                RejectString = Replace(RejectString, "{RMisc1}", FD(TU(FN(RR, "misc1")), "R1", OtherCon))
                RejectString = Replace(RejectString, "{RMisc2}", FD(TU(FN(RR, "misc2")), "R2", OtherCon))
                RejectString = Replace(RejectString, "{RMisc3}", FD(TU(FN(RR, "misc3")), "R3", OtherCon))
                RejectString = Replace(RejectString, "{RMisc4}", FD(TU(FN(RR, "misc4")), "R4", OtherCon))
                RejectString = Replace(RejectString, "{RMisc5}", FD(TU(FN(RR, "misc5")), "R5", OtherCon))
                RejectString = Replace(RejectString, "{RMisc6}", FD(TU(FN(RR, "misc6")), "R6", OtherCon))
                RejectString = Replace(RejectString, "{RMisc7}", FD(TU(FN(RR, "misc7")), "R7", OtherCon))
                RejectString = Replace(RejectString, "{RMisc8}", FD(TU(FN(RR, "misc8")), "R8", OtherCon))
                RejectString = Replace(RejectString, "{RMisc9}", FD(TU(FN(RR, "misc9")), "R9", OtherCon))
                RejectString = Replace(RejectString, "{RMisc10}", FD(TU(FN(RR, "misc10")), "R10", OtherCon))
                RejectString = Replace(RejectString, "{RMisc11}", FD(TU(FN(RR, "misc11")), "R11", OtherCon))
                RejectString = Replace(RejectString, "{RMisc12}", FD(TU(FN(RR, "misc12")), "R12", OtherCon))
                RejectString = Replace(RejectString, "{RMisc13}", FD(TU(FN(RR, "misc13")), "R13", OtherCon))
                RejectString = Replace(RejectString, "{RMisc14}", FD(TU(FN(RR, "misc14")), "R14", OtherCon))
                RejectString = Replace(RejectString, "{RMisc15}", FD(TU(FN(RR, "misc15")), "R15", OtherCon))
                RejectString = Replace(RejectString, "{RMisc16}", FD(TU(FN(RR, "misc16")), "R16", OtherCon))
                RejectString = Replace(RejectString, "{RMisc17}", FD(TU(FN(RR, "misc17")), "R17", OtherCon))
                RejectString = Replace(RejectString, "{RMisc18}", FD(TU(FN(RR, "misc18")), "R18", OtherCon))
                RejectString = Replace(RejectString, "{RMisc19}", FD(TU(FN(RR, "misc19")), "R19", OtherCon))
                RejectString = Replace(RejectString, "{RMisc20}", FD(TU(FN(RR, "misc20")), "R20", OtherCon))
                ' {CurDate} is always written in MM/dd/yyyy form. {CurTime} uses the "T" long-time
                ' pattern of the current culture, so its layout depends on the server's culture
                ' settings.
                RejectString = Replace(RejectString, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                RejectString = Replace(RejectString, "{CurTime}", TimeOfDay.ToString("T"))

                ReturnValue = RejectString
            Else
                ' The fallback looks up the description again through FindReqField on ConString
                ' rather than taking it from the open reader.
                ReturnValue = "Requisition Approval - " & TU(Req) & ": " & FindReqField(TU(Req), "descr", ConString)
            End If

        End If
        ' Closing the reader also closes FindCon, as set by CloseConnection above.
        RR.Close()
        OtherCon.Close()
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Builds the HTML email body for a requisition's recruiter from the "emailreqrecstatus"
    ''' template. It supports the same placeholders as the subject, plus {ApprovalList},
    ''' {PrefString} and {PrintReq}. A blank template falls back to the one-line "Requisition
    ''' Approval" text. If no requisition row matches, it returns an empty string.
    ''' </summary>
    Public Shared Function ReqRecStatusEmail(Req As String, ConString As String) As String
        Dim FindCon As New SqlClient.SqlConnection(ConString)
        Dim OtherCon As New SqlClient.SqlConnection(ConString)
        FindCon.Open()
        OtherCon.Open()
        Dim ReturnValue As String = ""
        Dim ApprovalString As String
        Dim PrefString As String = FindSetupField("emailreqrecstatus", "setupsystem", ConString, "")
        ' crlink is read on FindCon before the reader opens, because that connection is bound to
        ' the reader after ExecuteReader.
        Dim CRLocation As String = FindSetupField("crlink", "setup", FindCon, "")
        ' Makes sure the base link ends in a slash so that page names can be appended. For
        ' example, "cr" becomes "cr/", "cr/" is left as it is, and an empty value becomes "/".
        If Right(Trim(CRLocation), 1) <> "/" Then CRLocation = CRLocation & "/"
        ' The approval list is also built on FindCon before the reader takes over that connection.
        Dim ListString As String = GetReqApprovalList(Req, FindCon)
        ' CurPref is the recruiter's "reqapprovalpref" value. Only "END", after TU, counts as
        ' final-only. Any other value, blank included, is treated as every-approval.
        Dim CurPref As String = FUF("reqapprovalpref", TU(FindReqField(TU(Req), "recruiter", ConString)), ConString)
        If TU(CurPref) = "END" Then
            ' The link offers the opposite setting from the current one: pref=ALL here and
            ' pref=END in the Else branch. Both links carry the same uniqueid and userid values.
            ApprovalString = "You are currently configured to receive only the final requisition approval notification.  If you'd like to receive a notification after <I>every</I> approval is completed, <a href=""" & CRLocation & "ChangeReqApprovalPref.aspx?uniqueid=" & URLEncode(FUF("pwd", TU(FindReqField(TU(Req), "recruiter", ConString)), ConString)) & "&pref=ALL" & "&userid=" & TU(FindReqField(TU(Req), "recruiter", ConString)) & """>click here</A>"
        Else
            ApprovalString = "You are currently configured to receive a requisition approval notification email after every approval is complete.  If you'd like to receive a notification only after the <I>last</I> approval is completed, <a href=""" & CRLocation & "ChangeReqApprovalPref.aspx?uniqueid=" & URLEncode(FUF("pwd", TU(FindReqField(TU(Req), "recruiter", ConString)), ConString)) & "&pref=END" & "&userid=" & TU(FindReqField(TU(Req), "recruiter", ConString)) & """>click here</A>"
        End If
        Dim Cmd As SqlClient.SqlCommand
        Cmd = New SqlClient.SqlCommand("select r.code,r.descr,r.jobdesc,r.ksa,r.recruiter,r.supervisor,r.status," & _
         "r.statusdate,r.opendate,r.dateneeded,r.jobtype,r.fromsalary,r.tosalary,r.salarygrade,r.whyopen,r.ftpt,r.direct," & _
         "r.exempt,r.olevel1,r.olevel2,r.olevel3,r.olevel4,r.olevel5,r.misc1,r.misc2,r.misc3,r.misc4,r.misc5,r.misc6,r.misc7," & _
         "r.misc8,r.misc9,r.misc10,r.misc11,r.misc12,r.misc13,r.misc14,r.misc15,r.misc16,r.misc17,r.misc18,r.misc19,r.misc20," & _
         "ct.descr as StatusDesc from requisition r left outer join codetables ct on r.status=ct.code and ct.wtable='RS' where rtrim(upper(r.code))=@Req", FindCon)
        Cmd.Parameters.AddWithValue("@Req", If(Req, ""))
        Dim RR As SqlClient.SqlDataReader
        RR = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        If RR.HasRows Then
            RR.Read()
            ' A blank template gives the same fallback text that ReqStatusEmailSubject uses.
            If Len(Trim(PrefString)) > 0 Then
                PrefString = Replace(PrefString, "{ReqCode}", TU(FN(RR, "code")))
                PrefString = Replace(PrefString, "{ReqDescr}", FN(RR, "descr"))

                ' {ApprovalList} and {PrefString} are replaced before the other tokens. Any later
                ' token that appears inside the inserted list or link text is therefore also
                ' substituted.
                PrefString = Replace(PrefString, "{ApprovalList}", ListString)
                PrefString = Replace(PrefString, "{PrefString}", ApprovalString)

                PrefString = Replace(PrefString, "{Supervisor}", FUF("username", TU(FN(RR, "supervisor")), ConString))
                PrefString = Replace(PrefString, "{SupervisorID}", TU(FN(RR, "supervisor")))
                PrefString = Replace(PrefString, "{Recruiter}", FUF("username", TU(FN(RR, "recruiter")), ConString))
                PrefString = Replace(PrefString, "{RecruiterID}", TU(FN(RR, "recruiter")))
                PrefString = Replace(PrefString, "{ReqType}", FD(TU(FN(RR, "jobtype")), "RT", OtherCon))
                PrefString = Replace(PrefString, "{ReqStatus}", FD(TU(FN(RR, "status")), "RS", OtherCon))
                PrefString = Replace(PrefString, "{ReqStatusDate}", FN(RR, "statusdate"))
                PrefString = Replace(PrefString, "{ReqOpenDate}", FN(RR, "opendate"))
                PrefString = Replace(PrefString, "{DateNeeded}", FN(RR, "dateneeded"))
                PrefString = Replace(PrefString, "{SalGrade}", FD(FN(RR, "salarygrade"), "SG", OtherCon))
                PrefString = Replace(PrefString, "{FromSal}", FN(RR, "fromsalary"))
                PrefString = Replace(PrefString, "{ToSal}", FN(RR, "tosalary"))
                PrefString = Replace(PrefString, "{WhyOpen}", FD(TU(FN(RR, "whyopen")), "WO", OtherCon))
                PrefString = Replace(PrefString, "{FTPT}", FN(RR, "ftpt"))
                PrefString = Replace(PrefString, "{Direct}", FN(RR, "direct"))
                PrefString = Replace(PrefString, "{Exempt}", FN(RR, "exempt"))
                PrefString = Replace(PrefString, "{ReqOrg1}", FD(TU(FN(RR, "olevel1")), "O1", OtherCon))
                PrefString = Replace(PrefString, "{ReqOrg2}", FD(TU(FN(RR, "olevel2")), "O2", OtherCon))
                PrefString = Replace(PrefString, "{ReqOrg3}", FD(TU(FN(RR, "olevel3")), "O3", OtherCon))
                PrefString = Replace(PrefString, "{ReqOrg4}", FD(TU(FN(RR, "olevel4")), "O4", OtherCon))
                PrefString = Replace(PrefString, "{ReqOrg5}", FD(TU(FN(RR, "olevel5")), "O5", OtherCon))
                PrefString = Replace(PrefString, "{RMisc1}", FD(TU(FN(RR, "misc1")), "R1", OtherCon))
                PrefString = Replace(PrefString, "{RMisc2}", FD(TU(FN(RR, "misc2")), "R2", OtherCon))
                PrefString = Replace(PrefString, "{RMisc3}", FD(TU(FN(RR, "misc3")), "R3", OtherCon))
                PrefString = Replace(PrefString, "{RMisc4}", FD(TU(FN(RR, "misc4")), "R4", OtherCon))
                PrefString = Replace(PrefString, "{RMisc5}", FD(TU(FN(RR, "misc5")), "R5", OtherCon))
                PrefString = Replace(PrefString, "{RMisc6}", FD(TU(FN(RR, "misc6")), "R6", OtherCon))
                PrefString = Replace(PrefString, "{RMisc7}", FD(TU(FN(RR, "misc7")), "R7", OtherCon))
                PrefString = Replace(PrefString, "{RMisc8}", FD(TU(FN(RR, "misc8")), "R8", OtherCon))
                PrefString = Replace(PrefString, "{RMisc9}", FD(TU(FN(RR, "misc9")), "R9", OtherCon))
                PrefString = Replace(PrefString, "{RMisc10}", FD(TU(FN(RR, "misc10")), "R10", OtherCon))
                PrefString = Replace(PrefString, "{RMisc11}", FD(TU(FN(RR, "misc11")), "R11", OtherCon))
                PrefString = Replace(PrefString, "{RMisc12}", FD(TU(FN(RR, "misc12")), "R12", OtherCon))
                PrefString = Replace(PrefString, "{RMisc13}", FD(TU(FN(RR, "misc13")), "R13", OtherCon))
                PrefString = Replace(PrefString, "{RMisc14}", FD(TU(FN(RR, "misc14")), "R14", OtherCon))
                PrefString = Replace(PrefString, "{RMisc15}", FD(TU(FN(RR, "misc15")), "R15", OtherCon))
                PrefString = Replace(PrefString, "{RMisc16}", FD(TU(FN(RR, "misc16")), "R16", OtherCon))
                PrefString = Replace(PrefString, "{RMisc17}", FD(TU(FN(RR, "misc17")), "R17", OtherCon))
                PrefString = Replace(PrefString, "{RMisc18}", FD(TU(FN(RR, "misc18")), "R18", OtherCon))
                PrefString = Replace(PrefString, "{RMisc19}", FD(TU(FN(RR, "misc19")), "R19", OtherCon))
                PrefString = Replace(PrefString, "{RMisc20}", FD(TU(FN(RR, "misc20")), "R20", OtherCon))

                ' A non-blank "reqprintpage" setting names the print page. Otherwise ReqPrint.aspx
                ' is used.
                Dim PrintReqString As String = FindSetupField("reqprintpage", "setupsystem", ConString, "")
                ' Each value is URL-encoded before it is stored, and the whole set is appended as
                ' the adata query value through StringToSend.ToString().
                Dim StringToSend As New SecureQueryString()
                StringToSend("req") = HttpUtility.UrlEncode(TU(FN(RR, "code")))
                StringToSend("userid") = HttpUtility.UrlEncode(TU(FindReqField(TU(Req), "recruiter", ConString)))
                ' The database value comes from FindDBase on the same connection string, so the
                ' print page receives the requisition, the recruiter and that value together.
                StringToSend("dbase") = HttpUtility.UrlEncode(FindDBase(ConString))

                If Len(Trim(PrintReqString)) > 0 Then
                    ' target="_blank" opens the print page in a new window.
                    PrefString = Replace(PrefString, "{PrintReq}", "<a href=""" & CRLocation & PrintReqString & "?adata=" & StringToSend.ToString() & """ target=""_blank"">Print Requisition</A>")
                Else
                    PrefString = Replace(PrefString, "{PrintReq}", "<a href=""" & CRLocation & "ReqPrint.aspx?adata=" & StringToSend.ToString() & """ target=""_blank"">Print Requisition</A>")
                End If

                ' The date and time formats are the same as in the subject method: MM/dd/yyyy and
                ' the culture's "T" pattern.
                PrefString = Replace(PrefString, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                PrefString = Replace(PrefString, "{CurTime}", TimeOfDay.ToString("T"))

                ReturnValue = PrefString
            Else
                ReturnValue = "Requisition Approval - " & TU(Req) & ": " & FindReqField(TU(Req), "descr", ConString)
            End If
        End If
        ' Closing the reader also closes FindCon, and OtherCon is closed explicitly on the next
        ' line.
        RR.Close()
        OtherCon.Close()
        Return ReturnValue
    End Function


End Class
