Imports System.Data.SqlClient

Imports System.Web.HttpContext
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports TSHAK.Components


Partial Public Class AllCRFunctions
    ''' <summary>
    ''' Builds an HTML table of every ReqApproval row for one requisition, ordered by approval order
    ''' and then approver name, using the caller's open connection. It closes only its own reader
    ''' and leaves the connection open. EmailNextReqApprover relies on this because it runs another
    ''' reader on the same connection right after this call. The returned markup is embedded
    ''' directly in the approval and status email bodies.
    ''' </summary>
    Private Shared Function GetReqApprovalList(ByVal WhichReq As String, ByRef con As SqlConnection) As String
        ' A blank or whitespace-only requisition id returns an empty string, not an empty table,
        ' and no query is run.
        If Len(Trim(WhichReq)) <= 0 Then Return ""

        Dim retstr, cmdstr, dstr As String
        Dim cmdx1x As SqlCommand
        Dim sdr As SqlDataReader

        ' The header defines four columns, so every data row below must also emit exactly four
        ' cells to stay aligned.
        retstr = "<table cellspacing=4>" & _
                 "<TR>" & _
                 "<TD><B>Approver</B></TD>" & _
                 "<TD align=center><B><span style=""font-family: verdana; font-size: 10pt"">Date Approved</span></B></TD>" & _
                 "<TD align=center><B><span style=""font-family: verdana; font-size: 10pt"">Approved?</span></B></TD>" & _
                 "<TD><B><span style=""font-family: verdana; font-size: 10pt"">Note</span></B></TD>" & _
                 "</TR>"
        ' A heavy separator (size=5) goes under the header only; each data row gets the thinner
        ' default rule instead.
        retstr = retstr + "<TR><TD colspan=4><HR color=black noshade size=5></TD></TR>"

        ' The left outer join keeps approval rows whose approvalname has no matching login userid;
        ' for those rows the username column is null. The where clause trims and uppercases the
        ' stored Code, so only a parameter already in that form can match.
        cmdstr = "select ra.seq,ra.ApprovalDate,ra.done,ra.ApprovalName,ra.ApprovalOrder," & _
                 "ra.AdditionalInfo,l.username " & _
                 "from ReqApproval ra left outer join login l on ra.approvalname=l.userid " & _
                 "where rtrim(upper(ra.Code))=@code " & _
                 "order by ra.approvalorder, ra.approvalname"
        cmdx1x = New SqlCommand(cmdstr, con)
        cmdx1x.Parameters.AddWithValue("@code", TU(WhichReq))
        sdr = cmdx1x.ExecuteReader
        ' With no rows, the result is just the header, the heavy rule and the closing tag.
        If sdr.HasRows Then
            Do While sdr.Read()
                ' The raw done value is compared as is: "YES" gives Approved, "NO" gives
                ' Disapproved, and anything else, including null or blank, gives Not Acknowledged.
                ' EmailNextReqApprover, by contrast, passes done through TU before comparing.
                If FN(sdr, "done") = "YES" Then
                    dstr = "Approved"
                ElseIf FN(sdr, "done") = "NO" Then
                    dstr = "Disapproved"
                Else
                    dstr = "Not Acknowledged"
                End If

                ' The two branches differ only in the date cell. A blank approval date renders
                ' &nbsp; so the empty cell still draws; otherwise the stored date text is shown.
                If Len(Trim(FN(sdr, "approvaldate"))) <= 0 Then
                    retstr = retstr & _
                             "<TR>" & _
                             "<TD valign=top><span style=""font-family: verdana; font-size: 8pt"">" & FN(sdr, "username") & "</span></TD>" & _
                             "<TD valign=top>&nbsp;</TD>" & _
                             "<TD align=center valign=top><span style=""font-family: verdana; font-size: 8pt"">" & dstr & "</span></TD>" & _
                             "<TD valign=top><span style=""font-family: verdana; font-size: 8pt"">" & Replace(System.Web.HttpUtility.HtmlEncode(FN(sdr, "additionalinfo")), Chr(13) & Chr(10), "<BR>") & "</span></TD>" & _
                             "</TR>"
                    ' A thin rule follows every data row, so the table ends with a rule before the
                    ' closing tag.
                    retstr = retstr + "<TR><TD colspan=4><HR noshade color=black></TD></TR>"
                Else
                    retstr = retstr & _
                             "<TR>" & _
                             "<TD valign=top><span style=""font-family: verdana; font-size: 8pt"">" & FN(sdr, "username") & "</span></TD>" & _
                             "<TD align=center  valign=top><span style=""font-family: verdana; font-size: 8pt"">" & FN(sdr, "approvaldate") & "</span></TD>" & _
                             "<TD align=center valign=top><span style=""font-family: verdana; font-size: 8pt"">" & dstr & "</span></TD>" & _
                             "<TD><span style=""font-family: verdana; font-size: 8pt"">" & Replace(System.Web.HttpUtility.HtmlEncode(FN(sdr, "additionalinfo")), Chr(13) & Chr(10), "<BR>") & "</span></TD>" & _
                             "</TR>"
                    retstr = retstr + "<TR><TD colspan=4><HR noshade color=black></TD></TR>"
                End If
            Loop
        End If
        ' Only the reader is closed, because the connection belongs to the caller. It must be
        ' closed before the caller issues another command on that connection, since a
        ' SqlConnection without MARS allows only one open reader at a time.
        sdr.Close()

        retstr = retstr + "</table>"

        Return retstr
    End Function
    ''' <summary>
    ''' Notifies the approvers who are now due on a requisition, and only when Approval is "YES". It
    ''' opens two connections from ConString. sqlconx carries the approval-list query and then the
    ''' long-lived reader over ReqApproval. sqlconx2 carries every insert and lookup made while that
    ''' reader is still open. For each pending approver it notifies, a reqhistory row is written
    ''' first, then an email is built and sent.
    ''' </summary>
    Public Shared Sub EmailNextReqApprover(ByVal WhichReq As String, _
                             ByVal ConString As String, _
                             ByVal UserName As String, _
                             ByVal Approval As String, _
                             ByVal Users As Hashtable, _
                             ByVal PhysPath As String)
        If Len(Trim(WhichReq)) <= 0 Or Len(Trim(ConString)) <= 0 Then Exit Sub

        Dim approvallist As String
        Dim cmdx, cmdx2 As SqlCommand
        Dim sqlconx, sqlconx2 As SqlConnection
        Dim sdrx As SqlDataReader
        Dim prevapproval As Integer

        Dim stx2 As SqlCommand
        Dim sqlstx As String

        Dim ApprovalBy, ApprovalEMail As String

        sqlconx = New SqlConnection(ConString)
        sqlconx2 = New SqlConnection(ConString)
        sqlconx.Open()
        sqlconx2.Open()

        ' The list is built once, before the reader below opens on the same connection, and every
        ' email sent in this call embeds this same snapshot.
        approvallist = GetReqApprovalList(WhichReq, sqlconx)

        '------------------------------------------------------------------------------------------
        'Find out  who is next in the approval process, and determine if they were already required
        'to approve the req before this current approver...if they weren't, send them an email
        'to inform them that their approval is now needed.

        cmdx = New SqlCommand("select seq,Done, approvalorder, ApprovalName " & _
               "from ReqApproval " & _
               "where rtrim(upper(Code))=@code " & _
               "order by approvalorder, done desc, ApprovalName", sqlconx)
        cmdx.Parameters.AddWithValue("@code", TU(WhichReq))
        ' This reader stays open for the whole loop, so every other command inside the loop has to
        ' use sqlconx2.
        sdrx = cmdx.ExecuteReader
        If sdrx.HasRows Then
            ' -1 means no pending approver has been seen yet. After the first pending row it holds
            ' that row's approval order, which is the group being notified.
            prevapproval = -1
            Do While sdrx.Read()
                ' Rows already answered YES or NO are skipped without touching prevapproval, so
                ' finished approvers never start or end a group. Because of "done desc" in the
                ' query, null or blank done values sort after YES and NO within each order. Net
                ' effect: every pending approver in the lowest approval order that still has a
                ' pending approver is notified. Example: orders 1(A done), 2(B pending), 2(C
                ' pending), 3(D pending) notifies B and C and stops at D.
                If TU(FN(sdrx, "done")) <> "YES" And _
                   TU(FN(sdrx, "done")) <> "NO" Then
                    'if person is not done with the approval process
                    If prevapproval = -1 Then
                        'this person is the next in line
                        If TU(Approval) = "YES" Then
                            'only send NextApprover mail if action is ACKNOWLEDGED

                            sqlstx = "insert reqhistory(code,histdate,histtype,prettyhistory,changedby,changedate,changetime) " & _
                                     "values(@code,@histdate,@histtype,@prettyhistory,@changedby,@changedate,@changetime)"
                            ' The history row is inserted before the Try, so it is written even
                            ' when the email step later fails. An error from this insert is not
                            ' caught here and leaves the sub.
                            stx2 = New SqlCommand(sqlstx, sqlconx2)
                            stx2.Parameters.AddWithValue("@code", TU(WhichReq))
                            ' Dates are stored as MM/dd/yyyy strings; the time uses the current
                            ' culture's long time pattern ("T").
                            stx2.Parameters.AddWithValue("@histdate", Today.ToString("MM/dd/yyyy"))
                            ' histtype holds the approver's name wrapped in bold tags;
                            ' prettyhistory holds the same sentence without markup.
                            stx2.Parameters.AddWithValue("@histtype", "Approval email sent to <B>" & FUFCon("username", FN(sdrx, "approvalname"), sqlconx2) & "</B>")
                            stx2.Parameters.AddWithValue("@prettyhistory", "Approval email sent to " & FUFCon("username", FN(sdrx, "approvalname"), sqlconx2))
                            ' A Nothing UserName is stored as an empty string.
                            stx2.Parameters.AddWithValue("@changedby", If(UserName, ""))
                            stx2.Parameters.AddWithValue("@changedate", Today.ToString("MM/dd/yyyy"))
                            stx2.Parameters.AddWithValue("@changetime", TimeOfDay.ToString("T"))
                            stx2.ExecuteNonQuery()

                            Try
                                ' The sender is the requisition creator's email when it is
                                ' non-blank; otherwise it falls back to the setup fromemail value.
                                ' Later approvers in the same group always use the setup fromemail
                                ' instead.
                                If Len(Trim(FindUserEmail(FindReqFieldCon(WhichReq, "createdby", sqlconx2), sqlconx2))) > 0 Then
                                    ApprovalBy = Trim(FindUserEmail(FindReqFieldCon(WhichReq, "createdby", sqlconx2), sqlconx2))
                                Else
                                    ApprovalBy = FindSetupField("fromemail", "setup", sqlconx2, "")
                                End If

                                ' When the approver has a non-blank crdelegate value, the email
                                ' goes to that delegate's address instead of the approver's own.
                                If Len(Trim(FUFCon("crdelegate", TU(FN(sdrx, "approvalname")), sqlconx2))) > 0 Then
                                    ApprovalEMail = FindUserEmail(FUFCon("crdelegate", TU(FN(sdrx, "approvalname")), sqlconx2), sqlconx2)
                                Else
                                    ApprovalEMail = FindUserEmail(FN(sdrx, "approvalname"), sqlconx2)
                                End If

                                ' The subject and the body receive the same requisition, approver,
                                ' flags, approval list and this row's seq, so both describe the
                                ' same approval row.
                                SendCREmailCon( _
                                    ApprovalBy, _
                                    ApprovalEMail, _
                                    ReqApprovalEmailSubject( _
                                        TU(WhichReq), _
                                        TU(FN(sdrx, "approvalname")), _
                                        UserName, _
                                        Users, _
                                        ConString, _
                                        False, _
                                        True, _
                                        approvallist, _
                                        FN(sdrx, "seq") _
                                        ), _
                                    ReqApprovalEmail( _
                                        TU(WhichReq), _
                                        TU(FN(sdrx, "approvalname")), _
                                        UserName, _
                                        Users, _
                                        ConString, _
                                        False, _
                                        True, _
                                        approvallist, _
                                        FN(sdrx, "seq"), _
                                        PhysPath, _
                                        False _
                                        ), sqlconx2, UserName, True, Nothing, "H")

                            Catch ex As Exception
                                ' Lookup or send failures are logged under "System" and the loop
                                ' moves on to the next row. The history row above has already been
                                ' written.
                                WriteLogCon(ex, "System", sqlconx2)
                            End Try
                        End If
                    Else
                        ' A pending row with the same approval order as the first pending one
                        ' belongs to the same group and is notified too. The first pending row
                        ' with a different order ends the scan.
                        If sdrx.Item("approvalorder") = prevapproval Then
                            'still same group
                            If TU(Approval) = "YES" Then
                                'only send NextApprover mail if action is ACKNOWLEDGED

                                sqlstx = "insert reqhistory(code,histdate,histtype,prettyhistory,changedby,changedate,changetime) " & _
                                         "values(@code,@histdate,@histtype,@prettyhistory,@changedby,@changedate,@changetime)"
                                cmdx2 = New SqlCommand(sqlstx, sqlconx2)
                                cmdx2.Parameters.AddWithValue("@code", TU(WhichReq))
                                cmdx2.Parameters.AddWithValue("@histdate", Today.ToString("MM/dd/yyyy"))
                                cmdx2.Parameters.AddWithValue("@histtype", "Approval email sent to <B>" & FUFCon("username", FN(sdrx, "approvalname"), sqlconx2) & "</B>")
                                cmdx2.Parameters.AddWithValue("@prettyhistory", "Approval email sent to " & FUFCon("username", FN(sdrx, "approvalname"), sqlconx2))
                                cmdx2.Parameters.AddWithValue("@changedby", If(UserName, ""))
                                cmdx2.Parameters.AddWithValue("@changedate", Today.ToString("MM/dd/yyyy"))
                                cmdx2.Parameters.AddWithValue("@changetime", TimeOfDay.ToString("T"))
                                cmdx2.ExecuteNonQuery()

                                Try
                                    If Len(Trim(FUFCon("crdelegate", TU(FN(sdrx, "approvalname")), sqlconx2))) > 0 Then
                                        ApprovalEMail = FindUserEmail(FUFCon("crdelegate", TU(FN(sdrx, "approvalname")), sqlconx2), sqlconx2)
                                    Else
                                        ApprovalEMail = FindUserEmail(FN(sdrx, "approvalname"), sqlconx2)
                                    End If
                                    ' The sender here is always the setup fromemail value; the
                                    ' creator lookup is used only for the first approver in the
                                    ' group.
                                    SendCREmailCon( _
                                        FindSetupField("fromemail", "setup", sqlconx2, ""), _
                                        ApprovalEMail, _
                                        ReqApprovalEmailSubject( _
                                            TU(WhichReq), _
                                            TU(FN(sdrx, "approvalname")), _
                                            UserName, _
                                            Users, _
                                            ConString, _
                                            False, _
                                            True, _
                                            approvallist, _
                                            FN(sdrx, "seq") _
                                            ), _
                                        ReqApprovalEmail( _
                                            TU(WhichReq), _
                                            TU(FN(sdrx, "approvalname")), _
                                            UserName, _
                                            Users, _
                                            ConString, _
                                            False, _
                                            True, _
                                            approvallist, _
                                            FN(sdrx, "seq"), _
                                            PhysPath, _
                                            False _
                                            ), sqlconx2, UserName, True, Nothing, "H")

                                Catch ex As Exception
                                    WriteLogCon(ex, "System", sqlconx2)
                                End Try
                            End If
                        Else
                            'different group (quit going thru file)
                            Exit Do 'done w/looping thru recordset, approver(s) in next group..doesn't matter
                        End If
                    End If
                    ' Only pending rows update this, so the group is fixed by the first pending
                    ' row and later rows are compared against it.
                    prevapproval = sdrx.Item("approvalorder")
                End If
            Loop
        End If
        ' The reader is closed before both connections, which this sub opened itself and must
        ' release.
        sdrx.Close()

        sqlconx.Close()
        sqlconx2.Close()

    End Sub
    ''' <summary>
    ''' Sends the requisition's supervisor a status email containing the approval table, using the
    ''' caller's connection. It exits quietly when there is no requisition row, no supervisor, or no
    ''' supervisor email. The approval list and crlink are looked up before any of those checks.
    ''' </summary>
    Public Shared Sub EmailReqApprovalsToSupervisor(ByVal WhichReq As String, _
                                    ByRef con As SqlConnection, _
                                    ByVal CS As String)

        If Len(Trim(WhichReq)) <= 0 Then Exit Sub

        Dim approvallist As String
        Dim cmdx6 As SqlCommand
        Dim crlink As String
        Dim da As SqlDataAdapter
        Dim dsa As DataSet
        Dim supervisor, supervisorEmail, supervisorpref As String
        Dim statemail, statsub As String
        Dim crnote As String

        approvallist = GetReqApprovalList(WhichReq, con)
        crlink = FindSetupField("crlink", "setup", con, "")
        ' Guarantees a trailing slash so the page name can be appended. Example: a crlink ending
        ' in "app" becomes "app/", and an empty crlink becomes "/".
        If Right(Trim(crlink), 1) <> "/" Then
            crlink = crlink & "/"
        End If
        ' The supervisor is read through a DataSet rather than a reader. Because con is already
        ' open, Fill leaves it open for the lookups that follow.
        cmdx6 = New SqlCommand("select supervisor from Requisition where rtrim(upper(Code))=@code", con)
        cmdx6.Parameters.AddWithValue("@code", TU(WhichReq))
        da = New SqlDataAdapter
        da.SelectCommand = cmdx6
        dsa = New DataSet
        da.Fill(dsa, "Main")
        ' Only the first matching row is used.
        If dsa.Tables("Main").Rows.Count > 0 Then
            supervisor = TU(FN(dsa.Tables("Main").Rows(0), "supervisor"))
            If Len(Trim(supervisor)) <= 0 Then Exit Sub
            supervisorEmail = FindUserEmail(supervisor, con)
            If Len(Trim(supervisorEmail)) > 0 Then
                Try
                    ' These settings act only as switches. When blank, the built-in subject and
                    ' body below are used. When non-blank, ReqStatusEmailSubject and
                    ' ReqStatusEmail produce the text from CS, and the setting's own content is
                    ' not inserted.
                    statemail = FindSetupField("emailreqstatus", "setupsystem", con, "")
                    statsub = FindSetupField("emailreqstatussubject", "setupsystem", con, "")

                    supervisorpref = FUFCon("reqapprovalpref", supervisor, con)
                    ' A preference of "END" offers a switch to ALL. Any other value, blank
                    ' included, is treated as every-approval and offers END. The link carries
                    ' pref, userid and a URL-encoded uniqueid.
                    If TU(supervisorpref) = "END" Then
                        crnote = "You are currently configured to receive only the final requisition approval notification.  If you'd like to receive a notification after <I>every</I> approval is completed, <a href=""" & crlink & "ChangeReqApprovalPref.aspx?uniqueid=" & URLEncode(FUFCon("pwd", supervisor, con)) & "&pref=ALL&userid=" & supervisor & """>click here</A>"
                    Else
                        crnote = "You are currently configured to receive a requisition approval notification email after every approval is complete.  If you'd like to receive a notification only after the <I>last</I> approval is completed, <a href=""" & crlink & "ChangeReqApprovalPref.aspx?uniqueid=" & URLEncode(FUFCon("pwd", supervisor, con)) & "&pref=END&userid=" & supervisor & """>click here</A>"
                    End If

                    If Len(Trim(statsub)) <= 0 Then
                        ' Default subject example: code R100 with descr "Clerk" gives "Requisition
                        ' Approval - R100: Clerk".
                        statsub = "Requisition Approval - " & TU(WhichReq) & ": " & Trim(FindReqFieldCon(TU(WhichReq), "descr", con))
                    Else
                        statsub = ReqStatusEmailSubject(TU(WhichReq), CS)
                    End If

                    If Len(Trim(statemail)) <= 0 Then
                        ' crnote and the approval table appear only in this default body; the
                        ' configured template path does not add them.
                        statemail = "<body><table width=750px><TR><TD>" & _
                                  "This is to inform you of the approval status of requisition " & TU(WhichReq) & " (You are the supervisor assigned to this req). " & _
                                  "All the necessary approvals for this requisition are listed below along with whether each approver has approved, disapproved, " & _
                                  "or not acknowledged the req." & _
                                  "<BR><BR>" & crnote & "<BR><BR>" & approvallist & _
                                  "</TD></TR></TABLE></body>"

                    Else
                        statemail = ReqStatusEmail(TU(WhichReq), CS)
                    End If

                    ' The email is sent from the setup fromemail with "SYSTEM" as the user
                    ' argument. Any failure in this block is logged, not rethrown.
                    SendCREmailCon(FindSetupField("fromemail", "setup", con, ""), supervisorEmail, statsub, statemail, con, "SYSTEM", True, Nothing, "H")
                Catch ex As Exception
                    WriteLogCon(ex, "System", con)
                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Follows the same steps as EmailReqApprovalsToSupervisor, but for the recruiter column. It
    ''' uses the emailreqrecstatus settings and the ReqRecStatus builders for any configured text,
    ''' and the default body names the reader as the recruiter.
    ''' </summary>
    Public Shared Sub EmailReqApprovalsToRecruiter2(ByVal WhichReq As String, _
                                    ByRef con As SqlConnection, _
                                    ByVal CS As String)

        If Len(Trim(WhichReq)) <= 0 Then Exit Sub

        Dim approvallist As String
        Dim cmdx6 As SqlCommand
        Dim crlink As String
        Dim da As SqlDataAdapter
        Dim dsa As DataSet
        Dim recruiter, recruiterEmail, recruiterpref As String
        Dim statemail, statsub As String
        Dim crnote As String

        approvallist = GetReqApprovalList(WhichReq, con)
        crlink = FindSetupField("crlink", "setup", con, "")
        If Right(Trim(crlink), 1) <> "/" Then
            crlink = crlink & "/"
        End If
        ' Like the supervisor lookup, only the first matching requisition row is used, and a blank
        ' recruiter exits before any email work.
        cmdx6 = New SqlCommand("select recruiter from Requisition where rtrim(upper(Code))=@code", con)
        cmdx6.Parameters.AddWithValue("@code", TU(WhichReq))
        da = New SqlDataAdapter
        da.SelectCommand = cmdx6
        dsa = New DataSet
        da.Fill(dsa, "Main")
        If dsa.Tables("Main").Rows.Count > 0 Then
            recruiter = TU(FN(dsa.Tables("Main").Rows(0), "recruiter"))
            If Len(Trim(recruiter)) <= 0 Then Exit Sub
            recruiterEmail = FindUserEmail(recruiter, con)
            If Len(Trim(recruiterEmail)) > 0 Then
                Try
                    statemail = FindSetupField("emailreqrecstatus", "setupsystem", con, "")
                    statsub = FindSetupField("emailreqrecstatussubject", "setupsystem", con, "")

                    recruiterpref = FUFCon("reqapprovalpref", recruiter, con)
                    ' The same END-versus-anything-else rule decides which preference link the
                    ' recruiter is offered.
                    If TU(recruiterpref) = "END" Then
                        crnote = "You are currently configured to receive only the final requisition approval notification.  If you'd like to receive a notification after <I>every</I> approval is completed, <a href=""" & crlink & "ChangeReqApprovalPref.aspx?uniqueid=" & URLEncode(FUFCon("pwd", recruiter, con)) & "&pref=ALL&userid=" & recruiter & """>click here</A>"
                    Else
                        crnote = "You are currently configured to receive a requisition approval notification email after every approval is complete.  If you'd like to receive a notification only after the <I>last</I> approval is completed, <a href=""" & crlink & "ChangeReqApprovalPref.aspx?uniqueid=" & URLEncode(FUFCon("pwd", recruiter, con)) & "&pref=END&userid=" & recruiter & """>click here</A>"
                    End If

                    If Len(Trim(statsub)) <= 0 Then
                        statsub = "Requisition Approval - " & TU(WhichReq) & ": " & Trim(FindReqFieldCon(TU(WhichReq), "descr", con))
                    Else
                        statsub = ReqRecStatusEmailSubject(TU(WhichReq), CS)
                    End If

                    If Len(Trim(statemail)) <= 0 Then
                        statemail = "<body><table width=750px><TR><TD>" & _
                                  "This is to inform you of the approval status of requisition " & TU(WhichReq) & " (You are the recruiter assigned to this req). " & _
                                  "All the necessary approvals for this requisition are listed below along with whether each approver has approved, disapproved, " & _
                                  "or not acknowledged the req." & _
                                  "<BR><BR>" & crnote & "<BR><BR>" & approvallist & _
                                  "</TD></TR></TABLE></body>"

                    Else
                        statemail = ReqRecStatusEmail(TU(WhichReq), CS)
                    End If

                    SendCREmailCon(FindSetupField("fromemail", "setup", con, ""), recruiterEmail, statsub, statemail, con, "SYSTEM", True, Nothing, "H")
                Catch ex As Exception
                    WriteLogCon(ex, "System", con)
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds an HTML table of offer-letter approvals for one olseq, opening its own connection
    ''' from ConString. The reader is opened with CloseConnection, so closing the reader also closes
    ''' that connection. Unlike the requisition table, there are no separator rules between data
    ''' rows, and approver names come from FUF per row instead of a join.
    ''' </summary>
    Public Shared Function GetOLApprovalList(ByVal WhichSeq As String, ByVal ConString As String) As String
        If Len(Trim(WhichSeq)) <= 0 Or Len(Trim(ConString)) <= 0 Then Return ""

        Dim retstr, cmdstr, dstr As String
        Dim cmdx1 As SqlCommand
        Dim sqlconx As SqlConnection
        Dim sdr As SqlDataReader

        retstr = "<table cellspacing=4>" & _
                 "<TR>" & _
                 "<TD align=left><B>Approver</B></TD>" & _
                 "<TD align=left><B><span style=""font-family: verdana; font-size: 10pt"">Date Approved</span></B></TD>" & _
                 "<TD align=left><B><span style=""font-family: verdana; font-size: 10pt"">Approved?</span></B></TD>" & _
                 "<TD align=left><B><span style=""font-family: verdana; font-size: 10pt"">Note</span></B></TD>" & _
                 "</TR>"
        retstr = retstr + "<TR><TD colspan=4><HR color=black noshade></TD></TR>"
        sqlconx = New SqlConnection(ConString)
        sqlconx.Open()
        cmdstr = "select * from offerletterapprovals " & _
                 "where olseq=@olseq " & _
                 "order by approvalorder, approver"
        cmdx1 = New SqlCommand(cmdstr, sqlconx)
        cmdx1.Parameters.AddWithValue("@olseq", TU(WhichSeq))
        ' CommandBehavior.CloseConnection is the only thing that closes sqlconx, through the
        ' sdr.Close below.
        sdr = cmdx1.ExecuteReader(CommandBehavior.CloseConnection)
        If sdr.HasRows Then
            Do While sdr.Read()
                ' The response column uses the same mapping: exact "YES" or "NO", with anything
                ' else shown as Not Acknowledged.
                If FN(sdr, "response") = "YES" Then
                    dstr = "Approved"
                ElseIf FN(sdr, "response") = "NO" Then
                    dstr = "Disapproved"
                Else
                    dstr = "Not Acknowledged"
                End If

                ' A blank approval date renders an &nbsp; cell; otherwise the stored date text is
                ' shown.
                If Len(Trim(FN(sdr, "approvaldate"))) <= 0 Then
                    retstr = retstr & _
                             "<TR>" & _
                             "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & FUF("username", FN(sdr, "approver"), ConString) & "</span></TD>" & _
                             "<TD align=left>&nbsp;</TD>" & _
                             "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & dstr & "</span></TD>" & _
                             "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & Replace(System.Web.HttpUtility.HtmlEncode(FN(sdr, "approvalnote")), Chr(13) & Chr(10), "<BR>") & "</span></TD>" & _
                             "</TR>"
                Else
                    retstr = retstr & _
                         "<TR>" & _
                         "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & FUF("username", FN(sdr, "approver"), ConString) & "</span></TD>" & _
                         "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & FN(sdr, "approvaldate") & "</span></TD>" & _
                         "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & dstr & "</span></TD>" & _
                         "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & Replace(System.Web.HttpUtility.HtmlEncode(FN(sdr, "approvalnote")), Chr(13) & Chr(10), "<BR>") & "</span></TD>" & _
                         "</TR>"
                End If
            Loop
        End If
        ' Closing the reader here also closes the connection opened above.
        sdr.Close()

        retstr = retstr + "</table>"

        Return retstr
    End Function
    ''' <summary>
    ''' Produces the same offer-letter table as GetOLApprovalList, but with caller-owned
    ''' connections. con carries the reader and con2 carries the per-row name lookups, which cannot
    ''' run on con while its reader is open. Neither connection is opened or closed here.
    ''' </summary>
    Public Shared Function GetOLApprovalListCon(ByVal WhichSeq As String, _
                        ByRef con As SqlConnection, _
                        ByRef con2 As SqlConnection) As String

        If Len(Trim(WhichSeq)) <= 0 Then Return ""

        Dim retstr, cmdstr, dstr As String
        Dim cmdx1 As SqlCommand
        Dim sdr As SqlDataReader

        retstr = "<table cellspacing=4>" & _
                 "<TR>" & _
                 "<TD align=left><B>Approver</B></TD>" & _
                 "<TD align=left><B><span style=""font-family: verdana; font-size: 10pt"">Date Approved</span></B></TD>" & _
                 "<TD align=left><B><span style=""font-family: verdana; font-size: 10pt"">Approved?</span></B></TD>" & _
                 "<TD align=left><B><span style=""font-family: verdana; font-size: 10pt"">Note</span></B></TD>" & _
                 "</TR>"
        retstr = retstr + "<TR><TD colspan=4><HR color=black noshade></TD></TR>"

        cmdstr = "select * from offerletterapprovals " & _
                 "where olseq=@olseq " & _
                 "order by approvalorder, approver"
        cmdx1 = New SqlCommand(cmdstr, con)
        cmdx1.Parameters.AddWithValue("@olseq", TU(WhichSeq))
        sdr = cmdx1.ExecuteReader
        If sdr.HasRows Then
            Do While sdr.Read()
                If FN(sdr, "response") = "YES" Then
                    dstr = "Approved"
                ElseIf FN(sdr, "response") = "NO" Then
                    dstr = "Disapproved"
                Else
                    dstr = "Not Acknowledged"
                End If

                If Len(Trim(FN(sdr, "approvaldate"))) <= 0 Then
                    retstr = retstr & _
                             "<TR>" & _
                             "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & FUFCon("username", FN(sdr, "approver"), con2) & "</span></TD>" & _
                             "<TD align=left>&nbsp;</TD>" & _
                             "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & dstr & "</span></TD>" & _
                             "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & Replace(System.Web.HttpUtility.HtmlEncode(FN(sdr, "approvalnote")), Chr(13) & Chr(10), "<BR>") & "</span></TD>" & _
                             "</TR>"
                Else
                    retstr = retstr & _
                             "<TR>" & _
                             "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & FUFCon("username", FN(sdr, "approver"), con2) & "</span></TD>" & _
                             "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & FN(sdr, "approvaldate") & "</span></TD>" & _
                             "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & dstr & "</span></TD>" & _
                             "<TD align=left valign=top><span style=""font-family: verdana; font-size: 8pt"">" & Replace(System.Web.HttpUtility.HtmlEncode(FN(sdr, "approvalnote")), Chr(13) & Chr(10), "<BR>") & "</span></TD>" & _
                             "</TR>"
                End If
            Loop
        End If
        ' Only the reader is closed, which frees con for the caller's next command.
        sdr.Close()

        retstr = retstr + "</table>"

        Return retstr
    End Function

End Class
