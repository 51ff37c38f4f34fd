Imports System.Data.SqlClient
Imports System.Web
Imports TSHAK.Components

Partial Public Class AllCRFunctions

    ''' <summary>
    ''' Builds the HTML body of the email sent when an applicant is routed to a user, for the
    ''' routing row Seq. When the setupsystem field emailrouting holds a template, each {Token} in
    ''' it is replaced with applicant, requisition, routing, link and note data. Otherwise a
    ''' built-in layout is used, with the routing message, optional response links and the resume.
    ''' It returns "" when Seq is blank or no routing row matches. A non-blank Req adds the
    ''' applicant's status on that requisition. UseGeneric switches links from encrypted adata
    ''' parameters to plain query parameters.
    ''' </summary>
    Public Shared Function RoutingEmail(ByVal Seq As String, ByVal Applnum As String, ByVal AppName As String, _
                                        ByVal Req As String, ByVal UserName As String, ByVal ConString As String, _
                                        ByVal RouteTo As String, ByVal ResponseEmail As String, ByVal RouteNote As String, _
                                        ByVal RequestResponse As String, ByVal UseGeneric As Boolean) As String
        Dim Bemail As String
        Dim ClientLink As String
        Dim Dbase As String
        Dim Statements As String = ""
        Dim AppRecordsCom As SqlCommand
        ' Three connections are needed because the routing reader keeps AppRecordsCon busy.
        ' LookupCon runs lookups, and AppNoteCon reads notes inside loops over LookupCon readers.
        ' All three are closed on every return path.
        Dim AppRecordsCon As New SqlConnection(ConString)
        Dim LookupCon As New SqlConnection(ConString)
        Dim AppNoteCon As New SqlConnection(ConString)

        AppRecordsCon.Open()
        LookupCon.Open()
        AppNoteCon.Open()

        ClientLink = FindSetupField("crlink", "setup", AppRecordsCon, "")
        ' A trailing slash is ensured so page names can be appended directly.
        If Right(Trim(ClientLink), 1) <> "/" Then
            ClientLink = ClientLink + "/"
        End If

        Dbase = FindDBase(ConString)

        Bemail = FindSetupField("emailrouting", "setupsystem", AppRecordsCon, "")

        ' With no routing seq there is nothing to look up, so the connections are closed and an
        ' empty body is returned.
        If Len(Trim(Seq)) <= 0 Then
            RoutingEmail = ""

            AppRecordsCon.Close()
            LookupCon.Close()
            AppNoteCon.Close()
        Else
            Dim StatQuery As String

            ' Builds the n1 filter for the response status list from the RouteTo user's role
            ' flags. The list starts with -1 so it is never empty and each role can add its values
            ' after a comma. Every value a role adds has that role's binary bit set: recruiter 1,
            ' hiring manager 2, evaluator 4. Example: a recruiter who is also an evaluator gets
            ' "(-1,1,3,5,7,4,5,6,7)", where the repeated values do no harm.
            StatQuery = " and n1 in (-1"
            If FUFCon("recruiter", RouteTo, AppRecordsCon) = "Y" Then
                StatQuery = StatQuery & ",1,3,5,7"
            End If
            If FUFCon("hiringmanager", RouteTo, AppRecordsCon) = "Y" Then
                StatQuery = StatQuery & ",2,3,6,7"
            End If
            If FUFCon("evaluator", RouteTo, AppRecordsCon) = "Y" Then
                StatQuery = StatQuery & ",4,5,6,7"
            End If
            StatQuery = StatQuery & ") "

            Dim StatCom As New SqlCommand("select code,descr from codetables where wtable='ST' " & StatQuery & " order by descr", AppRecordsCon)
            Dim MyDataAdapter As New SqlDataAdapter
            Dim ds As New DataSet
            MyDataAdapter.SelectCommand = StatCom
            ' The statuses are loaded into a DataSet before myReader opens on the same connection,
            ' so the response links can be built later while that reader is still open.
            MyDataAdapter.Fill(ds, "Status")

            ' The two queries differ only in ReqStatusDescr, the applicant's status on the given
            ' requisition, which needs the extra @applnum and @reqcode parameters. The routing row
            ' is found by seq either way.
            If Len(Trim(Req)) > 0 Then
                AppRecordsCom = New SqlCommand("select r.seq,r.applnum,r.routedate,r.code,r.routeto,r.returndate,r.routedby,r.comments," & _
                  "a.lastname,a.firstname,a.nickname,a.homestreet1,a.homestreet2,a.homecity,a.homestate,a.homezip,a.homephone," & _
                  "a.email,a.workemail,a.primaryemail,a.applicationdate,a.resume,a.coverletter,a.resumefile,a.resumefiletype," & _
                  "(select top 1 ctt.descr from appreq ar inner join codetables ctt on ar.status=ctt.code and ctt.wtable='ST' where ar.applnum=@applnum and rtrim(upper(ar.reqcode))=@reqcode) as ReqStatusDescr," & _
                  "req.descr,req.supervisor,req.recruiter,req.employeereplacing,req.jobdesc,req.jobdescpublic,req.ksa,req.otherdesc," & _
                  "req.misc1,req.misc2,req.misc3,req.misc4,req.misc5,req.misc6,req.misc7,req.misc8,req.misc9,req.misc10," & _
                  "req.misc11,req.misc12,req.misc13,req.misc14,req.misc15,req.misc16,req.misc17,req.misc18,req.misc19,req.misc20," & _
                  "l1.username as RecruiterName,l2.username as SupervisorName,l3.username as RoutedToName,l4.username as RoutedByName," & _
                  "ct1.descr as Org1Descr,ct2.descr as Org2Descr,ct3.descr as Org3Descr,ct4.descr as Org4Descr,ct5.descr as Org5Descr,ct6.descr as WODescr,ct7.descr as OStatusDescr" & _
                  " from routing r inner join applicant a on r.applnum=a.applnum" & _
                  " left outer join requisition req on r.code=req.code left outer join login l1 on req.recruiter=l1.userid" & _
                  " left outer join login l2 on req.supervisor=l2.userid left outer join login l3 on r.routeto=l3.userid" & _
                  " left outer join login l4 on r.routedby=l4.userid left outer join codetables ct1 on req.olevel1=ct1.code and ct1.wtable='O1'" & _
                  " left outer join codetables ct2 on req.olevel2=ct2.code and ct2.wtable='O2' left outer join codetables ct3 on req.olevel3=ct3.code and ct3.wtable='O3'" & _
                  " left outer join codetables ct4 on req.olevel4=ct4.code and ct4.wtable='O4' left outer join codetables ct5 on req.olevel5=ct5.code and ct5.wtable='O5'" & _
                  " left outer join codetables ct6 on req.whyopen=ct6.code and ct6.wtable='WO'" & _
                  " left outer join codetables ct7 on a.status=ct7.code and ct7.wtable='ST'" & _
                  " where r.seq=@seq", AppRecordsCon)
                AppRecordsCom.Parameters.AddWithValue("@applnum", Applnum)
                AppRecordsCom.Parameters.AddWithValue("@reqcode", TU(Req))
            Else
                AppRecordsCom = New SqlCommand("select r.seq,r.applnum,r.routedate,r.code,r.routeto,r.returndate,r.routedby,r.comments," & _
                  "a.lastname,a.firstname,a.nickname,a.homestreet1,a.homestreet2,a.homecity,a.homestate,a.homezip,a.homephone," & _
                  "a.email,a.workemail,a.primaryemail,a.applicationdate,a.resume,a.coverletter,a.resumefile,a.resumefiletype," & _
                  "req.descr,req.supervisor,req.recruiter,req.employeereplacing,req.jobdesc,req.jobdescpublic,req.ksa,req.otherdesc," & _
                  "req.misc1,req.misc2,req.misc3,req.misc4,req.misc5,req.misc6,req.misc7,req.misc8,req.misc9,req.misc10," & _
                  "req.misc11,req.misc12,req.misc13,req.misc14,req.misc15,req.misc16,req.misc17,req.misc18,req.misc19,req.misc20," & _
                  "l1.username as RecruiterName,l2.username as SupervisorName,l3.username as RoutedToName,l4.username as RoutedByName," & _
                  "ct1.descr as Org1Descr,ct2.descr as Org2Descr,ct3.descr as Org3Descr,ct4.descr as Org4Descr,ct5.descr as Org5Descr,ct6.descr as WODescr,ct7.descr as OStatusDescr" & _
                  " from routing r inner join applicant a on r.applnum=a.applnum" & _
                  " left outer join requisition req on r.code=req.code left outer join login l1 on req.recruiter=l1.userid" & _
                  " left outer join login l2 on req.supervisor=l2.userid left outer join login l3 on r.routeto=l3.userid" & _
                  " left outer join login l4 on r.routedby=l4.userid left outer join codetables ct1 on req.olevel1=ct1.code and ct1.wtable='O1'" & _
                  " left outer join codetables ct2 on req.olevel2=ct2.code and ct2.wtable='O2' left outer join codetables ct3 on req.olevel3=ct3.code and ct3.wtable='O3'" & _
                  " left outer join codetables ct4 on req.olevel4=ct4.code and ct4.wtable='O4' left outer join codetables ct5 on req.olevel5=ct5.code and ct5.wtable='O5'" & _
                  " left outer join codetables ct6 on req.whyopen=ct6.code and ct6.wtable='WO'" & _
                  " left outer join codetables ct7 on a.status=ct7.code and ct7.wtable='ST'" & _
                  " where r.seq=@seq", AppRecordsCon)
            End If
            ' @seq is added after the branch because both queries use it.
            AppRecordsCom.Parameters.AddWithValue("@seq", Seq)

            Dim myReader As SqlDataReader

            myReader = AppRecordsCom.ExecuteReader()

            If myReader.HasRows Then
                ' Only the first matching routing row is used.
                myReader.Read()

                If Len(Trim(Bemail)) > 0 Then
                    ' Template line breaks become <BR> before any token is filled, so this step
                    ' never touches substituted values. Fields that need it convert their own line
                    ' breaks.
                    Bemail = "<HTML><BODY>" & Bemail & "</BODY></HTML>"
                    ' FindHT and FindHT2 carry the same applicant, user and database values. The
                    ' first feeds the resume-file link and the second the print-application link.
                    Dim FindHT As New SecureQueryString
                    FindHT("applnum") = HttpUtility.UrlEncode(TU(Applnum))
                    FindHT("userid") = HttpUtility.UrlEncode(TU(RouteTo))
                    FindHT("dbase") = HttpUtility.UrlEncode(Dbase)

                    Dim FindHT2 As New SecureQueryString
                    FindHT2("applnum") = HttpUtility.UrlEncode(TU(Applnum))
                    FindHT2("userid") = HttpUtility.UrlEncode(TU(RouteTo))
                    FindHT2("dbase") = HttpUtility.UrlEncode(Dbase)

                    Bemail = Replace(Bemail, vbCrLf, "<BR>")

                    Bemail = Replace(Bemail, "{Applnum}", TU(Applnum))
                    ' Applicant fields are HTML-encoded before insertion. Requisition text fields
                    ' further down are inserted as stored, with only their line breaks converted.
                    Bemail = Replace(Bemail, "{LastName}", HttpUtility.HtmlEncode(Trim(FN(myReader, "lastname"))))
                    Bemail = Replace(Bemail, "{FirstName}", HttpUtility.HtmlEncode(Trim(FN(myReader, "firstname"))))
                    Bemail = Replace(Bemail, "{NickName}", HttpUtility.HtmlEncode(Trim(FN(myReader, "nickname"))))
                    Bemail = Replace(Bemail, "{LastFirst}", HttpUtility.HtmlEncode(Trim(FN(myReader, "lastname")) + ", " + Trim(FN(myReader, "firstname"))))
                    Bemail = Replace(Bemail, "{FirstLast}", HttpUtility.HtmlEncode(Trim(FN(myReader, "firstname")) + " " + Trim(FN(myReader, "lastname"))))

                    Bemail = Replace(Bemail, "{Address}", HttpUtility.HtmlEncode(Trim(FN(myReader, "homestreet1")) + " " + _
                             Trim(FN(myReader, "homestreet2"))))
                    Bemail = Replace(Bemail, "{CityStZip}", HttpUtility.HtmlEncode(Trim(FN(myReader, "homecity")) + ", " + _
                             Trim(FN(myReader, "homestate")) + " " + Trim(FN(myReader, "homezip"))))
                    Bemail = Replace(Bemail, "{HPhone}", HttpUtility.HtmlEncode(Trim(FN(myReader, "homephone"))))
                    ' The primaryemail flag "W" picks the work address; any other value uses the
                    ' home email.
                    If TU(FN(myReader, "primaryemail")) = "W" Then
                        Bemail = Replace(Bemail, "{Email}", HttpUtility.HtmlEncode(Trim(FN(myReader, "workemail"))))
                    Else
                        Bemail = Replace(Bemail, "{Email}", HttpUtility.HtmlEncode(Trim(FN(myReader, "email"))))
                    End If
                    Bemail = Replace(Bemail, "{Resume}", Replace(HttpUtility.HtmlEncode(Trim(FN(myReader, "resume"))), vbCrLf, "<BR>"))

                    ' The formatted-resume link appears only when a resume file type is stored;
                    ' otherwise the token is removed.
                    If Len(TU(FN(myReader, "resumefiletype"))) > 0 Then
                        '80443
                        If UseGeneric Then
                            Bemail = Replace(Bemail, "{ResumeFile}", "<a href=""" & ClientLink & "AppResumeFileRemote.aspx?dbase=" & HttpUtility.UrlEncode(Dbase) & "&applnum=" & Applnum & "&userid=" & TU(RouteTo) & """>Click here to view this applicant's formatted resume</A>")
                        Else
                            Bemail = Replace(Bemail, "{ResumeFile}", "<a href=""" & ClientLink & "AppResumeFileRemote.aspx?adata=" & FindHT.ToString & """>Click here to view this applicant's formatted resume</A>")
                        End If
                    Else
                        Bemail = Replace(Bemail, "{ResumeFile}", "")
                    End If

                    ' The print-application link is left out when the RouteTo user's printapp
                    ' security is "N".
                    If FindSecurity("printapp", RouteTo, LookupCon) = "N" Then
                        Bemail = Replace(Bemail, "{Application}", "")
                    Else
                        Bemail = Replace(Bemail, "{Application}", "<a href=""" & ClientLink & "AppPrint.aspx?adata=" & FindHT2.ToString & """ target=""_blank"">Print Application</A>")
                    End If

                    Bemail = Replace(Bemail, "{ScoreReport}", "<a href=""" & ClientLink & "ScoreReport.aspx?&dbase=" & HttpUtility.UrlEncode(Dbase) & "&applnum=" & TU(Applnum) & """ target=""_blank"">Print Score Report</A>")
                    Bemail = Replace(Bemail, "{CoverLetter}", Replace(HttpUtility.HtmlEncode(Trim(FN(myReader, "coverletter"))), vbCrLf, "<BR>"))
                    Bemail = Replace(Bemail, "{AppDate}", Trim(FN(myReader, "applicationdate")))
                    Bemail = Replace(Bemail, "{Status}", Trim(FN(myReader, "OStatusDescr")))

                    ' ReqStatusDescr exists only in the query used when Req is given, so the token
                    ' is blanked otherwise.
                    If Len(Trim(Req)) > 0 Then
                        Bemail = Replace(Bemail, "{ReqStatus}", Trim(FN(myReader, "ReqStatusDescr")))
                    Else
                        Bemail = Replace(Bemail, "{ReqStatus}", "")
                    End If

                    ' The routed-by and routed-to names fall back to the raw user ids when no
                    ' login row joined.
                    If Len(Trim(FN(myReader, "routedbyname"))) > 0 Then
                        Bemail = Replace(Bemail, "{RouteFrom}", Trim(FN(myReader, "routedbyname")))
                    Else
                        Bemail = Replace(Bemail, "{RouteFrom}", Trim(FN(myReader, "routedby")))
                    End If
                    Bemail = Replace(Bemail, "{RouteFromID}", Trim(FN(myReader, "routedby")))

                    If Len(Trim(FN(myReader, "routedtoname"))) > 0 Then
                        Bemail = Replace(Bemail, "{RouteTo}", Trim(FN(myReader, "routedtoname")))
                    Else
                        Bemail = Replace(Bemail, "{RouteTo}", Trim(FN(myReader, "routeto")))
                    End If
                    Bemail = Replace(Bemail, "{RouteToID}", Trim(FN(myReader, "routeto")))

                    Bemail = Replace(Bemail, "{RouteDate}", Trim(FN(myReader, "routedate")))
                    ' On this path the route note comes from the comments column of the routing
                    ' row, wrapped in red.
                    Bemail = Replace(Bemail, "{RouteNote}", "<font color=red>" + Replace(HttpUtility.HtmlEncode(Trim(FN(myReader, "comments"))), vbCrLf, "<BR>") + "</font>")

                    ' Requisition columns come from a left join, so they are null in the row when
                    ' the routing code matches no requisition.
                    Bemail = Replace(Bemail, "{ReqCode}", TU(FN(myReader, "code")))
                    Bemail = Replace(Bemail, "{ReqDescr}", FN(myReader, "descr"))
                    Bemail = Replace(Bemail, "{Supervisor}", Trim(FN(myReader, "supervisorname")))
                    Bemail = Replace(Bemail, "{SupervisorID}", TU(FN(myReader, "supervisor")))
                    Bemail = Replace(Bemail, "{Recruiter}", Trim(FN(myReader, "recruitername")))
                    Bemail = Replace(Bemail, "{RecruiterID}", TU(FN(myReader, "recruiter")))

                    ' ReqQList builds the requisition question block for this applicant on
                    ' LookupCon, which is free while myReader holds AppRecordsCon.
                    Bemail = Replace(Bemail, "{ReqQ}", ReqQList(TU(FN(myReader, "code")), TU(Applnum), LookupCon))

                    Bemail = Replace(Bemail, "{ReqJD}", Replace(FN(myReader, "jobdesc"), vbCrLf, "<BR>"))
                    Bemail = Replace(Bemail, "{ReqJDPublic}", Replace(FN(myReader, "jobdescpublic"), vbCrLf, "<BR>"))
                    Bemail = Replace(Bemail, "{ReqKSA}", Replace(FN(myReader, "ksa"), vbCrLf, "<BR>"))
                    Bemail = Replace(Bemail, "{ReqOtherJD}", Replace(FN(myReader, "otherdesc"), vbCrLf, "<BR>"))
                    Bemail = Replace(Bemail, "{WhyOpen}", FN(myReader, "wodescr"))
                    Bemail = Replace(Bemail, "{EmployeeReplacing}", FN(myReader, "employeereplacing"))
                    Bemail = Replace(Bemail, "{ReqOrg1}", FN(myReader, "org1descr"))
                    Bemail = Replace(Bemail, "{ReqOrg2}", FN(myReader, "org2descr"))
                    Bemail = Replace(Bemail, "{ReqOrg3}", FN(myReader, "org3descr"))
                    Bemail = Replace(Bemail, "{ReqOrg4}", FN(myReader, "org4descr"))
                    Bemail = Replace(Bemail, "{ReqOrg5}", FN(myReader, "org5descr"))

                    ' Each requisition misc value is turned into its description by FD against
                    ' code tables R1 to R20.
                    Bemail = Replace(Bemail, "{RMisc1}", FD(FN(myReader, "misc1"), "R1", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc2}", FD(FN(myReader, "misc2"), "R2", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc3}", FD(FN(myReader, "misc3"), "R3", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc4}", FD(FN(myReader, "misc4"), "R4", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc5}", FD(FN(myReader, "misc5"), "R5", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc6}", FD(FN(myReader, "misc6"), "R6", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc7}", FD(FN(myReader, "misc7"), "R7", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc8}", FD(FN(myReader, "misc8"), "R8", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc9}", FD(FN(myReader, "misc9"), "R9", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc10}", FD(FN(myReader, "misc10"), "R10", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc11}", FD(FN(myReader, "misc11"), "R11", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc12}", FD(FN(myReader, "misc12"), "R12", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc13}", FD(FN(myReader, "misc13"), "R13", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc14}", FD(FN(myReader, "misc14"), "R14", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc15}", FD(FN(myReader, "misc15"), "R15", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc16}", FD(FN(myReader, "misc16"), "R16", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc17}", FD(FN(myReader, "misc17"), "R17", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc18}", FD(FN(myReader, "misc18"), "R18", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc19}", FD(FN(myReader, "misc19"), "R19", LookupCon))
                    Bemail = Replace(Bemail, "{RMisc20}", FD(FN(myReader, "misc20"), "R20", LookupCon))

                    ' A page name set in reqprintpage replaces the default ReqPrint.aspx as the
                    ' print-requisition target. Both targets get the same encrypted req, userid
                    ' and database values.
                    Dim ReqPageName As String

                    '80452 allow different default view page for print requisition
                    ReqPageName = FindSetupField("reqprintpage", "setupsystem", ConString, "")

                    Dim ht As New SecureQueryString
                    ht("req") = HttpUtility.UrlEncode(TU(FN(myReader, "code")))
                    ht("userid") = HttpUtility.UrlEncode(TU(RouteTo))
                    ht("dbase") = HttpUtility.UrlEncode(FindDBase(ConString))
                    If Len(Trim(ReqPageName)) > 0 Then
                        Bemail = Replace(Bemail, "{PrintReq}", "<a href=""" & ClientLink & ReqPageName & "?adata=" & ht.ToString & """ target=""_blank"">Print Requisition</A>")
                    Else
                        Bemail = Replace(Bemail, "{PrintReq}", "<a href=""" & ClientLink & "ReqPrint.aspx?adata=" & ht.ToString & """ target=""_blank"">Print Requisition</A>")
                    End If

                    ' Date and time tokens take the server's current clock.
                    Bemail = Replace(Bemail, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                    Bemail = Replace(Bemail, "{CurTime}", TimeOfDay.ToString("T"))
                    Bemail = Replace(Bemail, "{CRLink}", "<A href=""" & ClientLink & """>" & ClientLink & "</A>")

                    ' When a response is requested and the template has {StatusList}, one link is
                    ' built per allowed status. When no response is requested the token is
                    ' removed; when one is requested but the token is absent, nothing is added.
                    If TU(RequestResponse) = "Y" Then
                        If InStr(Bemail, "{StatusList}") > 0 Then
                            Dim StatusList As String
                            Dim HT3 As SecureQueryString

                            StatusList = ""

                            ' Column 0 of each status row is the code sent back with the response,
                            ' and column 1 is the description shown as link text. A fresh
                            ' SecureQueryString is built for each row.
                            For Each Status As DataRow In ds.Tables("Status").Rows
                                HT3 = New SecureQueryString
                                HT3("req") = HttpUtility.UrlEncode(TU(Req))
                                HT3("seq") = HttpUtility.UrlEncode(TU(Seq))
                                HT3("applnum") = HttpUtility.UrlEncode(TU(Applnum))
                                HT3("routeto") = HttpUtility.UrlEncode(TU(RouteTo))
                                HT3("responseemail") = ResponseEmail
                                HT3("status") = HttpUtility.UrlEncode(Status(0))
                                HT3("dbase") = HttpUtility.UrlEncode(Dbase)

                                If UseGeneric Then
                                    StatusList = StatusList + "<a href=""" + ClientLink + "AckRoutingFromEmail15.aspx?dbase=" + HttpUtility.UrlEncode(Dbase) + "&req=" + HttpUtility.UrlEncode(TU(Req)) + "&seq=" + Seq + "&applnum=" + Applnum + "&routeto=" + HttpUtility.UrlEncode(TU(RouteTo)) + "&responseemail=" + ResponseEmail + "&status=" + HttpUtility.UrlEncode(Status(0)) + """ TARGET=CREmail>" + Status(1) + "</A><BR>"
                                Else
                                    StatusList = StatusList + "<a href=""" + ClientLink + "AckRoutingFromEmail15.aspx?adata=" + HT3.ToString + """ TARGET=CREmail>" + Status(1) + "</A><BR>"
                                End If
                            Next

                            Bemail = Replace(Bemail, "{StatusList}", StatusList)
                        End If
                    Else
                        Bemail = Replace(Bemail, "{StatusList}", "")
                    End If

                    ' Each NT code type fills the matching {App Note:CODE} token with all of the
                    ' applicant's notes of that type. NoteReader holds LookupCon, so the notes
                    ' themselves are read on AppNoteCon.
                    Dim Notes As New SqlCommand("select code,descr from codetables where wtable='NT'", LookupCon)
                    Dim NoteReader As SqlDataReader
                    Dim NotesCom As SqlCommand
                    Dim NotesRead As SqlDataReader
                    Dim NoteString As String
                    Dim FoundFirst As Boolean

                    NoteReader = Notes.ExecuteReader()
                    If NoteReader.HasRows Then
                        While NoteReader.Read()
                            NotesCom = New SqlCommand("select note from appnote where applnum=" & FBN(Applnum) & " and rtrim(upper(notetype))=@notetype", AppNoteCon)
                            NotesCom.Parameters.AddWithValue("@notetype", TU(FN(NoteReader, "code")))
                            NotesRead = NotesCom.ExecuteReader()
                            If NotesRead.HasRows Then
                                NoteString = ""
                                FoundFirst = False
                                ' Notes are joined with a blank line between them. Example: notes
                                ' "A" and "B" become "A<BR><BR>B". A type with no notes blanks its
                                ' token.
                                While NotesRead.Read()
                                    If FoundFirst = False Then
                                        NoteString = FN(NotesRead, "note")
                                        FoundFirst = True
                                    Else
                                        NoteString = NoteString & "<BR><BR>" & FN(NotesRead, "note")
                                    End If
                                End While
                                Bemail = Replace(Bemail, "{App Note:" & TU(FN(NoteReader, "code")) & "}", NoteString)
                            Else
                                Bemail = Replace(Bemail, "{App Note:" & TU(FN(NoteReader, "code")) & "}", "")
                            End If

                            NotesRead.Close()
                        End While
                    End If
                    NoteReader.Close()

                    ' Requisition notes are looked up only when the routing row has a requisition
                    ' code. They fill {Req Note:CODE} tokens from N2 types in the same way.
                    If Len(Trim(FN(myReader, "code"))) > 0 Then
                        Dim ReqNotes As New SqlCommand("select code,descr from codetables where wtable='N2'", LookupCon)
                        Dim ReqNoteReader As SqlDataReader
                        Dim ReqNotesCom As SqlCommand
                        Dim ReqNotesRead As SqlDataReader
                        Dim ReqNoteString As String
                        Dim ReqFoundFirst As Boolean

                        ReqNoteReader = ReqNotes.ExecuteReader()
                        If ReqNoteReader.HasRows Then
                            While ReqNoteReader.Read()
                                ReqNotesCom = New SqlCommand("select note from reqnote where rtrim(upper(code))=@code and rtrim(upper(notetype))=@notetype", AppNoteCon)
                                ReqNotesCom.Parameters.AddWithValue("@code", TU(FN(myReader, "code")))
                                ReqNotesCom.Parameters.AddWithValue("@notetype", TU(FN(ReqNoteReader, "code")))
                                ReqNotesRead = ReqNotesCom.ExecuteReader()
                                If ReqNotesRead.HasRows Then
                                    ReqNoteString = ""
                                    ReqFoundFirst = False
                                    While ReqNotesRead.Read()
                                        If ReqFoundFirst = False Then
                                            ReqNoteString = FN(ReqNotesRead, "note")
                                            ReqFoundFirst = True
                                        Else
                                            ReqNoteString = ReqNoteString & "<BR><BR>" & FN(ReqNotesRead, "note")
                                        End If
                                    End While
                                    Bemail = Replace(Bemail, "{Req Note:" & TU(FN(ReqNoteReader, "code")) & "}", ReqNoteString)
                                Else
                                    Bemail = Replace(Bemail, "{Req Note:" & TU(FN(ReqNoteReader, "code")) & "}", "")
                                End If

                                ReqNotesRead.Close()
                            End While
                        End If
                        ReqNoteReader.Close()
                    End If

                    ' Any template token that no step above handles stays in the body as written.
                    Statements = Bemail
                Else
                    '60603
                    Dim FindHT4 As New SecureQueryString
                    ' Without a template the built-in layout is used. FindHT4 holds the same
                    ' values as FindHT and feeds the resume-file link.
                    FindHT4("applnum") = HttpUtility.UrlEncode(TU(Applnum))
                    FindHT4("userid") = HttpUtility.UrlEncode(TU(RouteTo))
                    FindHT4("dbase") = HttpUtility.UrlEncode(Dbase)

                    Statements = "<body>"
                    Statements = Statements + "<form name=frmCR>"
                    Statements = Statements + "<table width=750px>"

                    Statements = Statements + "<TR><TD>"
                    If Len(Trim(Req)) > 0 Then
                        ' The opening sentence names the requisition and its description only when
                        ' Req is given. UserName and Req are inserted as passed.
                        Statements = Statements + "<B>" + UserName + "</B> has routed the resume of applicant <B>" + HttpUtility.HtmlEncode(AppName) + "</B> to your attention regarding requisition <B>" + Req + ": " + FindReqField(Req, "descr", ConString) + "</B>.<BR><BR>"
                    Else
                        Statements = Statements + "<B>" + UserName + "</B> has routed the resume of applicant <B>" + HttpUtility.HtmlEncode(AppName) + "</B> to your attention.<BR><BR>"
                    End If
                    Statements = Statements + "</TD></TR>"

                    ' This path shows the RouteNote argument, not the routing row's comments used
                    ' by the template path.
                    If Len(Trim(RouteNote)) > 0 Then
                        Statements = Statements + "<TR><TD><font color=red>" + Replace(HttpUtility.HtmlEncode(Trim(RouteNote)), vbCrLf, "<BR>") + "</font></TD></TR>"
                    End If

                    Statements = Statements + "<TR><TD>&nbsp;</TD></TR>"

                    ' The response links match the template's {StatusList} links and are prefaced
                    ' by a short instruction.
                    If TU(RequestResponse) = "Y" Then
                        Statements = Statements + "<TR><TD>"
                        Statements = Statements + "You may respond to this routing directly from this email by clicking the appropriate response.  This applicant's resume can be found below."
                        Statements = Statements + "</TD></TR>"

                        Statements = Statements + "<TR><TD>&nbsp;</TD></TR>"
                        Statements = Statements + "<TR><TD>"
                        For Each Status As DataRow In ds.Tables("Status").Rows
                            Dim HT3 As New SecureQueryString
                            HT3("req") = HttpUtility.UrlEncode(TU(Req))
                            HT3("seq") = HttpUtility.UrlEncode(TU(Seq))
                            HT3("applnum") = HttpUtility.UrlEncode(TU(Applnum))
                            HT3("routeto") = HttpUtility.UrlEncode(TU(RouteTo))
                            HT3("responseemail") = ResponseEmail
                            HT3("status") = HttpUtility.UrlEncode(Status(0))
                            HT3("dbase") = HttpUtility.UrlEncode(Dbase)

                            If UseGeneric Then
                                Statements = Statements + "<a href=""" + ClientLink + "AckRoutingFromEmail15.aspx?dbase=" + HttpUtility.UrlEncode(Dbase) + "&req=" + HttpUtility.UrlEncode(TU(Req)) + "&seq=" + Seq + "&applnum=" + Applnum + "&routeto=" + HttpUtility.UrlEncode(TU(RouteTo)) + "&responseemail=" + ResponseEmail + "&status=" + HttpUtility.UrlEncode(Status(0)) + """ TARGET=CREmail>" + Status(1) + "</A><BR>"
                            Else
                                Statements = Statements + "<a href=""" + ClientLink + "AckRoutingFromEmail15.aspx?adata=" + HT3.ToString + """ TARGET=CREmail>" + Status(1) + "</A><BR>"
                            End If
                        Next
                        Statements = Statements + "</TD></TR>"
                    End If

                    ' As in the template path, the formatted-resume link, set off by a rule,
                    ' appears only when a resume file type is stored.
                    If Len(TU(FN(myReader, "resumefiletype"))) > 0 Then
                        '80443
                        Statements = Statements + "<TR><TD><HR noshade color=""black""></TD></TR>"
                        If UseGeneric Then
                            Statements = Statements + "<TR><TD><a href=""" & ClientLink & "AppResumeFileRemote.aspx?dbase=" & HttpUtility.UrlEncode(Dbase) & "&applnum=" & Applnum & "&userid=" & TU(RouteTo) & """>Click here to view this applicant's formatted resume</A></TD></TR>"
                        Else
                            Statements = Statements + "<TR><TD><a href=""" & ClientLink & "AppResumeFileRemote.aspx?adata=" & FindHT4.ToString & """>Click here to view this applicant's formatted resume</A></TD></TR>"
                        End If
                    End If

                    Statements = Statements + "<TR><TD><HR noshade color=""black""></TD></TR>"

                    ' The plain-text resume closes the body, HTML-encoded with its line breaks
                    ' converted.
                    Statements = Statements + "<TR><TD>" + Replace(HttpUtility.HtmlEncode(FN(myReader, "resume")), vbCrLf, "<BR>") + "</TD></TR>"
                    Statements = Statements + "</table>"
                    Statements = Statements + "</form>"
                    Statements = Statements + "</body>"
                End If
                RoutingEmail = Statements
            Else
                ' No routing row matched Seq, so the body is empty.
                RoutingEmail = ""
            End If
            ' The reader and all three connections are closed here on both the found and not-found
            ' paths.
            myReader.Close()

            AppRecordsCon.Close()
            LookupCon.Close()
            AppNoteCon.Close()
        End If
    End Function

End Class
