' Builds the subject line for an applicant-routing email and provides smaller helpers: reading a
' requisition approval's additional info, adding semicolon-separated recipients to a MailMessage,
' and rendering an applicant's requisition question answers as an HTML table. The subject builder
' needs two open connections. It keeps a data reader open on the first while every nested lookup
' (FD, FindApplicantName) goes through the second, because a SqlConnection with an open reader
' cannot run another command. Every reader is read for its first row only, except the question
' list, which reads all rows.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.Security.Membership
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports Telerik.Web.UI
Imports System.Data.SqlClient.SqlConnection
Imports System.IO.MemoryStream
Imports TSHAK.Components

Partial Public Class AllCRFunctions

    ''' <summary>
    ''' Fills the routing subject template with values from the routing row identified by Seq. It
    ''' returns an empty string when no routing row matches. It returns a default "Applicant Routing
    ''' - name" subject when the template is blank. Both connections must already be open, since
    ''' neither is opened here.
    ''' </summary>
    Public Shared Function RoutingEmailSubjectCon(ByVal Seq As String, ByVal Applnum As String, ByVal AppName As String, ByVal Req As String, ByVal UserName As String, ByRef con As SqlConnection, ByRef con2 As SqlConnection, ByVal RouteTo As String, ByVal ResponseEmail As String, ByVal RouteNote As String) As String

        Dim sReturn As String = ""
        Dim Subject As String

        Dim rst As SqlDataReader, cmdCustom As SqlCommand

        ' The template is read on con before the reader opens, because con is busy until the
        ' reader closes.
        Subject = FindSetupField("emailroutingsubject", "setupsystem", con, "")

        ' The two queries differ only in the ReqStatusDescr subquery. That subquery needs @Applnum
        ' and @Req, so those parameters are added only when a requisition code is supplied.
        If Len(Trim(Req)) > 0 Then
            cmdCustom = New SqlCommand("select r.seq,r.applnum,r.routedate,r.code,r.routeto,r.returndate,r.routedby,r.comments,a.lastname,a.firstname,a.nickname,a.homestreet1,a.homestreet2,a.homecity,a.homestate,a.homezip,a.homephone,a.email,a.workemail,a.primaryemail,a.applicationdate,a.resume,a.coverletter,a.resumefile,a.resumefiletype,(select top 1 ctt.descr from appreq ar inner join codetables ctt on ar.status=ctt.code and ctt.wtable='ST' where ar.applnum=@Applnum and rtrim(upper(ar.reqcode))=@Req) as ReqStatusDescr,req.descr,req.supervisor,req.recruiter,req.employeereplacing,req.jobdesc,req.jobdescpublic,req.ksa,req.otherdesc,req.misc1,req.misc2,req.misc3,req.misc4,req.misc5,req.misc6,req.misc7,req.misc8,req.misc9,req.misc10,req.misc11,req.misc12,req.misc13,req.misc14,req.misc15,req.misc16,req.misc17,req.misc18,req.misc19,req.misc20,l1.username as RecruiterName,l2.username as SupervisorName,l3.username as RoutedToName,l4.username as RoutedByName,ct1.descr as Org1Descr,ct2.descr as Org2Descr,ct3.descr as Org3Descr,ct4.descr as Org4Descr,ct5.descr as Org5Descr,ct6.descr as WODescr,ct7.descr as OStatusDescr from routing r inner join applicant a on r.applnum=a.applnum left outer join requisition req on r.code=req.code left outer join login l1 on req.recruiter=l1.userid left outer join login l2 on req.supervisor=l2.userid left outer join login l3 on r.routeto=l3.userid left outer join login l4 on r.routedby=l4.userid left outer join codetables ct1 on req.olevel1=ct1.code and ct1.wtable='O1' left outer join codetables ct2 on req.olevel2=ct2.code and ct2.wtable='O2' left outer join codetables ct3 on req.olevel3=ct3.code and ct3.wtable='O3' left outer join codetables ct4 on req.olevel4=ct4.code and ct4.wtable='O4' left outer join codetables ct5 on req.olevel5=ct5.code and ct5.wtable='O5' left outer join codetables ct6 on req.whyopen=ct6.code and ct6.wtable='WO' left outer join codetables ct7 on a.status=ct7.code and ct7.wtable='ST' where r.seq=@Seq", con)
            cmdCustom.Parameters.AddWithValue("@Applnum", Applnum)
            cmdCustom.Parameters.AddWithValue("@Req", TU(Req))
        Else
            cmdCustom = New SqlCommand("select r.seq,r.applnum,r.routedate,r.code,r.routeto,r.returndate,r.routedby,r.comments,a.lastname,a.firstname,a.nickname,a.homestreet1,a.homestreet2,a.homecity,a.homestate,a.homezip,a.homephone,a.email,a.workemail,a.primaryemail,a.applicationdate,a.resume,a.coverletter,a.resumefile,a.resumefiletype,req.descr,req.supervisor,req.recruiter,req.employeereplacing,req.jobdesc,req.jobdescpublic,req.ksa,req.otherdesc,req.misc1,req.misc2,req.misc3,req.misc4,req.misc5,req.misc6,req.misc7,req.misc8,req.misc9,req.misc10,req.misc11,req.misc12,req.misc13,req.misc14,req.misc15,req.misc16,req.misc17,req.misc18,req.misc19,req.misc20,l1.username as RecruiterName,l2.username as SupervisorName,l3.username as RoutedToName,l4.username as RoutedByName,ct1.descr as Org1Descr,ct2.descr as Org2Descr,ct3.descr as Org3Descr,ct4.descr as Org4Descr,ct5.descr as Org5Descr,ct6.descr as WODescr,ct7.descr as OStatusDescr from routing r inner join applicant a on r.applnum=a.applnum left outer join requisition req on r.code=req.code left outer join login l1 on req.recruiter=l1.userid left outer join login l2 on req.supervisor=l2.userid left outer join login l3 on r.routeto=l3.userid left outer join login l4 on r.routedby=l4.userid left outer join codetables ct1 on req.olevel1=ct1.code and ct1.wtable='O1' left outer join codetables ct2 on req.olevel2=ct2.code and ct2.wtable='O2' left outer join codetables ct3 on req.olevel3=ct3.code and ct3.wtable='O3' left outer join codetables ct4 on req.olevel4=ct4.code and ct4.wtable='O4' left outer join codetables ct5 on req.olevel5=ct5.code and ct5.wtable='O5' left outer join codetables ct6 on req.whyopen=ct6.code and ct6.wtable='WO' left outer join codetables ct7 on a.status=ct7.code and ct7.wtable='ST' where r.seq=@Seq", con)
        End If
        ' @Seq is needed by both query variants, so it is added after the branch.
        cmdCustom.Parameters.AddWithValue("@Seq", Seq)

        ' From here until rst.Close, con is occupied by this reader, so every further lookup below
        ' uses con2.
        rst = cmdCustom.ExecuteReader

        ' Only the first matching row is used. With no row, sReturn stays empty and neither the
        ' template nor the default subject is produced.
        If rst.HasRows Then
            rst.Read()

            ' A blank template skips all token replacement and falls through to the default
            ' subject.
            If Len(Trim(Subject)) > 0 Then
                ' {Applnum} comes from the Applnum argument, not from the routing row.
                Subject = Replace(Subject, "{Applnum}", TU(Applnum))
                Subject = Replace(Subject, "{LastName}", Trim(FN(rst, "lastname")))
                Subject = Replace(Subject, "{FirstName}", Trim(FN(rst, "firstname")))
                Subject = Replace(Subject, "{NickName}", Trim(FN(rst, "nickname")))
                ' With lastname "Smith" and firstname "Ann", {LastFirst} becomes "Smith, Ann" and
                ' {FirstLast} becomes "Ann Smith".
                Subject = Replace(Subject, "{LastFirst}", Trim(FN(rst, "lastname")) & ", " & Trim(FN(rst, "firstname")))
                Subject = Replace(Subject, "{FirstLast}", Trim(FN(rst, "firstname")) & " " & Trim(FN(rst, "lastname")))
                ' The parts are trimmed separately and joined with a space. A blank homestreet2
                ' therefore leaves a trailing space, e.g. "12 Main St ".
                Subject = Replace(Subject, "{Address}", Trim(FN(rst, "homestreet1")) & " " & Trim(FN(rst, "homestreet2")))
                Subject = Replace(Subject, "{CityStZip}", Trim(FN(rst, "homecity")) & ", " & Trim(FN(rst, "homestate")) & " " & Trim(FN(rst, "homezip")))
                Subject = Replace(Subject, "{HPhone}", Trim(FN(rst, "homephone")))
                ' A primaryemail value of "W" selects the work address. Any other value, including
                ' blank, selects the email column.
                If TU(FN(rst, "primaryemail")) = "W" Then
                    Subject = Replace(Subject, "{Email}", Trim(FN(rst, "workemail")))
                Else
                    Subject = Replace(Subject, "{Email}", Trim(FN(rst, "email")))
                End If

                Subject = Replace(Subject, "{AppDate}", Trim(FN(rst, "applicationdate")))
                ' RoutedByName comes from a left join on login. When no login row matches, the
                ' display falls back to the raw routedby id.
                If Len(Trim(FN(rst, "routedbyname"))) > 0 Then
                    Subject = Replace(Subject, "{RouteFrom}", Trim(FN(rst, "routedbyname")))
                Else
                    Subject = Replace(Subject, "{RouteFrom}", Trim(FN(rst, "routedby")))
                End If

                ' "{RouteFrom}" is not a substring of "{RouteFromID}" because of the closing
                ' brace, so the two replacements do not interfere whichever runs first.
                Subject = Replace(Subject, "{RouteFromID}", Trim(FN(rst, "routedby")))

                ' Same fallback as the sender: the login username if found, otherwise the stored
                ' routeto id.
                If Len(Trim(FN(rst, "routedtoname"))) > 0 Then
                    Subject = Replace(Subject, "{RouteTo}", Trim(FN(rst, "routedtoname")))
                Else
                    Subject = Replace(Subject, "{RouteTo}", Trim(FN(rst, "routeto")))
                End If

                Subject = Replace(Subject, "{RouteToID}", Trim(FN(rst, "routeto")))

                Subject = Replace(Subject, "{RouteDate}", Trim(FN(rst, "routedate")))

                ' {RouteNote} is taken from the routing row's comments column.
                Subject = Replace(Subject, "{RouteNote}", Trim(FN(rst, "comments")))
                Subject = Replace(Subject, "{ReqCode}", TU(FN(rst, "code")))
                ' Unlike most tokens, the requisition description and organisation descriptions
                ' are inserted without Trim.
                Subject = Replace(Subject, "{ReqDescr}", FN(rst, "descr"))

                ' Supervisor and recruiter names come from login left joins. The ID tokens use the
                ' raw requisition columns passed through TU.
                Subject = Replace(Subject, "{Supervisor}", Trim(FN(rst, "supervisorname")))
                Subject = Replace(Subject, "{SupervisorID}", TU(FN(rst, "supervisor")))

                Subject = Replace(Subject, "{Recruiter}", Trim(FN(rst, "recruitername")))
                Subject = Replace(Subject, "{RecruiterID}", TU(FN(rst, "recruiter")))

                ' These descriptions come from the codetables joins keyed O1 to O5. When the
                ' routing code matches no requisition, the left joins leave them null.
                Subject = Replace(Subject, "{ReqOrg1}", FN(rst, "org1descr"))
                Subject = Replace(Subject, "{ReqOrg2}", FN(rst, "org2descr"))
                Subject = Replace(Subject, "{ReqOrg3}", FN(rst, "org3descr"))
                Subject = Replace(Subject, "{ReqOrg4}", FN(rst, "org4descr"))
                Subject = Replace(Subject, "{ReqOrg5}", FN(rst, "org5descr"))

                ' Each misc token is checked with InStr first, so FD and its query on con2 run
                ' only for tokens the template uses. The closing brace keeps "{RMisc1}" from
                ' matching inside "{RMisc10}". Field miscN is paired with key "RN", e.g. misc7
                ' with "R7".
                If InStr(Subject, "{RMisc1}") > 0 Then
                    Subject = Replace(Subject, "{RMisc1}", FD(FN(rst, "misc1"), "R1", con2))
                End If
                If InStr(Subject, "{RMisc2}") > 0 Then
                    Subject = Replace(Subject, "{RMisc2}", FD(FN(rst, "misc2"), "R2", con2))
                End If
                If InStr(Subject, "{RMisc3}") > 0 Then
                    Subject = Replace(Subject, "{RMisc3}", FD(FN(rst, "misc3"), "R3", con2))
                End If
                If InStr(Subject, "{RMisc4}") > 0 Then
                    Subject = Replace(Subject, "{RMisc4}", FD(FN(rst, "misc4"), "R4", con2))
                End If
                If InStr(Subject, "{RMisc5}") > 0 Then
                    Subject = Replace(Subject, "{RMisc5}", FD(FN(rst, "misc5"), "R5", con2))
                End If
                If InStr(Subject, "{RMisc6}") > 0 Then
                    Subject = Replace(Subject, "{RMisc6}", FD(FN(rst, "misc6"), "R6", con2))
                End If
                If InStr(Subject, "{RMisc7}") > 0 Then
                    Subject = Replace(Subject, "{RMisc7}", FD(FN(rst, "misc7"), "R7", con2))
                End If
                If InStr(Subject, "{RMisc8}") > 0 Then
                    Subject = Replace(Subject, "{RMisc8}", FD(FN(rst, "misc8"), "R8", con2))
                End If
                If InStr(Subject, "{RMisc9}") > 0 Then
                    Subject = Replace(Subject, "{RMisc9}", FD(FN(rst, "misc9"), "R9", con2))
                End If
                If InStr(Subject, "{RMisc10}") > 0 Then
                    Subject = Replace(Subject, "{RMisc10}", FD(FN(rst, "misc10"), "R10", con2))
                End If
                If InStr(Subject, "{RMisc11}") > 0 Then
                    Subject = Replace(Subject, "{RMisc11}", FD(FN(rst, "misc11"), "R11", con2))
                End If
                If InStr(Subject, "{RMisc12}") > 0 Then
                    Subject = Replace(Subject, "{RMisc12}", FD(FN(rst, "misc12"), "R12", con2))
                End If
                If InStr(Subject, "{RMisc13}") > 0 Then
                    Subject = Replace(Subject, "{RMisc13}", FD(FN(rst, "misc13"), "R13", con2))
                End If
                If InStr(Subject, "{RMisc14}") > 0 Then
                    Subject = Replace(Subject, "{RMisc14}", FD(FN(rst, "misc14"), "R14", con2))
                End If
                If InStr(Subject, "{RMisc15}") > 0 Then
                    Subject = Replace(Subject, "{RMisc15}", FD(FN(rst, "misc15"), "R15", con2))
                End If
                If InStr(Subject, "{RMisc16}") > 0 Then
                    Subject = Replace(Subject, "{RMisc16}", FD(FN(rst, "misc16"), "R16", con2))
                End If
                If InStr(Subject, "{RMisc17}") > 0 Then
                    Subject = Replace(Subject, "{RMisc17}", FD(FN(rst, "misc17"), "R17", con2))
                End If
                If InStr(Subject, "{RMisc18}") > 0 Then
                    Subject = Replace(Subject, "{RMisc18}", FD(FN(rst, "misc18"), "R18", con2))
                End If
                If InStr(Subject, "{RMisc19}") > 0 Then
                    Subject = Replace(Subject, "{RMisc19}", FD(FN(rst, "misc19"), "R19", con2))
                End If
                If InStr(Subject, "{RMisc20}") > 0 Then
                    Subject = Replace(Subject, "{RMisc20}", FD(FN(rst, "misc20"), "R20", con2))
                End If

                ' The date and time are the web server's local clock. The date is fixed to
                ' MM/dd/yyyy, and "T" uses the current culture's long time pattern.
                Subject = Replace(Subject, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                Subject = Replace(Subject, "{CurTime}", TimeOfDay.ToString("T"))

                ' Any token the template contains but that is not handled above stays in the
                ' subject literally.
                sReturn = Subject

            Else
                ' The name lookup uses con2, since con still has the reader open.
                sReturn = "Applicant Routing - " & FindApplicantName(Applnum, con2)

            End If
        End If

        ' Closing the reader releases con so the caller can use it again. The connections
        ' themselves stay open.
        rst.Close()

        Return sReturn


    End Function

    ''' <summary>
    ''' Opens its own connection from a connection string and returns the additionalinfo of the
    ''' first reqapproval row with this seq. It returns an empty string when the seq is blank or no
    ''' row matches.
    ''' </summary>
    Private Shared Function FindAdditionalInfo(ByVal WhichSeq As String, ByVal WhichConString As String) As String

        Dim sReturn As String = ""

        ' A blank seq returns immediately without opening any connection.
        If Len(Trim(WhichSeq)) > 0 Then

            Dim cmd As SqlCommand
            Dim con As SqlConnection
            Dim rst As SqlDataReader

            con = New SqlConnection(WhichConString)
            con.Open()

            cmd = New SqlCommand("select additionalinfo from reqapproval where seq=@Seq", con)
            cmd.Parameters.AddWithValue("@Seq", TU(WhichSeq))

            ' CommandBehavior.CloseConnection ties the connection's lifetime to the reader, so
            ' rst.Close below also closes the connection opened here.
            rst = cmd.ExecuteReader(CommandBehavior.CloseConnection)

            If rst.HasRows Then
                rst.Read()

                sReturn = FN(rst, "additionalinfo")
            End If

            rst.Close()
        End If


        Return sReturn

    End Function

    ''' <summary>
    ''' Same lookup as FindAdditionalInfo, but on a caller-supplied open connection. That connection
    ''' must have no other open reader.
    ''' </summary>
    Private Shared Function FindAdditionalInfoCon(ByVal WhichSeq As String, ByRef con As SqlConnection) As String

        Dim sReturn As String = ""

        If Len(Trim(WhichSeq)) > 0 Then

            Dim cmd As SqlCommand
            Dim rst As SqlDataReader


            ' The seq value goes into the SQL text through FBN rather than as a parameter.
            cmd = New SqlCommand("select additionalinfo from reqapproval where seq=" & FBN(WhichSeq), con)

            ' No CloseConnection behaviour here, so the caller's connection stays open after
            ' rst.Close.
            rst = cmd.ExecuteReader()

            If rst.HasRows Then
                rst.Read()

                sReturn = FN(rst, "additionalinfo")
            End If

            rst.Close()
        End If


        Return sReturn

    End Function

    ''' <summary>
    ''' Splits a semicolon-separated address list and adds each entry to Msg.To. Each entry must be
    ''' an address MailAddress can parse. An empty entry, such as one between two adjacent
    ''' semicolons, makes the MailAddress constructor throw.
    ''' </summary>
    Public Shared Sub AddToEmails(ByVal Msg As MailMessage, ByVal WhichEmail As String, ByVal ConString As String)

        Dim sEmail As String = WhichEmail
        Dim TempAddress As MailAddress

        ' A terminating semicolon is appended so the loop below handles the last or only address
        ' the same way as the others.
        If Len(Trim(sEmail)) > 0 AndAlso Right(Trim(sEmail), 1) <> ";" Then
            sEmail = sEmail & ";"
        End If

        If Len(Trim(sEmail)) > 0 Then

            If InStr(sEmail, ";") > 0 Then
                Do While InStr(sEmail, ";") > 0
                    TempAddress = New MailAddress(Left(sEmail, InStr(sEmail, ";") - 1))
                    Msg.To.Add(TempAddress)

                    ' The remainder is taken with a 10000-character length, which keeps everything
                    ' after the separator for any realistic list. It is trimmed so a space after a
                    ' semicolon does not start the next address.
                    sEmail = Trim(Mid(sEmail, InStr(sEmail, ";") + 1, 10000))

                Loop
            Else
                TempAddress = New MailAddress(sEmail)
                Msg.To.Add(TempAddress)
            End If

        End If

    End Sub

    'Return a concatenation of the requisition questions
    Public Shared Function ReqQList(ByVal WhichReq As String, ByVal WhichApplnum As String, ByRef con As SqlConnection) As String
        ' Builds an HTML table with one block per answered question for this applicant and
        ' requisition.
        Dim sReturn As String = ""

        Dim cmd As SqlCommand
        Dim rst As SqlDataReader
        Dim sSQL As String
        Dim sHTML As String

        ' A blank requisition or applicant number returns an empty string, not an empty table.
        If Len(Trim(WhichReq)) <= 0 Or Len(Trim(WhichApplnum)) <= 0 Then
            Return sReturn
        End If

        'start the html
        sHTML = "<table cellspacing=4>"

        ' Answers are tied to the applicant through the appreq row whose trimmed, uppercased
        ' reqcode matches. The left join to reqquestions does not remove any rows. There is no
        ' ORDER BY, so the question order is whatever the database returns.
        sSQL = "select rqg.question,arq.answer from appreqquestions arq inner join appreq ar on arq.appreqseq=ar.seq inner join reqquestionsgeneral rqg on arq.oseq=rqg.seq left outer join reqquestions rq on rq.qseq=rqg.seq and rq.code='" & FQ(TU(WhichReq)) & "' where rtrim(upper(ar.reqcode))='" & FQ(TU(WhichReq)) & "' and ar.applnum=" & FBN(WhichApplnum)

        'execute the sql
        cmd = New SqlCommand(sSQL, con)

        ' With no matching answers, the result is just "<table cellspacing=4></table>".
        rst = cmd.ExecuteReader

        'Enumerate through the returned dataset            
        If rst.HasRows Then
            Do While rst.Read
                ' Each question produces three rows: the question in bold, the answer, and a blank
                ' spacer. The question text is inserted as stored, while the answer is
                ' HTML-encoded.
                sHTML = sHTML & "<TR><TD><B>" & FN(rst, "question") & "</B></TD></TR>"
                sHTML = sHTML & "<TR><TD>" & HttpUtility.HtmlEncode(FN(rst, "answer")) & "</TD></TR>"
                sHTML = sHTML & "<TR><TD>&nbsp;</TD></TR>"
            Loop
        End If

        ' Closing the reader frees the caller's connection, which stays open.
        rst.Close()

        sHTML = sHTML & "</table>"

        sReturn = sHTML

        Return sReturn

    End Function


End Class
