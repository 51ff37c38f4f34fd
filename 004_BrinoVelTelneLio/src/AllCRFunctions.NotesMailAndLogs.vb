Imports System
Imports System.Data
Imports System.Web
Imports System.Web.Mail
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Security.Cryptography
Imports System.IO
Imports TSHAK.Components
Imports Telerik
Partial Public Class AllCRFunctions

#Region " Old Security Functions "
    ''' <summary>
    ''' Returns True at once when the user's appsecall flag is Y. Otherwise it builds an OR chain of
    ''' the other routes the user is granted and checks whether the applicant row matches it. Both
    ''' commands run one after the other on the caller's open con. A user with no login row keeps
    ''' every flag empty, so the clause becomes " and (1=2 ) " and the result is False.
    ''' </summary>
    Public Shared Function UserCanSeeAppCon(ByVal WhichApp As String, ByVal WhichUser As String, ByRef con As System.Data.SqlClient.SqlConnection, ByVal ReqString As String, ByVal WhichType As String) As Boolean
        Dim TheResult As Boolean = False
        Dim Vartoparse As String = ""
        Dim availappsadvcrit As String = ""
        Dim appsecall As String = ""
        Dim appsecreq As String = ""
        Dim appsecinvite As String = ""
        Dim appsecroute As String = ""
        Dim appsecoffer As String = ""

        ' The user is matched on the trimmed, upper-cased userid, and only the first matching row
        ' is read.
        Dim secCMD As New SqlCommand("select l.availappsadvcrit,l.appsecall, l.appsecreq, l.appsecinvite, l.appsecroute, l.appsecoffer from login l where rtrim(upper(l.userid))='" & FQ(TU(WhichUser)) & "'", con)
        Dim secDR As SqlDataReader = secCMD.ExecuteReader

        If secDR.HasRows = True Then
            secDR.Read()
            availappsadvcrit = FN(secDR, "availappsadvcrit")
            appsecall = FN(secDR, "appsecall")
            appsecreq = FN(secDR, "appsecreq")
            appsecinvite = FN(secDR, "appsecinvite")
            appsecroute = FN(secDR, "appsecroute")
            appsecoffer = FN(secDR, "appsecoffer")
        End If
        ' The reader is closed before seeCMD executes on the same con, because a SqlConnection
        ' without multiple active result sets allows only one open reader.
        secDR.Close()

        If TU(appsecall) = "Y" Then
            TheResult = True
        Else
            ' Seeding with 1=2 keeps the parenthesised clause valid and false when no route is
            ' granted, and each granted flag adds one OR branch. Example: with appsecreq and
            ' appsecinvite set to Y, the clause becomes " and (1=2 or (req count)>0 or (invite
            ' count)>0 ) ", so either route is enough.
            Vartoparse = " and (1=2 "
            If TU(appsecreq) = "Y" Then
                ' ReqString is a caller's condition on requisition. Renaming "requisition." to the
                ' alias AppSecReq makes it apply to the requisition joined inside this subquery.
                ' For example, " and requisition.recruiter=x" becomes " and
                ' AppSecReq.recruiter=x".
                Vartoparse = Vartoparse & " or (select count(*) from appreq AppSecAR inner join requisition AppSecReq on AppSecAR.reqcode=AppSecReq.code where AppSecAR.applnum=applicant.applnum " & Replace(ReqString, "requisition.", "AppSecReq.") & ")>0 "
            End If
            If TU(appsecinvite) = "Y" Then
                ' The invite, routing and offer branches compare against @user. It is bound below
                ' to the upper-cased user id, which matches the rtrim(upper()) applied to the
                ' stored column.
                Vartoparse = Vartoparse & " or (select count(*) from invite AppSecInvite inner join applicant AppSecInviteApp on AppSecInvite.applnum=AppSecInviteApp.applnum where rtrim(upper(AppSecInvite.tosee))=@user and AppSecInvite.applnum=applicant.applnum)>0 "
            End If
            If TU(appsecroute) = "Y" Then
                Vartoparse = Vartoparse & " or (select count(*) from routing AppSecRoute inner join applicant AppSecRouteApp on AppSecRoute.applnum=AppSecRouteApp.applnum where rtrim(upper(AppSecRoute.routeto))=@user and AppSecRoute.applnum=applicant.applnum)>0 "
            End If
            If TU(appsecoffer) = "Y" Then
                Vartoparse = Vartoparse & " or (select count(*) from offerletterapprovals AppSecOffer inner join applicant AppSecOfferApp on AppSecOffer.applnum=AppSecOfferApp.applnum where rtrim(upper(AppSecOffer.approver))=@user and AppSecOffer.applnum=applicant.applnum)>0 "
            End If
            ' availappsadvcrit is inserted as SQL text exactly as stored, so it must be a
            ' condition that is valid inside this where clause over applicant.
            If Len(Trim(availappsadvcrit)) > 0 Then
                Vartoparse = Vartoparse & " or " & availappsadvcrit
            End If
            Vartoparse = Vartoparse & ") "

            Dim seeCMD As New SqlCommand("select applnum from applicant where applnum=@applnum " & Vartoparse, con)
            ' A Nothing applicant number is bound as an empty string.
            seeCMD.Parameters.AddWithValue("@applnum", If(WhichApp, ""))
            seeCMD.Parameters.AddWithValue("@user", TU(WhichUser))
            Dim seeDR As SqlDataReader = seeCMD.ExecuteReader

            ' Any returned row means the applicant matched applnum and at least one OR branch.
            If seeDR.HasRows = True Then
                TheResult = True
            Else
                TheResult = False
            End If
            seeDR.Close()
        End If
        Return TheResult
    End Function
    Public Shared Function UserCanSeeAppNote(ByVal WhichSeq As String, ByVal WhichUser As String, ByVal ConString As String) As Boolean
        Dim thenotestr As String = FUF("availappnotes", TU(WhichUser), ConString)
        Dim reststr As String = ""
        Dim noteTypes As New System.Collections.Generic.List(Of String)
        If Len(TU(thenotestr)) > 0 And InStr(TU(thenotestr), ",") > 0 Then 'see if 1 or more than 1
            ' With a single item, the filter is an equality test on @notetype0, which holds the
            ' upper-cased text before the comma.
            If CountCommas(TU(thenotestr)) = 1 Then 'yep, just 1
                reststr = reststr & " and notetype=@notetype0 "
                noteTypes.Add(Left(TU(thenotestr), InStr(TU(thenotestr), ",") - 1))
            Else 'more than 1
                reststr = reststr & " and notetype in ("
                Dim i As Integer = 0
                ' Each pass takes the text before the next comma as parameter @notetype plus its
                ' index, then keeps the trimmed remainder. The loop stops once no comma is left.
                Do While InStr(thenotestr, ",") <> 0
                    If i <= 0 Then
                        reststr = reststr & "@notetype" & i.ToString()
                    Else
                        reststr = reststr & ",@notetype" & i.ToString()
                    End If
                    noteTypes.Add(TU(Left(thenotestr, InStr(thenotestr, ",") - 1)))
                    ' Mid with length 100000 takes the rest of the string for any list shorter
                    ' than that.
                    thenotestr = Trim(Mid(thenotestr, InStr(thenotestr, ",") + 1, 100000))
                    i = i + 1
                Loop
                reststr = reststr & ") "
            End If
        End If

        ' The connection is opened here and closed in Finally even if the query throws. The
        ' reader's CloseConnection also closes it, and the second Close has no effect.
        Dim con As New SqlConnection(ConString)
        con.Open()
        Try
        Dim NoteCMD As New SqlCommand("select seq from appnote where seq=@seq " & reststr, con)
        NoteCMD.Parameters.AddWithValue("@seq", If(WhichSeq, ""))
        ' The parameter names match the placeholders written into reststr, one per collected note
        ' type.
        For k As Integer = 0 To noteTypes.Count - 1
            NoteCMD.Parameters.AddWithValue("@notetype" & k.ToString(), If(noteTypes(k), ""))
        Next
        Dim NoteDR As SqlDataReader = NoteCMD.ExecuteReader(CommandBehavior.CloseConnection)
        If NoteDR.HasRows = True Then
            ' The result is set by assigning to the function name: True when the seq exists and
            ' passes the notetype filter.
            UserCanSeeAppNote = True
        Else
            UserCanSeeAppNote = False
        End If
        NoteDR.Close()
        Finally
            con.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works as UserCanSeeAppNote does, but reads the user's availreqnotes list and checks the
    ''' reqnote table.
    ''' </summary>
    Public Shared Function UserCanSeeReqNote(ByVal WhichSeq As String, ByVal WhichUser As String, ByVal ConString As String) As Boolean
        Dim thenotestr As String = FUF("availreqnotes", TU(WhichUser), ConString)
        Dim reststr As String = ""
        Dim noteTypes As New System.Collections.Generic.List(Of String)
        If Len(TU(thenotestr)) > 0 And InStr(TU(thenotestr), ",") > 0 Then 'see if 1 or more than 1
            If CountCommas(TU(thenotestr)) = 1 Then 'yep, just 1
                reststr = reststr & " and notetype=@notetype0 "
                noteTypes.Add(Left(TU(thenotestr), InStr(TU(thenotestr), ",") - 1))
            Else 'more than 1
                reststr = reststr & " and notetype in ("
                Dim i As Integer = 0
                Do While InStr(thenotestr, ",") <> 0
                    If i <= 0 Then
                        reststr = reststr & "@notetype" & i.ToString()
                    Else
                        reststr = reststr & ",@notetype" & i.ToString()
                    End If
                    noteTypes.Add(TU(Left(thenotestr, InStr(thenotestr, ",") - 1)))
                    thenotestr = Trim(Mid(thenotestr, InStr(thenotestr, ",") + 1, 100000))
                    i = i + 1
                Loop
                reststr = reststr & ") "
            End If
        End If

        Dim con As New SqlConnection(ConString)
        con.Open()
        Try
        Dim NoteCMD As New SqlCommand("select seq from reqnote where seq=@seq " & reststr, con)
        NoteCMD.Parameters.AddWithValue("@seq", If(WhichSeq, ""))
        For k As Integer = 0 To noteTypes.Count - 1
            NoteCMD.Parameters.AddWithValue("@notetype" & k.ToString(), If(noteTypes(k), ""))
        Next
        Dim NoteDR As SqlDataReader = NoteCMD.ExecuteReader(CommandBehavior.CloseConnection)
        If NoteDR.HasRows = True Then
            UserCanSeeReqNote = True
        Else
            UserCanSeeReqNote = False
        End If
        NoteDR.Close()
        Finally
            con.Close()
        End Try
    End Function
#End Region

#Region "Write to Error Log Functions"
    ''' <summary>
    ''' Builds one text from the exception: the base exception's ToString, then the message, then up
    ''' to two levels of inner messages. Each step sits in its own Try, so a missing InnerException
    ''' simply ends the text there. It opens its own connection from ConString, inserts into
    ''' errorlog, and swallows any failure of the insert.
    ''' </summary>
    Public Shared Sub WriteLog(ByVal WhichX As System.Exception, ByVal WhichUserID As String, ByVal ConString As String)
        Dim xStr As String = ""
        Dim con As New SqlClient.SqlConnection(ConString)
        Dim cmd As SqlClient.SqlCommand
        Try
            xStr = xStr & WhichX.GetBaseException().ToString()
        Catch ex As Exception
        End Try
        Try
            xStr = xStr & vbNewLine & WhichX.Message.ToString()
        Catch ex As Exception
        End Try
        Try
            ' With no InnerException this line throws a NullReferenceException, which the empty
            ' Catch absorbs.
            xStr = xStr & vbNewLine & WhichX.InnerException.Message.ToString()
        Catch ex As Exception
        End Try
        Try
            xStr = xStr & vbNewLine & WhichX.InnerException.InnerException.Message.ToString()
        Catch ex As Exception
        End Try

        ' Texts containing get_aspx_ver jump past the insert and are not logged. The same applies
        ' to the two SQL Server messages about duplicate column names and existing object names.
        If InStr(xStr, "get_aspx_ver") > 0 Then
            GoTo DoNotWrite
        End If

        If InStr(Trim(xStr), "Column names in each table must be unique") > 0 Or InStr(Trim(xStr), "There is already an object named") > 0 Then
            GoTo DoNotWrite
        End If

        Try
            ' The date is written as MM/dd/yyyy and the time with the culture's long time pattern
            ' ("T"). The user id and the text go through FQ.
            cmd = New SqlClient.SqlCommand("insert errorlog(errordate,errortime,userid,errormessage) values('" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "','" & FQ(TU(WhichUserID)) & "','" & FQ(xStr) & "')", con)
            con.Open()
            cmd.ExecuteNonQuery()
            con.Close()
        Catch ex As Exception
        Finally
            con.Close()
        End Try
DoNotWrite:
    End Sub
    ''' <summary>
    ''' Uses the same text building and filters as the ConString overload, but runs the insert on
    ''' the caller's con. That connection must already be open, and this method neither opens nor
    ''' closes it.
    ''' </summary>
    Public Shared Sub WriteLogCon(ByVal WhichX As System.Exception, ByVal WhichUserID As String, ByRef con As System.Data.SqlClient.SqlConnection)
        Dim cmd As SqlClient.SqlCommand
        Dim xStr As String = ""
        Try
            xStr = xStr & WhichX.GetBaseException().ToString()
        Catch ex As Exception
        End Try
        Try
            xStr = xStr & vbNewLine & WhichX.Message.ToString()
        Catch ex As Exception
        End Try
        Try
            xStr = xStr & vbNewLine & WhichX.InnerException.Message.ToString()
        Catch ex As Exception
        End Try
        Try
            xStr = xStr & vbNewLine & WhichX.InnerException.InnerException.Message.ToString()
        Catch ex As Exception
        End Try

        If InStr(xStr, "get_aspx_ver") > 0 Then
            GoTo DoNotWrite
        End If

        If InStr(Trim(xStr), "Column names in each table must be unique") > 0 Or InStr(Trim(xStr), "There is already an object named") > 0 Then
            GoTo DoNotWrite
        End If

        Try
            cmd = New SqlClient.SqlCommand("insert errorlog(errordate,errortime,userid,errormessage) values('" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "','" & FQ(TU(WhichUserID)) & "','" & FQ(xStr) & "')", con)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
DoNotWrite:
    End Sub
    ''' <summary>
    ''' For a plain message only the get_aspx_ver filter applies, so duplicate-column and
    ''' existing-object messages are logged.
    ''' </summary>
    Public Shared Sub WriteLog(ByVal WhichMessage As String, ByVal WhichUserID As String, ByVal ConString As String)
        Dim con As New SqlClient.SqlConnection(ConString)
        Dim cmd As SqlClient.SqlCommand
        If InStr(WhichMessage, "get_aspx_ver") > 0 Then
            GoTo DoNotWrite
        End If

        Try
            cmd = New SqlClient.SqlCommand("insert errorlog(errordate,errortime,userid,errormessage) values('" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "','" & FQ(TU(WhichUserID)) & "','" & FQ(WhichMessage) & "')", con)
            con.Open()
            cmd.ExecuteNonQuery()
            con.Close()
        Catch ex As Exception
        Finally
            con.Close()
        End Try
DoNotWrite:

    End Sub
    ''' <summary>
    ''' Plain-message form that inserts on the caller's already open con and leaves its state
    ''' unchanged. Insert errors are swallowed.
    ''' </summary>
    Public Shared Sub WriteLogCon(ByVal WhichMessage As String, ByVal WhichUserID As String, ByRef con As System.Data.SqlClient.SqlConnection)
        Dim cmd As SqlClient.SqlCommand

        If InStr(WhichMessage, "get_aspx_ver") > 0 Then
            GoTo DoNotWrite
        End If

        Try
            cmd = New SqlClient.SqlCommand("insert errorlog(errordate,errortime,userid,errormessage) values('" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "','" & FQ(TU(WhichUserID)) & "','" & FQ(WhichMessage) & "')", con)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
DoNotWrite:
    End Sub
    ''' <summary>
    ''' Sends one message through the SMTP server of the setup table (smtpserver, smtpport, smtpssl,
    ''' smtpuserid, smtppassword). BodyType "T" sends plain text, anything else HTML. With
    ''' WriteEmailLog True the message is also written to emaillog.
    ''' </summary>
    Public Shared Sub SendCREmailCon(ByVal FromAdd As String, ByVal ToAdd As String, ByVal ESubject As String, ByVal EText As String, ByRef con As SqlClient.SqlConnection, ByVal UserID As String, ByVal WriteEmailLog As Boolean, ByVal Attachments As Hashtable, Optional ByVal BodyType As String = "H")
        ' BodyType "T" maps to EmailFormat.Text and any other value maps to HTML. CC and BCC are
        ' passed empty, so only the one To address receives the mail.
        SendCREmail(FromAdd, ToAdd, ESubject, EText, con, UserID, WriteEmailLog, Attachments, "", "", If(BodyType = "T", EmailFormat.Text, EmailFormat.HTML))
    End Sub
    ''' <summary>
    ''' Builds a message with one To and an optional CC and BCC. SMTP host, port, SSL flag and
    ''' credentials are read from setup on every call. After sending, it logs to emaillog through
    ''' the con overload of WriteEmailLog. Nothing here catches: an address MailAddress rejects, a
    ''' port CInt cannot convert, or a send failure all throw to the caller, and in those cases no
    ''' emaillog row is written.
    ''' </summary>
    Public Shared Sub SendCREmail(ByVal FromAdd As String, ByVal ToAdd As String, ByVal ESubject As String, ByVal EText As String, ByRef con As SqlClient.SqlConnection, ByVal UserID As String, ByVal WriteEmailLog As Boolean, ByVal Attachments As Hashtable, ByVal CCAdd As String, ByVal BCCAdd As String, ByVal Format As EmailFormat)
        Dim Msg As New System.Net.Mail.MailMessage
        Msg.From = New System.Net.Mail.MailAddress(FromAdd)
        Msg.To.Add(New System.Net.Mail.MailAddress(ToAdd))
        ' CC and BCC take one address each and are skipped when blank or whitespace.
        If Len(Trim(CCAdd)) > 0 Then Msg.CC.Add(New System.Net.Mail.MailAddress(CCAdd))
        If Len(Trim(BCCAdd)) > 0 Then Msg.Bcc.Add(New System.Net.Mail.MailAddress(BCCAdd))
        Msg.Subject = ESubject
        ' The body is supplied only as an alternate view whose content type follows Format.
        Msg.AlternateViews.Add(System.Net.Mail.AlternateView.CreateAlternateViewFromString(EText, Nothing, If(Format = EmailFormat.Text, "text/plain", "text/html")))

        Dim SmtpMail As New System.Net.Mail.SmtpClient
        SmtpMail.Host = FindSetupField("smtpserver", "setup", con)
        SmtpMail.Port = CInt(FindSetupField("smtpport", "setup", con))
        ' SSL is on only when smtpssl equals Y after TU.
        SmtpMail.EnableSsl = TU(FindSetupField("smtpssl", "setup", con)) = "Y"
        Dim SmtpUser As String = FindSetupField("smtpuserid", "setup", con)
        ' Credentials are set only when smtpuserid is non-blank. Otherwise the client's default
        ' credential setting is left as it is.
        If Len(Trim(SmtpUser)) > 0 Then
            SmtpMail.UseDefaultCredentials = False
            SmtpMail.Credentials = New System.Net.NetworkCredential(SmtpUser, FindSetupField("smtppassword", "setup", con))
        End If
        SmtpMail.Send(Msg)
        If WriteEmailLog Then AllCRFunctions.WriteEmailLog(ESubject, EText, UserID, con, ToAdd)
    End Sub
    ''' <summary>
    ''' Opens its own connection from ConString. If the insert fails, the exception goes to errorlog
    ''' through WriteLog with the same ConString instead of reaching the caller.
    ''' </summary>
    Public Shared Sub WriteEmailLog(ByVal WhichSubject As String, ByVal WhichMessage As String, ByVal WhichUserID As String, ByVal ConString As String, ByVal SentTo As String)
        Dim con As New SqlClient.SqlConnection(ConString)
        Dim cmd As SqlClient.SqlCommand
        Try
            cmd = New SqlClient.SqlCommand("insert emaillog(emaildate,emailtime,userid,emailsubject,emailmessage,sentto) values('" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "','" & FQ(TU(WhichUserID)) & "','" & FQ(WhichSubject) & "','" & FQ(WhichMessage) & "','" & FQ(SentTo) & "')", con)
            con.Open()
            cmd.ExecuteNonQuery()
            con.Close()
        Catch x As Exception
            WriteLog(x, WhichUserID, ConString)
        Finally
            con.Close()
        End Try
        Exit Sub
    End Sub
    ''' <summary>
    ''' Inserts on the caller's open con, and any failure is dropped without a trace, so a missing
    ''' emaillog row raises no error.
    ''' </summary>
    Public Shared Sub WriteEmailLog(ByVal WhichSubject As String, ByVal WhichMessage As String, ByVal WhichUserID As String, ByRef con As System.Data.SqlClient.SqlConnection, ByVal SentTo As String)

        Dim cmd As SqlClient.SqlCommand
        Try
            cmd = New SqlClient.SqlCommand("insert emaillog(emaildate,emailtime,userid,emailsubject,emailmessage,sentto) values('" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "','" & FQ(TU(WhichUserID)) & "','" & FQ(WhichSubject) & "','" & FQ(WhichMessage) & "','" & FQ(SentTo) & "')", con)
            cmd.ExecuteNonQuery()
        Catch x As Exception

        End Try
        Exit Sub
    End Sub
#End Region

#Region "Write File"
    Public Shared Sub WriteFile(ByVal xPath As String, ByVal xText As String)
        ' File.CreateText creates the file or overwrites an existing one, and WriteLine adds a
        ' line break after xText.
        Dim sr As StreamWriter = File.CreateText(xPath)
        sr.WriteLine(xText)
        sr.Close()
        sr = Nothing
    End Sub
#End Region

End Class
