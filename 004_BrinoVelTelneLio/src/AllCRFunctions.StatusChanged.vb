' Emails each user listed for an applicant's new status whenever that status changes.
' StatusChangedCon reads a comma-separated user list from the syn column of the code-table row for
' the new status in table 'ST'. It then takes users off the front of that list one at a time. For
' each user it fills setup-defined body and subject templates by replacing {Token} markers with
' applicant, status, requisition and link values, and uses fixed wording when a template is blank.
' Every lookup and the send run on the caller's connection. A failure for one recipient is logged
' and the loop moves on to the next.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web
Imports Telerik.Web.UI
Imports System.Xml

Imports System.Math
Imports System.Web.Configuration


Imports System.Net.Mail
Partial Public Class AllCRFunctions

#Region "Status Routines"

    'This subroutine is usually called when a CR status is changed

    Public Shared Sub StatusChangedCon(ByVal xNewStatus As String, ByVal xOldStatus As String, ByVal xApplnum As String, ByRef con As SqlConnection, ByVal xUser As String, ByVal xReq As String, ByVal StatusNote As String, ByVal ConString As String)

        'Used to find any setup instructions on what use to email that is associated with a CR status
        Dim CurrCmd As SqlClient.SqlCommand
        ' Holds the recipient list that is still left to process. The loop cuts names off the
        ' front of this string, so by the time the loop ends it no longer holds the original list.
        Dim xusers As String = ""
        Dim CurrReader As SqlClient.SqlDataReader
        ' Starts True and turns False only when no code-table row exists for the new status. In
        ' that case the method sends no mail at all and simply returns.
        Dim ThisApp As Boolean = True
        ' MailTemp is the body template, and SubjSetup is the subject template. SubjTemp is a
        ' working copy of the subject that is rebuilt for each recipient from the trimmed
        ' SubjSetup.
        Dim MailTemp As String
        Dim SubjTemp As String
        Dim SubjSetup As String
        ' The base address of the application. Every generated link starts with it, and the
        ' {CRLink} token shows it as a visible anchor.
        Dim CRLink As String

        ' Both templates are read once, before the loop starts, so every recipient in one call is
        ' built from the same text. If a template is blank, the code below switches to the
        ' built-in wording for that part.
        MailTemp = FindSetupField("emailappstatus", "setupsystem", con, "")
        SubjSetup = FindSetupField("emailappstatussubject", "setupsystem", con, "")


        CRLink = FindSetupField("crlink", "setup", con, "")
        ' Makes sure the base ends in a slash so page names can be added directly. For example, a
        ' setup value "abc" becomes "abc/" and then "abc/AppPrint.aspx", while "abc/" is left as
        ' it is.
        If Right(Trim(CRLink), 1) <> "/" Then
            CRLink += "/"
        End If
        'used to see if there is anyone assigned to review this applicant
        CurrCmd = New SqlClient.SqlCommand("select syn from codetables where rtrim(upper(code))=@code and rtrim(upper(wtable))='ST'", con)
        ' The new status goes in as a parameter after passing through TU. The SQL trims and
        ' upper-cases the stored code before comparing, so trailing spaces in the table do not
        ' block a match.
        CurrCmd.Parameters.AddWithValue("@code", TU(xNewStatus))
        CurrReader = CurrCmd.ExecuteReader
        ' Only the first matching row is read. If that row's syn value is blank, ThisApp stays
        ' True, but the length test below still skips the loop, so nobody is emailed.
        If CurrReader.HasRows Then
            CurrReader.Read()
            xusers = FN(CurrReader, "syn")
        Else
            ThisApp = False
        End If
        ' The reader is closed before any of the later helper lookups reuse the same connection,
        ' so no open reader is still attached to it while they run.
        CurrReader.Close()
        If ThisApp Then
            'loops through the users that have to review a CR if that is setup in the status table
            If Len(Trim(xusers)) > 0 Then
                ' Adds a trailing comma so that every name, including the last one, ends in a
                ' comma. For example, syn "U1, U2" becomes "U1, U2,", and then each pass can take
                ' the text before the first comma.
                xusers += ","
                ' The loop has no condition of its own. It ends only through the Exit Do below,
                ' once no comma is left in the remaining list.
                Do While 1 = 1
                    ' The Try covers one recipient only. The step that moves the list forward sits
                    ' after End Try, so a failure while building or sending still moves on to the
                    ' next name instead of repeating the same one forever.
                    Try
                        ' Rebuilt from scratch on each pass, because the links and the delegate id
                        ' inside the body depend on the current recipient.
                        Dim SendTemp As String = ""
                        ' A non-blank body template is filled in token by token. Otherwise, the
                        ' Else branch below builds a fixed sentence describing the change.
                        If Len(Trim(MailTemp)) > 0 Then
                            SendTemp = Trim(MailTemp)
                            ' Carries applnum and the current recipient's id. Its string form
                            ' becomes the adata value of the {Application} link further down, so
                            ' it has to be filled before that Replace runs.
                            Dim NTPS As New TSHAK.Components.SecureQueryString
                            NTPS("applnum") = xApplnum
                            ' The current recipient is the text before the first comma. With "U1,
                            ' U2," this is "U1", passed through TU. The same Left/InStr expression
                            ' is repeated wherever the recipient is needed.
                            NTPS("userid") = HttpUtility.UrlEncode(TU(Left(xusers, InStr(xusers, ",") - 1)))
                            ' {Applnum} needs no database lookup, so it is always replaced without
                            ' first checking whether the template contains it.
                            SendTemp = Replace(SendTemp, "{Applnum}", xApplnum)

                            ' Each optional token is tested with InStr first, so its database
                            ' lookup runs only when the template actually uses the token.
                            ' Applicant values go through HtmlEncode before they are placed into
                            ' the HTML body.
                            If InStr(SendTemp, "{LastName}") > 0 Then
                                SendTemp = Replace(SendTemp, "{LastName}", HttpUtility.HtmlEncode(FindAppFieldCon(xApplnum, "lastname", con)))
                            End If
                            If InStr(SendTemp, "{FirstName}") > 0 Then
                                SendTemp = Replace(SendTemp, "{FirstName}", HttpUtility.HtmlEncode(FindAppFieldCon(xApplnum, "firstname", con)))
                            End If
                            If InStr(SendTemp, "{LastFirst}") > 0 Then
                                ' A combined token costs one lookup per part, and each part is
                                ' trimmed before the parts are joined. For example, lastname "X "
                                ' and firstname "Y" give "X, Y".
                                SendTemp = Replace(SendTemp, "{LastFirst}", HttpUtility.HtmlEncode(Trim(FindAppFieldCon(xApplnum, "lastname", con)) & ", " & Trim(FindAppFieldCon(xApplnum, "firstname", con))))
                            End If
                            If InStr(SendTemp, "{FirstLast}") > 0 Then
                                SendTemp = Replace(SendTemp, "{FirstLast}", HttpUtility.HtmlEncode(Trim(FindAppFieldCon(xApplnum, "firstname", con)) & " " & Trim(FindAppFieldCon(xApplnum, "lastname", con))))
                            End If
                            If InStr(SendTemp, "{Address}") > 0 Then
                                ' The two street lines are joined with one space. When homestreet2
                                ' is blank, the result is street line one followed by a single
                                ' trailing space.
                                SendTemp = Replace(SendTemp, "{Address}", HttpUtility.HtmlEncode(Trim(FindAppFieldCon(xApplnum, "homestreet1", con)) & " " & Trim(FindAppFieldCon(xApplnum, "homestreet2", con))))
                            End If
                            If InStr(SendTemp, "{CityStZip}") > 0 Then
                                ' The layout is city, a comma and a space, the state, two spaces,
                                ' then the zip. For example, "C", "S" and "Z" give "C, S  Z"
                                ' before encoding.
                                SendTemp = Replace(SendTemp, "{CityStZip}", HttpUtility.HtmlEncode(Trim(FindAppFieldCon(xApplnum, "homecity", con)) & ", " & Trim(FindAppFieldCon(xApplnum, "homestate", con)) & "  " & Trim(FindAppFieldCon(xApplnum, "homezip", con))))
                            End If
                            If InStr(SendTemp, "{HPhone}") > 0 Then
                                ' The stored phone number passes through FixPhone first, and its
                                ' result is then encoded for HTML.
                                SendTemp = Replace(SendTemp, "{HPhone}", HttpUtility.HtmlEncode(FixPhone(FindAppFieldCon(xApplnum, "homephone", con))))
                            End If
                            If InStr(SendTemp, "{Email}") > 0 Then
                                SendTemp = Replace(SendTemp, "{Email}", HttpUtility.HtmlEncode(FindAppFieldCon(xApplnum, "email", con)))
                            End If
                            If InStr(SendTemp, "{Resume}") > 0 Then
                                ' The text is HTML-encoded first, and only then are line breaks
                                ' turned into <BR>. In the other order the encoder would escape
                                ' the tags into visible "&lt;BR&gt;" text.
                                SendTemp = Replace(SendTemp, "{Resume}", Replace(HttpUtility.HtmlEncode(Trim(FindAppFieldCon(xApplnum, "resume", con))), vbCrLf, "<BR>"))
                            End If
                            If Len(Trim(FindAppFieldCon(xApplnum, "resumefiletype", con))) > 0 Then
                                ' The resume-file link carries the id and uniqueid of the current
                                ' recipient. The link only appears when the applicant has a resume
                                ' file type.
                                SendTemp = Replace(SendTemp, "{ResumeFile}", "<a href=""" & CRLink & "AppResumeFileRemote.aspx?applnum=" & xApplnum & "&userid=" & TU(Left(xusers, InStr(xusers, ",") - 1)) & "&uniqueid=" & URLEncode(FUFCon("crdelegate", TU(Left(xusers, InStr(xusers, ",") - 1)), con)) & """>Click here to view this applicant's formatted resume</A>")
                            Else
                                ' When the applicant has no resume file type, the {ResumeFile}
                                ' token is removed, so the mail shows nothing rather than a link
                                ' that leads to no file.
                                SendTemp = Replace(SendTemp, "{ResumeFile}", "")
                            End If
                            ' These two links are always inserted. The print link carries its data
                            ' in the NTPS adata string, while the score report link puts applnum
                            ' directly in its query.
                            SendTemp = Replace(SendTemp, "{Application}", "<a href=""" & CRLink & "AppPrint.aspx?adata=" & NTPS.ToString & """ target=""_blank"">Print Application</A>")
                            SendTemp = Replace(SendTemp, "{ScoreReport}", "<a href=""" & CRLink & "ScoreReport.aspx?applnum=" & xApplnum & """ target=""_blank"">Print Score Report</A>")
                            If InStr(SendTemp, "{CoverLetter}") > 0 Then
                                ' The cover letter uses the same encode-then-convert-breaks order
                                ' as the resume text above.
                                SendTemp = Replace(SendTemp, "{CoverLetter}", Replace(HttpUtility.HtmlEncode(Trim(FindAppFieldCon(xApplnum, "coverletter", con))), vbCrLf, "<BR>"))
                            End If
                            If InStr(SendTemp, "{AppDate}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AppDate}", HttpUtility.HtmlEncode(FindAppFieldCon(xApplnum, "applicationdate", con)))
                            End If
                            If InStr(SendTemp, "{OldStatus}") > 0 Then
                                ' Both status codes are shown as FD returns them for table "ST",
                                ' with no HtmlEncode. {OldStatus} uses the old code passed in,
                                ' even when that code is blank.
                                SendTemp = Replace(SendTemp, "{OldStatus}", FD(xOldStatus, "ST", con))
                            End If
                            If InStr(SendTemp, "{NewStatus}") > 0 Then
                                SendTemp = Replace(SendTemp, "{NewStatus}", FD(xNewStatus, "ST", con))
                            End If
                            If InStr(SendTemp, "{StatusNote}") > 0 Then
                                ' The note is encoded first and then wrapped in a red font tag.
                                ' Because of that order, the tag itself is not escaped and stays
                                ' working HTML.
                                SendTemp = Replace(SendTemp, "{StatusNote}", "<font color=red>" & HttpUtility.HtmlEncode(StatusNote) & "</font>")
                            End If
                            ' The date and time come from the server clock at the moment each
                            ' recipient's body is built. The date uses MM/dd/yyyy, and "T" gives
                            ' the current culture's long time pattern.
                            SendTemp = Replace(SendTemp, "{ChangeDate}", Today.ToString("MM/dd/yyyy"))
                            SendTemp = Replace(SendTemp, "{ChangeTime}", TimeOfDay.ToString("T"))
                            If InStr(SendTemp, "{ChangedBy}") > 0 Then
                                ' {ChangedBy} names the user who made the change (xUser), not the
                                ' recipient. The value comes from the username field that FUFCon
                                ' returns.
                                SendTemp = Replace(SendTemp, "{ChangedBy}", FUFCon("username", xUser, con))
                            End If
                            ' Replaced by an anchor that uses the base address as both its target
                            ' and its visible text.
                            SendTemp = Replace(SendTemp, "{CRLink}", "<A href=""" & CRLink & """>" & CRLink & "</A>")
                            If InStr(SendTemp, "{AMisc1}") > 0 Then
                                ' Each {AMiscN} pairs the applicant's miscN field with code table
                                ' AN. For example, {AMisc7} reads misc7 and passes it to FD with
                                ' "A7". The number in the field name and the number in the table
                                ' name have to stay matched.
                                SendTemp = Replace(SendTemp, "{AMisc1}", FD(FindAppFieldCon(xApplnum, "misc1", con), "A1", con))
                            End If
                            If InStr(SendTemp, "{AMisc2}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc2}", FD(FindAppFieldCon(xApplnum, "misc2", con), "A2", con))
                            End If
                            If InStr(SendTemp, "{AMisc3}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc3}", FD(FindAppFieldCon(xApplnum, "misc3", con), "A3", con))
                            End If
                            If InStr(SendTemp, "{AMisc4}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc4}", FD(FindAppFieldCon(xApplnum, "misc4", con), "A4", con))
                            End If
                            If InStr(SendTemp, "{AMisc5}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc5}", FD(FindAppFieldCon(xApplnum, "misc5", con), "A5", con))
                            End If
                            If InStr(SendTemp, "{AMisc6}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc6}", FD(FindAppFieldCon(xApplnum, "misc6", con), "A6", con))
                            End If
                            If InStr(SendTemp, "{AMisc7}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc7}", FD(FindAppFieldCon(xApplnum, "misc7", con), "A7", con))
                            End If
                            If InStr(SendTemp, "{AMisc8}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc8}", FD(FindAppFieldCon(xApplnum, "misc8", con), "A8", con))
                            End If
                            If InStr(SendTemp, "{AMisc9}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc9}", FD(FindAppFieldCon(xApplnum, "misc9", con), "A9", con))
                            End If
                            If InStr(SendTemp, "{AMisc10}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc10}", FD(FindAppFieldCon(xApplnum, "misc10", con), "A10", con))
                            End If
                            If InStr(SendTemp, "{AMisc11}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc11}", FD(FindAppFieldCon(xApplnum, "misc11", con), "A11", con))
                            End If
                            If InStr(SendTemp, "{AMisc12}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc12}", FD(FindAppFieldCon(xApplnum, "misc12", con), "A12", con))
                            End If
                            If InStr(SendTemp, "{AMisc13}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc13}", FD(FindAppFieldCon(xApplnum, "misc13", con), "A13", con))
                            End If
                            If InStr(SendTemp, "{AMisc14}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc14}", FD(FindAppFieldCon(xApplnum, "misc14", con), "A14", con))
                            End If
                            If InStr(SendTemp, "{AMisc15}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc15}", FD(FindAppFieldCon(xApplnum, "misc15", con), "A15", con))
                            End If
                            If InStr(SendTemp, "{AMisc16}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc16}", FD(FindAppFieldCon(xApplnum, "misc16", con), "A16", con))
                            End If
                            If InStr(SendTemp, "{AMisc17}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc17}", FD(FindAppFieldCon(xApplnum, "misc17", con), "A17", con))
                            End If
                            If InStr(SendTemp, "{AMisc18}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc18}", FD(FindAppFieldCon(xApplnum, "misc18", con), "A18", con))
                            End If
                            If InStr(SendTemp, "{AMisc19}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc19}", FD(FindAppFieldCon(xApplnum, "misc19", con), "A19", con))
                            End If
                            If InStr(SendTemp, "{AMisc20}") > 0 Then
                                SendTemp = Replace(SendTemp, "{AMisc20}", FD(FindAppFieldCon(xApplnum, "misc20", con), "A20", con))
                            End If
                            ' A blank or all-space requisition code sends control to the Else
                            ' branch, which removes or defaults every requisition token instead of
                            ' looking it up.
                            If Len(Trim(xReq)) > 0 Then
                                ' The code is inserted exactly as it was passed in. This token is
                                ' replaced without an InStr guard because it needs no lookup.
                                SendTemp = Replace(SendTemp, "{ReqCode}", xReq)
                                If InStr(SendTemp, "{ReqDescr}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{ReqDescr}", FindReqFieldCon(xReq, "descr", con))
                                End If
                                If InStr(SendTemp, "{Supervisor}") > 0 Then
                                    ' {Supervisor} turns the requisition's stored supervisor id
                                    ' into that user's username. {SupervisorID} below inserts the
                                    ' stored id itself. {Recruiter} and {RecruiterID} work the
                                    ' same way.
                                    SendTemp = Replace(SendTemp, "{Supervisor}", FUFCon("username", FindReqFieldCon(xReq, "supervisor", con), con))
                                End If
                                If InStr(SendTemp, "{SupervisorID}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{SupervisorID}", FindReqFieldCon(xReq, "supervisor", con))
                                End If
                                If InStr(SendTemp, "{Recruiter}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{Recruiter}", FUFCon("username", FindReqFieldCon(xReq, "recruiter", con), con))
                                End If
                                If InStr(SendTemp, "{RecruiterID}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RecruiterID}", FindReqFieldCon(xReq, "recruiter", con))
                                End If
                                If InStr(SendTemp, "{ReqJD}") > 0 Then
                                    ' The requisition text fields are inserted as they are stored,
                                    ' with CRLF pairs changed to <BR>. Unlike the applicant
                                    ' fields, they are not HTML-encoded.
                                    SendTemp = Replace(SendTemp, "{ReqJD}", Replace(FindReqFieldCon(xReq, "jobdesc", con), vbCrLf, "<BR>"))
                                End If
                                If InStr(SendTemp, "{ReqKSA}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{ReqKSA}", Replace(FindReqFieldCon(xReq, "ksa", con), vbCrLf, "<BR>"))
                                End If
                                If InStr(SendTemp, "{ReqJDPublic}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{ReqJDPublic}", Replace(FindReqFieldCon(xReq, "jobdescpublic", con), vbCrLf, "<BR>"))
                                End If
                                If InStr(SendTemp, "{ReqOtherJD}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{ReqOtherJD}", Replace(FindReqFieldCon(xReq, "otherdesc", con), vbCrLf, "<BR>"))
                                End If
                                If InStr(SendTemp, "{WhyOpen}") > 0 Then
                                    ' Coded requisition fields go through FD with their own
                                    ' tables: WO for the reason the position is open, O1 to O5 for
                                    ' the org levels, and R1 to R20 for the requisition misc
                                    ' fields.
                                    SendTemp = Replace(SendTemp, "{WhyOpen}", FD(FindReqFieldCon(xReq, "whyopen", con), "WO", con))
                                End If
                                If InStr(SendTemp, "{EmployeeReplacing}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{EmployeeReplacing}", FindReqFieldCon(xReq, "employeereplacing", con))
                                End If
                                If InStr(SendTemp, "{ReqOrg1}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{ReqOrg1}", FD(FindReqFieldCon(xReq, "olevel1", con), "O1", con))
                                End If
                                If InStr(SendTemp, "{ReqOrg2}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{ReqOrg2}", FD(FindReqFieldCon(xReq, "olevel2", con), "O2", con))
                                End If
                                If InStr(SendTemp, "{ReqOrg3}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{ReqOrg3}", FD(FindReqFieldCon(xReq, "olevel3", con), "O3", con))
                                End If
                                If InStr(SendTemp, "{ReqOrg4}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{ReqOrg4}", FD(FindReqFieldCon(xReq, "olevel4", con), "O4", con))
                                End If
                                If InStr(SendTemp, "{ReqOrg5}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{ReqOrg5}", FD(FindReqFieldCon(xReq, "olevel5", con), "O5", con))
                                End If
                                If InStr(SendTemp, "{RMisc1}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc1}", FD(FindReqFieldCon(xReq, "misc1", con), "R1", con))
                                End If
                                If InStr(SendTemp, "{RMisc2}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc2}", FD(FindReqFieldCon(xReq, "misc2", con), "R2", con))
                                End If
                                If InStr(SendTemp, "{RMisc3}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc3}", FD(FindReqFieldCon(xReq, "misc3", con), "R3", con))
                                End If
                                If InStr(SendTemp, "{RMisc4}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc4}", FD(FindReqFieldCon(xReq, "misc4", con), "R4", con))
                                End If
                                If InStr(SendTemp, "{RMisc5}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc5}", FD(FindReqFieldCon(xReq, "misc5", con), "R5", con))
                                End If
                                If InStr(SendTemp, "{RMisc6}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc6}", FD(FindReqFieldCon(xReq, "misc6", con), "R6", con))
                                End If
                                If InStr(SendTemp, "{RMisc7}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc7}", FD(FindReqFieldCon(xReq, "misc7", con), "R7", con))
                                End If
                                If InStr(SendTemp, "{RMisc8") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc8}", FD(FindReqFieldCon(xReq, "misc8", con), "R8", con))
                                End If
                                If InStr(SendTemp, "{RMisc9}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc9}", FD(FindReqFieldCon(xReq, "misc9", con), "R9", con))
                                End If
                                If InStr(SendTemp, "{RMisc10}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc10}", FD(FindReqFieldCon(xReq, "misc10", con), "R10", con))
                                End If
                                If InStr(SendTemp, "{RMisc11}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc11}", FD(FindReqFieldCon(xReq, "misc11", con), "R11", con))
                                End If
                                If InStr(SendTemp, "{RMisc12}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc12}", FD(FindReqFieldCon(xReq, "misc12", con), "R12", con))
                                End If
                                If InStr(SendTemp, "{RMisc13}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc13}", FD(FindReqFieldCon(xReq, "misc13", con), "R13", con))
                                End If
                                If InStr(SendTemp, "{RMisc14}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc14}", FD(FindReqFieldCon(xReq, "misc14", con), "R14", con))
                                End If
                                If InStr(SendTemp, "{RMisc15}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc15}", FD(FindReqFieldCon(xReq, "misc15", con), "R15", con))
                                End If
                                If InStr(SendTemp, "{RMisc16}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc16}", FD(FindReqFieldCon(xReq, "misc16", con), "R16", con))
                                End If
                                If InStr(SendTemp, "{RMisc17}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc17}", FD(FindReqFieldCon(xReq, "misc17", con), "R17", con))
                                End If
                                If InStr(SendTemp, "{RMisc18}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc18}", FD(FindReqFieldCon(xReq, "misc18", con), "R18", con))
                                End If
                                If InStr(SendTemp, "{RMisc19}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc19}", FD(FindReqFieldCon(xReq, "misc19", con), "R19", con))
                                End If
                                If InStr(SendTemp, "{RMisc20}") > 0 Then
                                    SendTemp = Replace(SendTemp, "{RMisc20}", FD(FindReqFieldCon(xReq, "misc20", con), "R20", con))
                                End If
                                ' The setup value that picks the requisition print page is read
                                ' again on every pass through the loop.
                                Dim FixTest As String = FindSetupField("reqprintpage", "setupsystem", con, "")
                                ' Carries the requisition, the current recipient and the database
                                ' name that FindDBase gets from ConString. This is the only place
                                ' in the method that uses ConString.
                                Dim NTPS2 As New TSHAK.Components.SecureQueryString
                                NTPS2("req") = HttpUtility.UrlEncode(xReq)
                                NTPS2("userid") = HttpUtility.UrlEncode(TU(Left(xusers, InStr(xusers, ",") - 1)))
                                NTPS2("dbase") = HttpUtility.UrlEncode(FindDBase(ConString))
                                ' If reqprintpage is set, for example to "X.aspx", the link
                                ' becomes the base address followed by "X.aspx?adata=..." If it is
                                ' blank, the link uses ReqPrint.aspx instead.
                                If Len(Trim(FixTest)) > 0 Then
                                    SendTemp = Replace(SendTemp, "{PrintReq}", "<a href=""" & CRLink & FixTest & "?adata=" & NTPS2.ToString & """ target=""_blank"">Print Requisition</A>")
                                Else
                                    SendTemp = Replace(SendTemp, "{PrintReq}", "<a href=""" & CRLink & "ReqPrint.aspx?adata=" & NTPS2.ToString & """ target=""_blank"">Print Requisition</A>")
                                End If
                            Else
                                ' When there is no requisition, {ReqCode} and {ReqDescr} show
                                ' "(None)". Every other requisition token, including the print
                                ' link, is removed so that no raw {Token} text reaches the
                                ' recipient.
                                SendTemp = Replace(SendTemp, "{ReqCode}", "(None)")
                                SendTemp = Replace(SendTemp, "{ReqDescr}", "(None)")
                                SendTemp = Replace(SendTemp, "{Supervisor}", "")
                                SendTemp = Replace(SendTemp, "{SupervisorID}", "")
                                SendTemp = Replace(SendTemp, "{Recruiter}", "")
                                SendTemp = Replace(SendTemp, "{RecruiterID}", "")
                                SendTemp = Replace(SendTemp, "{ReqQ}", "")
                                SendTemp = Replace(SendTemp, "{ReqJD}", "")
                                SendTemp = Replace(SendTemp, "{ReqKSA}", "")
                                SendTemp = Replace(SendTemp, "{ReqJDPublic}", "")
                                SendTemp = Replace(SendTemp, "{ReqOtherJD}", "")
                                SendTemp = Replace(SendTemp, "{WhyOpen}", "")
                                SendTemp = Replace(SendTemp, "{EmployeeReplacing}", "")
                                SendTemp = Replace(SendTemp, "{ReqOrg1}", "")
                                SendTemp = Replace(SendTemp, "{ReqOrg2}", "")
                                SendTemp = Replace(SendTemp, "{ReqOrg3}", "")
                                SendTemp = Replace(SendTemp, "{ReqOrg4}", "")
                                SendTemp = Replace(SendTemp, "{ReqOrg5}", "")
                                SendTemp = Replace(SendTemp, "{RMisc1}", "")
                                SendTemp = Replace(SendTemp, "{RMisc2}", "")
                                SendTemp = Replace(SendTemp, "{RMisc3}", "")
                                SendTemp = Replace(SendTemp, "{RMisc4}", "")
                                SendTemp = Replace(SendTemp, "{RMisc5}", "")
                                SendTemp = Replace(SendTemp, "{RMisc6}", "")
                                SendTemp = Replace(SendTemp, "{RMisc7}", "")
                                SendTemp = Replace(SendTemp, "{RMisc8}", "")
                                SendTemp = Replace(SendTemp, "{RMisc9}", "")
                                SendTemp = Replace(SendTemp, "{RMisc10}", "")
                                SendTemp = Replace(SendTemp, "{RMisc11}", "")
                                SendTemp = Replace(SendTemp, "{RMisc12}", "")
                                SendTemp = Replace(SendTemp, "{RMisc13}", "")
                                SendTemp = Replace(SendTemp, "{RMisc14}", "")
                                SendTemp = Replace(SendTemp, "{RMisc15}", "")
                                SendTemp = Replace(SendTemp, "{RMisc16}", "")
                                SendTemp = Replace(SendTemp, "{RMisc17}", "")
                                SendTemp = Replace(SendTemp, "{RMisc18}", "")
                                SendTemp = Replace(SendTemp, "{RMisc19}", "")
                                SendTemp = Replace(SendTemp, "{RMisc20}", "")
                                SendTemp = Replace(SendTemp, "{PrintReq}", "")
                                SendTemp = Replace(SendTemp, "{StatusNote}", "")
                            End If
                        Else
                            ' The fixed body wording depends on the old status. For example, a
                            ' blank old status gives "...changed the status of applicant A to B
                            ' on...", with no "from" part.
                            If Len(Trim(xOldStatus)) > 0 Then
                                SendTemp = "This is to inform you that <B>" & FUFCon("username", xUser, con) & "</B> has changed the status of applicant <B>" & HttpUtility.HtmlEncode(FindApplicantName(xApplnum, con)) & "</B> from <B>" & FD(xOldStatus, "ST", con) & "</B> to <B>" & FD(xNewStatus, "ST", con) & "</B> on <B>" & Today.ToString("MM/dd/yyyy") & "</B> at <B>" & TimeOfDay.ToString("T") & "</B>"
                            Else
                                SendTemp = "This is to inform you that <B>" & FUFCon("username", xUser, con) & "</B> has changed the status of applicant <B>" & HttpUtility.HtmlEncode(FindApplicantName(xApplnum, con)) & "</B> to <B>" & FD(xNewStatus, "ST", con) & "</B> on <B>" & Today.ToString("MM/dd/yyyy") & "</B> at <B>" & TimeOfDay.ToString("T") & "</B>"
                            End If
                        End If
                        ' The subject is rebuilt on every pass as well, even though none of its
                        ' tokens depend on the recipient.
                        Dim xsubj As String = ""
                        If Len(Trim(SubjSetup)) > 0 Then
                            SubjTemp = Trim(SubjSetup)
                            ' Subject tokens mostly match the body tokens, but values go in
                            ' exactly as they are looked up, with no HtmlEncode. There are no
                            ' link, resume, cover-letter, job-description or applicant misc tokens
                            ' here.
                            SubjTemp = Replace(SubjTemp, "{Applnum}", xApplnum)
                            If InStr(SubjTemp, "{LastName}") > 0 Then
                                SubjTemp = Replace(SubjTemp, "{LastName}", FindAppFieldCon(xApplnum, "lastname", con))
                            End If
                            If InStr(SubjTemp, "{FirstName}") > 0 Then
                                SubjTemp = Replace(SubjTemp, "{FirstName}", FindAppFieldCon(xApplnum, "firstname", con))
                            End If
                            If InStr(SubjTemp, "{LastFirst}") > 0 Then
                                SubjTemp = Replace(SubjTemp, "{LastFirst}", Trim(FindAppFieldCon(xApplnum, "lastname", con)) & ", " & Trim(FindAppFieldCon(xApplnum, "firstname", con)))
                            End If
                            If InStr(SubjTemp, "{FirstLast}") > 0 Then
                                SubjTemp = Replace(SubjTemp, "{FirstLast}", Trim(FindAppFieldCon(xApplnum, "firstname", con)) & " " & Trim(FindAppFieldCon(xApplnum, "lastname", con)))
                            End If
                            If InStr(SubjTemp, "{Address}") > 0 Then
                                SubjTemp = Replace(SubjTemp, "{Address}", Trim(FindAppFieldCon(xApplnum, "homestreet1", con)) & " " & Trim(FindAppFieldCon(xApplnum, "homestreet2", con)))
                            End If
                            If InStr(SubjTemp, "{CityStZip}") > 0 Then
                                SubjTemp = Replace(SubjTemp, "{CityStZip}", Trim(FindAppFieldCon(xApplnum, "homecity", con)) & ", " & Trim(FindAppFieldCon(xApplnum, "homestate", con)) & "  " & Trim(FindAppFieldCon(xApplnum, "homezip", con)))
                            End If
                            If InStr(SubjTemp, "{HPhone}") > 0 Then
                                SubjTemp = Replace(SubjTemp, "{HPhone}", FixPhone(FindAppFieldCon(xApplnum, "homephone", con)))
                            End If
                            If InStr(SubjTemp, "{Email}") > 0 Then
                                SubjTemp = Replace(SubjTemp, "{Email}", FindAppFieldCon(xApplnum, "email", con))
                            End If
                            If InStr(SubjTemp, "{AppDate}") > 0 Then
                                SubjTemp = Replace(SubjTemp, "{AppDate}", FindAppFieldCon(xApplnum, "applicationdate", con))
                            End If
                            If InStr(SubjTemp, "{OldStatus}") > 0 Then
                                SubjTemp = Replace(SubjTemp, "{OldStatus}", FD(xOldStatus, "ST", con))
                            End If
                            If InStr(SubjTemp, "{NewStatus}") > 0 Then
                                SubjTemp = Replace(SubjTemp, "{NewStatus}", FD(xNewStatus, "ST", con))
                            End If
                            SubjTemp = Replace(SubjTemp, "{ChangeDate}", Today.ToString("MM/dd/yyyy"))
                            SubjTemp = Replace(SubjTemp, "{ChangeTime}", TimeOfDay.ToString("T"))
                            ' With a requisition, the subject fills its requisition tokens the
                            ' same way the body does. Without one, {ReqCode} and {ReqDescr} become
                            ' empty in the subject, while the body shows "(None)" for them.
                            If Len(Trim(xReq)) > 0 Then
                                SubjTemp = Replace(SubjTemp, "{ReqCode}", xReq)
                                If InStr(SubjTemp, "{ReqDescr}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{ReqDescr}", FindReqFieldCon(xReq, "descr", con))
                                End If
                                If InStr(SubjTemp, "{Supervisor}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{Supervisor}", FUFCon("username", FindReqFieldCon(xReq, "supervisor", con), con))
                                End If
                                If InStr(SubjTemp, "{SupervisorID}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{SupervisorID}", FindReqFieldCon(xReq, "supervisor", con))
                                End If
                                If InStr(SubjTemp, "{Recruiter}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{Recruiter}", FUFCon("username", FindReqFieldCon(xReq, "recruiter", con), con))
                                End If
                                If InStr(SubjTemp, "{RecruiterID}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RecruiterID}", FindReqFieldCon(xReq, "recruiter", con))
                                End If
                                If InStr(SubjTemp, "{WhyOpen}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{WhyOpen}", FD(FindReqFieldCon(xReq, "whyopen", con), "WO", con))
                                End If
                                If InStr(SubjTemp, "{EmployeeReplacing}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{EmployeeReplacing}", FindReqFieldCon(xReq, "employeereplacing", con))
                                End If
                                If InStr(SubjTemp, "{ReqOrg1}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{ReqOrg1}", FD(FindReqFieldCon(xReq, "olevel1", con), "O1", con))
                                End If
                                If InStr(SubjTemp, "{ReqOrg2}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{ReqOrg2}", FD(FindReqFieldCon(xReq, "olevel2", con), "O2", con))
                                End If
                                If InStr(SubjTemp, "{ReqOrg3}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{ReqOrg3}", FD(FindReqFieldCon(xReq, "olevel3", con), "O3", con))
                                End If
                                If InStr(SubjTemp, "{ReqOrg4}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{ReqOrg4}", FD(FindReqFieldCon(xReq, "olevel4", con), "O4", con))
                                End If
                                If InStr(SubjTemp, "{ReqOrg5}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{ReqOrg5}", FD(FindReqFieldCon(xReq, "olevel5", con), "O5", con))
                                End If
                                If InStr(SubjTemp, "{RMisc1}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc1}", FD(FindReqFieldCon(xReq, "misc1", con), "R1", con))
                                End If
                                If InStr(SubjTemp, "{RMisc2}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc2}", FD(FindReqFieldCon(xReq, "misc2", con), "R2", con))
                                End If
                                If InStr(SubjTemp, "{RMisc3}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc3}", FD(FindReqFieldCon(xReq, "misc3", con), "R3", con))
                                End If
                                If InStr(SubjTemp, "{RMisc4}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc4}", FD(FindReqFieldCon(xReq, "misc4", con), "R4", con))
                                End If
                                If InStr(SubjTemp, "{RMisc5}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc5}", FD(FindReqFieldCon(xReq, "misc5", con), "R5", con))
                                End If
                                If InStr(SubjTemp, "{RMisc6}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc6}", FD(FindReqFieldCon(xReq, "misc6", con), "R6", con))
                                End If
                                If InStr(SubjTemp, "{RMisc7}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc7}", FD(FindReqFieldCon(xReq, "misc7", con), "R7", con))
                                End If
                                If InStr(SubjTemp, "{RMisc8}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc8}", FD(FindReqFieldCon(xReq, "misc8", con), "R8", con))
                                End If
                                If InStr(SubjTemp, "{RMisc9}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc9}", FD(FindReqFieldCon(xReq, "misc9", con), "R9", con))
                                End If
                                If InStr(SubjTemp, "{RMisc10}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc10}", FD(FindReqFieldCon(xReq, "misc10", con), "R10", con))
                                End If
                                If InStr(SubjTemp, "{RMisc11}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc11}", FD(FindReqFieldCon(xReq, "misc11", con), "R11", con))
                                End If
                                If InStr(SubjTemp, "{RMisc12}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc12}", FD(FindReqFieldCon(xReq, "misc12", con), "R12", con))
                                End If
                                If InStr(SubjTemp, "{RMisc13}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc13}", FD(FindReqFieldCon(xReq, "misc13", con), "R13", con))
                                End If
                                If InStr(SubjTemp, "{RMisc14}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc14}", FD(FindReqFieldCon(xReq, "misc14", con), "R14", con))
                                End If
                                If InStr(SubjTemp, "{RMisc15}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc15}", FD(FindReqFieldCon(xReq, "misc15", con), "R15", con))
                                End If
                                If InStr(SubjTemp, "{RMisc16}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc16}", FD(FindReqFieldCon(xReq, "misc16", con), "R16", con))
                                End If
                                If InStr(SubjTemp, "{RMisc17}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc17}", FD(FindReqFieldCon(xReq, "misc17", con), "R17", con))
                                End If
                                If InStr(SubjTemp, "{RMisc18}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc18}", FD(FindReqFieldCon(xReq, "misc18", con), "R18", con))
                                End If
                                If InStr(SubjTemp, "{RMisc19}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc19}", FD(FindReqFieldCon(xReq, "misc19", con), "R19", con))
                                End If
                                If InStr(SubjTemp, "{RMisc20}") > 0 Then
                                    SubjTemp = Replace(SubjTemp, "{RMisc20}", FD(FindReqFieldCon(xReq, "misc20", con), "R20", con))
                                End If
                            Else
                                SubjTemp = Replace(SubjTemp, "{ReqCode}", "")
                                SubjTemp = Replace(SubjTemp, "{ReqDescr}", "")
                                SubjTemp = Replace(SubjTemp, "{Supervisor}", "")
                                SubjTemp = Replace(SubjTemp, "{SupervisorID}", "")
                                SubjTemp = Replace(SubjTemp, "{Recruiter}", "")
                                SubjTemp = Replace(SubjTemp, "{RecruiterID}", "")
                                SubjTemp = Replace(SubjTemp, "{WhyOpen}", "")
                                SubjTemp = Replace(SubjTemp, "{EmployeeReplacing}", "")
                                SubjTemp = Replace(SubjTemp, "{ReqOrg1}", "")
                                SubjTemp = Replace(SubjTemp, "{ReqOrg2}", "")
                                SubjTemp = Replace(SubjTemp, "{ReqOrg3}", "")
                                SubjTemp = Replace(SubjTemp, "{ReqOrg4}", "")
                                SubjTemp = Replace(SubjTemp, "{ReqOrg5}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc1}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc2}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc3}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc4}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc5}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc6}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc7}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc8}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc9}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc10}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc11}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc12}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc13}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc14}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc15}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc16}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc17}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc18}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc19}", "")
                                SubjTemp = Replace(SubjTemp, "{RMisc20}", "")
                            End If
                            xsubj = SubjTemp
                        Else
                            ' The fallback subject is a fixed prefix followed by the applicant
                            ' name that FindApplicantName returns.
                            xsubj = "Applicant Status Change - " & FindApplicantName(xApplnum, con)
                        End If
                        ' Mail is sent only when the recipient's email, as looked up by
                        ' FindUserEmail, is not blank. A user without an address is skipped
                        ' without any log entry.
                        Dim okToSend As Boolean = False
                        Dim SendTo As String = ""
                        If Len(Trim(FindUserEmail(TU(Left(xusers, InStr(xusers, ",") - 1)), con))) > 0 Then
                            okToSend = True
                            ' The address is looked up a second time here. The test above only
                            ' checked that the value was not blank.
                            SendTo = FindUserEmail(TU(Left(xusers, InStr(xusers, ",") - 1)), con)
                        End If
                        If okToSend Then
                            ' The From address comes from FindUserFromEmail for the changing user,
                            ' and xUser is also passed along with the connection. One call is made
                            ' per recipient, so each user gets a separate message.
                            SendCREmailCon(FindUserFromEmail(xUser, con), SendTo, xsubj, SendTemp, con, xUser, True, Nothing, "H")
                        End If
                    Catch ex As Exception
                        ' Any exception while building or sending this recipient's mail is logged
                        ' under the changing user. The loop then continues after the Try block.
                        WriteLogCon(ex, xUser, con)
                    End Try
                    ' Drops everything up to and including the first comma, then trims. For
                    ' example, "U1, U2," becomes "U2,", and on the next pass "U2," becomes "". Mid
                    ' keeps at most 1000 characters of what remains.
                    xusers = Trim(Mid(xusers, InStr(xusers, ",") + 1, 1000))
                    ' When no comma is left, every name has been handled. With the trailing comma
                    ' added earlier, this happens right after the last recipient, when the list is
                    ' empty.
                    If InStr(xusers, ",") = 0 Then
                        Exit Do
                    End If
                Loop
            End If
        End If
    End Sub

#End Region

End Class
