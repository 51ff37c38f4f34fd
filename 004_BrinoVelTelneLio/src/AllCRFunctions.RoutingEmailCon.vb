Imports System.Data.SqlClient
Imports TSHAK.Components
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports System.Security.Cryptography

Partial Public Class AllCRFunctions


    ''' <summary>
    ''' Builds the HTML body of an email telling a user that an applicant has been routed to them,
    ''' and returns an empty string when Seq is blank or no routing row matches it. One query on con
    ''' reads the routing row by Seq, joined to the applicant, the requisition, login names and code
    ''' descriptions. If a routing template is configured, its {...} placeholders are filled from
    ''' that row, from note tables and from links built on CRLink; otherwise a fixed table layout is
    ''' built. Response links come from the 'ST' code rows that RouteTo's roles allow. The routing
    ''' reader stays open on con for the whole build, so lookups use con2, and note reads nested
    ''' inside the con2 reader use con3.
    ''' </summary>
    Shared Function RoutingEmailCon(ByVal Seq As String, ByVal Applnum As String, ByVal AppName As String, ByVal Req As String, _
                               ByVal UserName As String, ByVal ConString As String, ByRef con As SqlClient.SqlConnection, ByRef con2 As SqlClient.SqlConnection, _
                               ByRef con3 As SqlClient.SqlConnection, ByVal RouteTo As String, ByVal ResponseEmail As String, ByVal RouteNote As String, ByVal RequestResponse As String, ByVal UseGeneric As Boolean) As String
        ' Base address that every link in the email starts with, always ending in "/" after the
        ' check below.
        Dim CRLink As String
        ' Holds the configured template at first, then is rewritten in place until it is the
        ' finished email body.
        Dim strBaseEmail As String
        Dim strDBase As String

        Dim strReturn As String
        Dim strStatusList As String

        Dim cmdStatus As SqlClient.SqlCommand
        Dim daStatus As SqlClient.SqlDataAdapter
        ' Status codes offered as response links; filled once and reused by both output layouts.
        Dim dsStatus As DataSet

        Dim cmdRouting As SqlClient.SqlCommand
        Dim drtRouting As SqlClient.SqlDataReader

        ' Joined text of all applicant notes of one note type, rebuilt for each type.
        Dim AppNote As String
        Dim ReqNote As String

        strReturn = ""

        ' Read from the setup table before any Seq check, so these lookups run even when the
        ' function returns "".
        CRLink = FindSetupField("crlink", "setup", con, "")
        ' Adds the missing trailing slash so page names can be appended directly; a value ending
        ' in "cr" becomes "cr/", and an empty value becomes just "/".
        If Microsoft.VisualBasic.Right(Trim(CRLink), 1) <> "/" Then
            CRLink = CRLink + "/"
        End If

        ' Database name taken from the connection string; it goes into links as the dbase value.
        strDBase = FindDBase(ConString)

        ' The routing email template from setupsystem; a blank value selects the fixed layout
        ' further down.
        strBaseEmail = FindSetupField("emailrouting", "setupsystem", con, "")

        ' A blank Seq returns "" at once, and neither the status query nor the routing query is
        ' run.
        If Len(Trim(Seq)) <= 0 Then
            RoutingEmailCon = ""
        Else
            Dim WhereStatement As String
            ' The list opens with -1 so the IN clause is never empty; if RouteTo has none of the
            ' three roles, only rows with n1 = -1 can match.
            WhereStatement = " and n1 in (-1"
            ' Each role adds the numbers 1 to 7 that have its bit set (recruiter 1, hiring manager
            ' 2, evaluator 4). A user who is recruiter and evaluator gets "in
            ' (-1,1,3,5,7,4,5,6,7)"; repeats in the list do no harm.
            If FUFCon("recruiter", RouteTo, con) = "Y" Then
                WhereStatement &= ",1,3,5,7"
            End If
            If FUFCon("hiringmanager", RouteTo, con) = "Y" Then
                WhereStatement &= ",2,3,6,7"
            End If
            If FUFCon("evaluator", RouteTo, con) = "Y" Then
                WhereStatement &= ",4,5,6,7"
            End If
            WhereStatement &= ") "

            ' Status rows are sorted by description, which is the order the response links appear
            ' in.
            cmdStatus = New SqlClient.SqlCommand("select code,descr from codetables where wtable='ST' " + WhereStatement + " order by descr", con)
            daStatus = New SqlClient.SqlDataAdapter
            daStatus.SelectCommand = cmdStatus
            dsStatus = New DataSet
            ' The rows are loaded into a DataSet and not a reader, so con is free for the routing
            ' reader opened below.
            daStatus.Fill(dsStatus, "Status")

            ' Both query variants are the same except that this one also selects ReqStatusDescr,
            ' the description of this applicant's status on the given requisition. The {ReqStatus}
            ' code further down reads that column only under the same non-blank Req test.
            If Len(Trim(Req)) > 0 Then
                cmdRouting = New SqlClient.SqlCommand("select r.seq,r.applnum,r.routedate,r.code,r.routeto,r.returndate,r.routedby,r.comments,a.lastname,a.firstname,a.nickname," & _
                    "a.homestreet1,a.homestreet2,a.homecity,a.homestate,a.homezip,a.homephone,a.email,a.workemail,a.primaryemail,a.applicationdate,a.resume,a.coverletter,a.resumefile,a.resumefiletype," & _
                    "(select top 1 ctt.descr from appreq ar inner join codetables ctt on ar.status=ctt.code and ctt.wtable='ST' where ar.applnum=@applnum and rtrim(upper(ar.reqcode))=@req) as ReqStatusDescr," & _
                    "req.descr,req.supervisor,req.recruiter,req.employeereplacing,req.jobdesc,req.jobdescpublic,req.ksa,req.otherdesc," & _
                    "req.misc1,req.misc2,req.misc3,req.misc4,req.misc5,req.misc6,req.misc7,req.misc8,req.misc9,req.misc10," & _
                    "req.misc11,req.misc12,req.misc13,req.misc14,req.misc15,req.misc16,req.misc17,req.misc18,req.misc19,req.misc20," & _
                    "l1.username as RecruiterName,l2.username as SupervisorName,l3.username as RoutedToName,l4.username as RoutedByName," & _
                    "ct1.descr as Org1Descr,ct2.descr as Org2Descr,ct3.descr as Org3Descr,ct4.descr as Org4Descr,ct5.descr as Org5Descr,ct6.descr as WODescr," & _
                    "ct7.descr as OStatusDescr" & _
                    " from routing r " & _
                    "inner join applicant a on r.applnum=a.applnum " & _
                    "left outer join requisition req on r.code=req.code " & _
                    "left outer join login l1 on req.recruiter=l1.userid " & _
                    "left outer join login l2 on req.supervisor=l2.userid " & _
                    "left outer join login l3 on r.routeto=l3.userid " & _
                    "left outer join login l4 on r.routedby=l4.userid " & _
                    "left outer join codetables ct1 on req.olevel1=ct1.code and ct1.wtable='O1' " & _
                    "left outer join codetables ct2 on req.olevel2=ct2.code and ct2.wtable='O2' " & _
                    "left outer join codetables ct3 on req.olevel3=ct3.code and ct3.wtable='O3' " & _
                    "left outer join codetables ct4 on req.olevel4=ct4.code and ct4.wtable='O4' " & _
                    "left outer join codetables ct5 on req.olevel5=ct5.code and ct5.wtable='O5' " & _
                    "left outer join codetables ct6 on req.whyopen=ct6.code and ct6.wtable='WO' " & _
                    "left outer join codetables ct7 on a.status=ct7.code and ct7.wtable='ST' " & _
                    "where r.seq=@seq", con)
                ' These two parameters exist only in this branch, because only the ReqStatusDescr
                ' subquery uses them. The subquery compares @req with the trimmed, upper-cased
                ' reqcode and takes the top one row when several match.
                cmdRouting.Parameters.AddWithValue("@applnum", Applnum)
                cmdRouting.Parameters.AddWithValue("@req", TU(Req))
            Else
                cmdRouting = New SqlClient.SqlCommand("select r.seq,r.applnum,r.routedate,r.code,r.routeto,r.returndate,r.routedby,r.comments,a.lastname,a.firstname,a.nickname," & _
                    "a.homestreet1,a.homestreet2,a.homecity,a.homestate,a.homezip,a.homephone,a.email,a.workemail,a.primaryemail,a.applicationdate,a.resume,a.coverletter,a.resumefile,a.resumefiletype," & _
                    "req.descr,req.supervisor,req.recruiter,req.employeereplacing,req.jobdesc,req.jobdescpublic,req.ksa,req.otherdesc," & _
                    "req.misc1,req.misc2,req.misc3,req.misc4,req.misc5,req.misc6,req.misc7,req.misc8,req.misc9,req.misc10," & _
                    "req.misc11,req.misc12,req.misc13,req.misc14,req.misc15,req.misc16,req.misc17,req.misc18,req.misc19,req.misc20," & _
                    "l1.username as RecruiterName,l2.username as SupervisorName,l3.username as RoutedToName,l4.username as RoutedByName," & _
                    "ct1.descr as Org1Descr,ct2.descr as Org2Descr,ct3.descr as Org3Descr,ct4.descr as Org4Descr,ct5.descr as Org5Descr,ct6.descr as WODescr," & _
                    "ct7.descr as OStatusDescr" & _
                    " from routing r " & _
                    "inner join applicant a on r.applnum=a.applnum " & _
                    "left outer join requisition req on r.code=req.code " & _
                    "left outer join login l1 on req.recruiter=l1.userid " & _
                    "left outer join login l2 on req.supervisor=l2.userid " & _
                    "left outer join login l3 on r.routeto=l3.userid " & _
                    "left outer join login l4 on r.routedby=l4.userid " & _
                    "left outer join codetables ct1 on req.olevel1=ct1.code and ct1.wtable='O1' " & _
                    "left outer join codetables ct2 on req.olevel2=ct2.code and ct2.wtable='O2' " & _
                    "left outer join codetables ct3 on req.olevel3=ct3.code and ct3.wtable='O3' " & _
                    "left outer join codetables ct4 on req.olevel4=ct4.code and ct4.wtable='O4' " & _
                    "left outer join codetables ct5 on req.olevel5=ct5.code and ct5.wtable='O5' " & _
                    "left outer join codetables ct6 on req.whyopen=ct6.code and ct6.wtable='WO' " & _
                    "left outer join codetables ct7 on a.status=ct7.code and ct7.wtable='ST' " & _
                    "where r.seq=@seq", con)

            End If
            ' Seq is the only filter on the routing row, so it is added after either query is
            ' chosen.
            cmdRouting.Parameters.AddWithValue("@seq", Seq)


            ' This reader holds con until it is closed at the end, so every query run while it is
            ' open goes to con2 or con3.
            drtRouting = cmdRouting.ExecuteReader
            If drtRouting.HasRows Then
                ' Only the first row returned is used.
                drtRouting.Read()

                ' A non-blank template selects the placeholder path; otherwise the else branch
                ' builds a fixed HTML layout from the parameters.
                If Len(Trim(strBaseEmail)) > 0 Then
                    strBaseEmail = "<HTML><BODY>" + strBaseEmail + "</BODY></HTML>"
                    ' sources and adata carry the same three values (applnum, userid, dbase).
                    ' sources feeds the resume-file link and adata the print-application link.
                    Dim sources As SecureQueryString
                    sources = New SecureQueryString()
                    sources("applnum") = System.Web.HttpUtility.UrlEncode(TU(Applnum))
                    sources("userid") = System.Web.HttpUtility.UrlEncode(TU(RouteTo))
                    sources("dbase") = System.Web.HttpUtility.UrlEncode(strDBase)

                    Dim adata As SecureQueryString
                    adata = New SecureQueryString()
                    adata("applnum") = System.Web.HttpUtility.UrlEncode(TU(Applnum))
                    adata("userid") = System.Web.HttpUtility.UrlEncode(TU(RouteTo))
                    adata("dbase") = System.Web.HttpUtility.UrlEncode(strDBase)

                    ' Template line breaks are turned into <BR> before any field is put in, so
                    ' this step does not touch the inserted values; multi-line fields such as
                    ' Resume are converted one by one below.
                    strBaseEmail = Replace(strBaseEmail, vbCrLf, "<BR>")

                    strBaseEmail = Replace(strBaseEmail, "{Applnum}", TU(Applnum))
                    ' Name and address fields are HTML-encoded after trimming. Each placeholder is
                    ' a plain text Replace, so every occurrence in the template is filled.
                    strBaseEmail = Replace(strBaseEmail, "{LastName}", System.Web.HttpUtility.HtmlEncode(Trim(FN(drtRouting, "lastname"))))
                    strBaseEmail = Replace(strBaseEmail, "{FirstName}", System.Web.HttpUtility.HtmlEncode(Trim(FN(drtRouting, "firstname"))))
                    strBaseEmail = Replace(strBaseEmail, "{NickName}", System.Web.HttpUtility.HtmlEncode(Trim(FN(drtRouting, "nickname"))))
                    strBaseEmail = Replace(strBaseEmail, "{LastFirst}", System.Web.HttpUtility.HtmlEncode(Trim(FN(drtRouting, "lastname")) + ", " + Trim(FN(drtRouting, "firstname"))))
                    strBaseEmail = Replace(strBaseEmail, "{FirstLast}", System.Web.HttpUtility.HtmlEncode(Trim(FN(drtRouting, "firstname")) + " " + Trim(FN(drtRouting, "lastname"))))
                    ' Separators are kept even when parts are blank: an empty second street line
                    ' leaves a trailing space.
                    strBaseEmail = Replace(strBaseEmail, "{Address}", System.Web.HttpUtility.HtmlEncode(Trim(FN(drtRouting, "homestreet1")) + " " + Trim(FN(drtRouting, "homestreet2"))))
                    ' With blank city and state and zip "12345", the result is ",  12345".
                    strBaseEmail = Replace(strBaseEmail, "{CityStZip}", System.Web.HttpUtility.HtmlEncode(Trim(FN(drtRouting, "homecity")) + ", " + Trim(FN(drtRouting, "homestate")) + " " + Trim(FN(drtRouting, "homezip"))))

                    strBaseEmail = Replace(strBaseEmail, "{HPhone}", System.Web.HttpUtility.HtmlEncode(Trim(FN(drtRouting, "homephone"))))

                    ' A primaryemail value of "W" picks the work address; any other value,
                    ' including blank, picks the email column.
                    If TU(FN(drtRouting, "primaryemail")) = "W" Then
                        strBaseEmail = Replace(strBaseEmail, "{Email}", System.Web.HttpUtility.HtmlEncode(Trim(FN(drtRouting, "workemail"))))
                    Else
                        strBaseEmail = Replace(strBaseEmail, "{Email}", System.Web.HttpUtility.HtmlEncode(Trim(FN(drtRouting, "email"))))
                    End If

                    ' The resume is encoded first and only then given <BR> tags, so the added tags
                    ' are not escaped.
                    strBaseEmail = Replace(strBaseEmail, "{Resume}", Replace(System.Web.HttpUtility.HtmlEncode(Trim(FN(drtRouting, "resume"))), vbCrLf, "<BR>"))
                    ' The resume-file link appears only when the row has a resume file type;
                    ' otherwise the placeholder is removed.
                    If Len(TU(FN(drtRouting, "resumefiletype"))) > 0 Then
                        ' UseGeneric puts dbase, applnum and userid in a plain query string;
                        ' otherwise they travel inside the SecureQueryString text as adata.
                        If UseGeneric Then
                            strBaseEmail = Replace(strBaseEmail, "{ResumeFile}", "<a href=""" + CRLink + "AppResumeFileRemote.aspx?dbase=" & System.Web.HttpUtility.UrlEncode(strDBase) & "&applnum=" & Applnum & "&userid=" & TU(RouteTo) & """>Click here to view this applicant's formatted resume</A>")
                        Else
                            strBaseEmail = Replace(strBaseEmail, "{ResumeFile}", "<a href=""" + CRLink + "AppResumeFileRemote.aspx?adata=" + sources.ToString() + """>Click here to view this applicant's formatted resume</A>")
                        End If

                    Else
                        strBaseEmail = Replace(strBaseEmail, "{ResumeFile}", "")
                    End If

                    ' Only a "N" result for the printapp right hides the link; any other value
                    ' shows it. The lookup uses con2 because con is busy with the routing reader.
                    If FindSecurity("printapp", RouteTo, con2) = "N" Then
                        strBaseEmail = Replace(strBaseEmail, "{Application}", "")
                    Else
                        strBaseEmail = Replace(strBaseEmail, "{Application}", "<a href=""" + CRLink + "AppPrint.aspx?adata=" + adata.ToString + """ target=""_blank"">Print Application</A>")
                    End If
                    ' The score-report link is always filled, with no security check, using a
                    ' plain query string.
                    strBaseEmail = Replace(strBaseEmail, "{ScoreReport}", "<a href=""" + CRLink + "ScoreReport.aspx?&dbase=" & System.Web.HttpUtility.UrlEncode(strDBase) & "&applnum=" & TU(Applnum) & """ target=""_blank"">Print Score Report</A>")

                    strBaseEmail = Replace(strBaseEmail, "{CoverLetter}", Replace(System.Web.HttpUtility.HtmlEncode(Trim(FN(drtRouting, "coverletter"))), vbCrLf, "<BR>"))
                    ' AppDate, Status and the requisition fields below go in as read, without HTML
                    ' encoding.
                    strBaseEmail = Replace(strBaseEmail, "{AppDate}", Trim(FN(drtRouting, "applicationdate")))
                    strBaseEmail = Replace(strBaseEmail, "{Status}", Trim(FN(drtRouting, "OStatusDescr")))
                    ' ReqStatus is filled only when Req was passed, because only that query
                    ' variant selects ReqStatusDescr.
                    If Len(Trim(Req)) > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{ReqStatus}", Trim(FN(drtRouting, "ReqStatusDescr")))
                    Else
                        strBaseEmail = Replace(strBaseEmail, "{ReqStatus}", "")
                    End If

                    ' The left join to login gives no name when the user id has no login row, so
                    ' the raw id is used instead.
                    If Len(Trim(FN(drtRouting, "routedbyname"))) > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RouteFrom}", Trim(FN(drtRouting, "routedbyname")))
                    Else
                        strBaseEmail = Replace(strBaseEmail, "{RouteFrom}", Trim(FN(drtRouting, "routedby")))
                    End If
                    ' The ID placeholders always get the raw user id, even when a display name
                    ' exists.
                    strBaseEmail = Replace(strBaseEmail, "{RouteFromID}", Trim(FN(drtRouting, "routedby")))

                    If Len(Trim(FN(drtRouting, "routedtoname"))) > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RouteTo}", Trim(FN(drtRouting, "routedtoname")))
                    Else
                        strBaseEmail = Replace(strBaseEmail, "{RouteTo}", Trim(FN(drtRouting, "routeto")))
                    End If
                    strBaseEmail = Replace(strBaseEmail, "{RouteToID}", Trim(FN(drtRouting, "routeto")))

                    strBaseEmail = Replace(strBaseEmail, "{RouteDate}", Trim(FN(drtRouting, "routedate")))
                    ' The route note here comes from the routing row's comments column, shown in
                    ' red; the fixed layout uses the RouteNote parameter instead.
                    strBaseEmail = Replace(strBaseEmail, "{RouteNote}", "<font color=red>" + Replace(System.Web.HttpUtility.HtmlEncode(Trim(FN(drtRouting, "comments"))), vbCrLf, "<BR>") + "</font>")

                    ' The requisition code comes from the routing row, not from the Req parameter,
                    ' so it can be filled even when Req is blank.
                    strBaseEmail = Replace(strBaseEmail, "{ReqCode}", TU(FN(drtRouting, "code")))
                    strBaseEmail = Replace(strBaseEmail, "{ReqDescr}", FN(drtRouting, "descr"))

                    strBaseEmail = Replace(strBaseEmail, "{Supervisor}", Trim(FN(drtRouting, "supervisorname")))
                    strBaseEmail = Replace(strBaseEmail, "{SupervisorID}", TU(FN(drtRouting, "supervisor")))

                    strBaseEmail = Replace(strBaseEmail, "{Recruiter}", Trim(FN(drtRouting, "recruitername")))
                    strBaseEmail = Replace(strBaseEmail, "{RecruiterID}", TU(FN(drtRouting, "recruiter")))

                    ' The InStr check skips the ReqQList call, and its use of con2, when the
                    ' template has no {ReqQ}.
                    If InStr(strBaseEmail, "{ReqQ}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{ReqQ}", ReqQList(TU(FN(drtRouting, "code")), TU(Applnum), con2))
                    End If

                    ' Requisition text blocks get <BR> for line breaks but are not HTML-encoded.
                    strBaseEmail = Replace(strBaseEmail, "{ReqJD}", Replace(FN(drtRouting, "jobdesc"), vbCrLf, "<BR>"))
                    strBaseEmail = Replace(strBaseEmail, "{ReqJDPublic}", Replace(FN(drtRouting, "jobdescpublic"), vbCrLf, "<BR>"))
                    strBaseEmail = Replace(strBaseEmail, "{ReqKSA}", Replace(FN(drtRouting, "ksa"), vbCrLf, "<BR>"))
                    strBaseEmail = Replace(strBaseEmail, "{ReqOtherJD}", Replace(FN(drtRouting, "otherdesc"), vbCrLf, "<BR>"))
                    strBaseEmail = Replace(strBaseEmail, "{WhyOpen}", FN(drtRouting, "wodescr"))
                    strBaseEmail = Replace(strBaseEmail, "{EmployeeReplacing}", FN(drtRouting, "employeereplacing"))
                    strBaseEmail = Replace(strBaseEmail, "{ReqOrg1}", FN(drtRouting, "org1descr"))
                    strBaseEmail = Replace(strBaseEmail, "{ReqOrg2}", FN(drtRouting, "org2descr"))
                    strBaseEmail = Replace(strBaseEmail, "{ReqOrg3}", FN(drtRouting, "org3descr"))
                    strBaseEmail = Replace(strBaseEmail, "{ReqOrg4}", FN(drtRouting, "org4descr"))
                    strBaseEmail = Replace(strBaseEmail, "{ReqOrg5}", FN(drtRouting, "org5descr"))

                    ' Each of the twenty misc fields is paired with code "R1" to "R20" for FD. The
                    ' InStr check avoids an FD call on con2 for placeholders the template does not
                    ' use.
                    If InStr(strBaseEmail, "{RMisc1}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc1}", FD(FN(drtRouting, "misc1"), "R1", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc2}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc2}", FD(FN(drtRouting, "misc2"), "R2", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc3}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc3}", FD(FN(drtRouting, "misc3"), "R3", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc4}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc4}", FD(FN(drtRouting, "misc4"), "R4", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc5}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc5}", FD(FN(drtRouting, "misc5"), "R5", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc6}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc6}", FD(FN(drtRouting, "misc6"), "R6", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc7}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc7}", FD(FN(drtRouting, "misc7"), "R7", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc8}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc8}", FD(FN(drtRouting, "misc8"), "R8", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc9}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc9}", FD(FN(drtRouting, "misc9"), "R9", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc10}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc10}", FD(FN(drtRouting, "misc10"), "R10", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc11}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc11}", FD(FN(drtRouting, "misc11"), "R11", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc12}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc12}", FD(FN(drtRouting, "misc12"), "R12", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc13}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc13}", FD(FN(drtRouting, "misc13"), "R13", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc14}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc14}", FD(FN(drtRouting, "misc14"), "R14", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc15}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc15}", FD(FN(drtRouting, "misc15"), "R15", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc16}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc16}", FD(FN(drtRouting, "misc16"), "R16", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc17}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc17}", FD(FN(drtRouting, "misc17"), "R17", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc18}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc18}", FD(FN(drtRouting, "misc18"), "R18", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc19}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc19}", FD(FN(drtRouting, "misc19"), "R19", con2))
                    End If
                    If InStr(strBaseEmail, "{RMisc20}") > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{RMisc20}", FD(FN(drtRouting, "misc20"), "R20", con2))
                    End If

                    Dim ReqPrintPage As String
                    ' A configured requisition print page replaces the default ReqPrint.aspx in
                    ' the link below.
                    ReqPrintPage = FindSetupField("reqprintpage", "setupsystem", con2, "")

                    Dim sourcesReq As SecureQueryString
                    sourcesReq = New SecureQueryString()
                    sourcesReq("req") = System.Web.HttpUtility.UrlEncode(TU(FN(drtRouting, "code")))
                    sourcesReq("userid") = System.Web.HttpUtility.UrlEncode(TU(RouteTo))
                    ' FindDBase is called again on the same ConString, so this value matches
                    ' strDBase.
                    sourcesReq("dbase") = System.Web.HttpUtility.UrlEncode(FindDBase(ConString))

                    If Len(Trim(ReqPrintPage)) > 0 Then
                        strBaseEmail = Replace(strBaseEmail, "{PrintReq}", "<a href=""" + CRLink + ReqPrintPage + "?adata=" + sourcesReq.ToString + """ target=""_blank"">Print Requisition</A>")
                    Else
                        strBaseEmail = Replace(strBaseEmail, "{PrintReq}", "<a href=""" + CRLink + "ReqPrint.aspx?adata=" + sourcesReq.ToString + """ target=""_blank"">Print Requisition</A>")
                    End If

                    ' The date is fixed to MM/dd/yyyy; the time uses the current culture's long
                    ' time pattern ("T").
                    strBaseEmail = Replace(strBaseEmail, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                    strBaseEmail = Replace(strBaseEmail, "{CurTime}", TimeOfDay.ToString("T"))
                    ' CRLink is shown as a clickable link whose text is the address itself.
                    strBaseEmail = Replace(strBaseEmail, "{CRLink}", "<A href=""" + CRLink + """>" + CRLink + "</A>")


                    '///////////////////////////////
                    '// Location of Return Links //
                    '///////////////////////////////
                    If TU(RequestResponse) = "Y" Then
                        ' When responses are requested, the list is built only if the template
                        ' contains {StatusList}. When they are not, the placeholder is blanked.
                        If InStr(strBaseEmail, "{StatusList}") > 0 Then
                            strStatusList = ""
                            Dim statObj As DataRow
                            ' Each allowed status row becomes one link: column 0, the code, is
                            ' sent as status, and column 1, the description, is the link text.
                            ' With no rows the placeholder becomes "".
                            For Each statObj In dsStatus.Tables("Status").Rows
                                Dim returns As SecureQueryString
                                returns = New SecureQueryString()
                                returns("req") = System.Web.HttpUtility.UrlEncode(TU(Req))
                                returns("seq") = System.Web.HttpUtility.UrlEncode(TU(Seq))
                                returns("applnum") = System.Web.HttpUtility.UrlEncode(TU(Applnum))
                                returns("routeto") = System.Web.HttpUtility.UrlEncode(TU(RouteTo))
                                returns("responseemail") = ResponseEmail
                                returns("status") = System.Web.HttpUtility.UrlEncode(statObj(0))
                                returns("dbase") = System.Web.HttpUtility.UrlEncode(strDBase)
                                If UseGeneric Then
                                    ' This generic link repeats the SecureQueryString values as
                                    ' plain query parameters. TARGET=CREmail opens the response in
                                    ' a window of that name.
                                    strStatusList = strStatusList + "<a href=""" + CRLink + "AckRoutingFromEmail15.aspx?dbase=" + System.Web.HttpUtility.UrlEncode(strDBase) + "&req=" + System.Web.HttpUtility.UrlEncode(TU(Req)) + "&seq=" + Seq + "&applnum=" + Applnum + "&routeto=" + System.Web.HttpUtility.UrlEncode(TU(RouteTo)) + "&responseemail=" + ResponseEmail + "&status=" + System.Web.HttpUtility.UrlEncode(statObj(0)) + """ TARGET=CREmail>" + statObj(1) + "</A><BR>"
                                Else
                                    strStatusList = strStatusList + "<a href=""" + CRLink + "AckRoutingFromEmail15.aspx?adata=" + returns.ToString() + """ TARGET=CREmail>" + statObj(1) + "</A><BR>"
                                End If
                            Next
                            strBaseEmail = Replace(strBaseEmail, "{StatusList}", strStatusList)
                        End If
                    Else
                        strBaseEmail = Replace(strBaseEmail, "{StatusList}", "")
                    End If

                    Dim cmdNote As SqlClient.SqlCommand
                    Dim drtNote As SqlClient.SqlDataReader
                    ' Each 'NT' note type fills a matching "{App Note:CODE}" placeholder. A
                    ' placeholder whose code is not in this table stays in the text.
                    cmdNote = New SqlClient.SqlCommand("select code,descr from codetables where wtable='NT'", con2)
                    ' This reader is opened on con2 while the routing reader still holds con, so
                    ' the per-type note query below has to use con3.
                    drtNote = cmdNote.ExecuteReader
                    If drtNote.HasRows Then
                        Do While drtNote.Read

                            Dim cmdApp As SqlClient.SqlCommand
                            Dim drtApp As SqlClient.SqlDataReader
                            Dim NoteAdded As Boolean

                            ' Unlike the other note query, this one is built by joining strings,
                            ' with Applnum passed through FBN and the type code through TU and FQ.
                            cmdApp = New SqlClient.SqlCommand("select note from appnote where applnum=" + FBN(Applnum) + " and rtrim(upper(notetype))='" + FQ(TU(FN(drtNote, "code"))) + "'", con3)
                            drtApp = cmdApp.ExecuteReader
                            ' A note type with no notes for this applicant blanks its placeholder.
                            If drtApp.HasRows Then
                                AppNote = ""
                                ' The flag keeps the separator only between notes: notes "A" and
                                ' "B" give "A<BR><BR>B".
                                NoteAdded = False
                                Do While drtApp.Read
                                    If NoteAdded = False Then
                                        AppNote = FN(drtApp, "note")
                                        NoteAdded = True
                                    Else
                                        AppNote = AppNote + "<BR><BR>" + FN(drtApp, "note")
                                    End If
                                Loop
                                strBaseEmail = Replace(strBaseEmail, "{App Note:" + TU(FN(drtNote, "code")) + "}", AppNote)
                            Else
                                strBaseEmail = Replace(strBaseEmail, "{App Note:" + TU(FN(drtNote, "code")) + "}", "")
                            End If
                            ' The con3 reader must be closed before the next note type runs a new
                            ' command on con3.
                            drtApp.Close()
                        Loop
                    End If
                    drtNote.Close()

                    ' Requisition notes are filled only when the routing row has a requisition
                    ' code; otherwise any {Req Note:...} placeholders stay in the text.
                    If Len(Trim(FN(drtRouting, "code"))) > 0 Then
                        Dim cmdReq As SqlClient.SqlCommand
                        Dim drtReq As SqlClient.SqlDataReader

                        Dim cmdTwoNote As SqlClient.SqlCommand
                        Dim drtTwoNote As SqlClient.SqlDataReader
                        Dim TwoNoteAdded As Boolean

                        ' 'N2' code rows list the requisition note types; the reader over them is
                        ' the one named drtReq.
                        cmdTwoNote = New SqlClient.SqlCommand("select code,descr from codetables where wtable='N2'", con2)
                        drtReq = cmdTwoNote.ExecuteReader
                        If drtReq.HasRows Then
                            Do While drtReq.Read
                                ' A new command is built for each note type and matches on the
                                ' trimmed, upper-cased code and notetype.
                                cmdReq = New SqlClient.SqlCommand("select note from reqnote where rtrim(upper(code))=@code and rtrim(upper(notetype))=@notetype", con3)
                                cmdReq.Parameters.AddWithValue("@code", TU(FN(drtRouting, "code")))
                                cmdReq.Parameters.AddWithValue("@notetype", TU(FN(drtReq, "code")))
                                drtTwoNote = cmdReq.ExecuteReader
                                If drtTwoNote.HasRows Then
                                    ReqNote = ""
                                    TwoNoteAdded = False
                                    Do While drtTwoNote.Read
                                        If TwoNoteAdded = False Then
                                            ReqNote = FN(drtTwoNote, "note")
                                            TwoNoteAdded = True
                                        Else
                                            ReqNote = ReqNote + "<BR><BR>" + FN(drtTwoNote, "note")
                                        End If
                                    Loop
                                    ' Several notes of one type are joined with a blank line
                                    ' between them, as with the applicant notes.
                                    strBaseEmail = Replace(strBaseEmail, "{Req Note:" + TU(FN(drtReq, "code")) + "}", ReqNote)
                                Else
                                    strBaseEmail = Replace(strBaseEmail, "{Req Note:" + TU(FN(drtReq, "code")) + "}", "")
                                End If
                                ' Closed on every pass, so con3 is free for the next note type's
                                ' query.
                                drtTwoNote.Close()
                            Loop
                        End If
                        drtReq.Close()
                    End If
                    ' The filled template becomes the result; placeholders the code does not know
                    ' are left as they are.
                    strReturn = strBaseEmail
                Else
                    ' Fallback layout, used when no routing template is configured; sources again
                    ' carries the values for the resume-file link.
                    Dim sources As SecureQueryString
                    sources = New SecureQueryString()
                    sources("applnum") = System.Web.HttpUtility.UrlEncode(TU(Applnum))
                    sources("userid") = System.Web.HttpUtility.UrlEncode(TU(RouteTo))
                    sources("dbase") = System.Web.HttpUtility.UrlEncode(strDBase)

                    strReturn = "<body>"
                    strReturn = strReturn + "<form name=frmCR>"
                    strReturn = strReturn + "<table width=750px>"
                    strReturn = strReturn + "<TR><TD>"
                    If Len(Trim(Req)) > 0 Then
                        ' This text is built from the UserName, AppName and Req parameters, not
                        ' from the routing row. Only AppName is HTML-encoded, and the requisition
                        ' description is looked up on con2.
                        strReturn = strReturn + "<B>" + UserName + "</B> has routed the resume of applicant <B>" + System.Web.HttpUtility.HtmlEncode(AppName) + "</B> to your attention regarding requisition <B>" + Req + ": " + FindReqFieldCon(Req, "descr", con2) + "</B>.<BR><BR>"
                    Else
                        strReturn = strReturn + "<B>" + UserName + "</B> has routed the resume of applicant <B>" + System.Web.HttpUtility.HtmlEncode(AppName) + "</B> to your attention.<BR><BR>"
                    End If
                    strReturn = strReturn + "</TD></TR>"

                    ' The route note from the parameter is shown in red only when it is not blank;
                    ' its line breaks become <BR>.
                    If Len(Trim(RouteNote)) > 0 Then
                        strReturn = strReturn + "<TR><TD><font color=red>" + Replace(System.Web.HttpUtility.HtmlEncode(Trim(RouteNote)), vbCrLf, "<BR>") + "</font></TD></TR>"
                    End If
                    strReturn = strReturn + "<TR><TD>&nbsp;</TD></TR>"

                    ' Response links are built here the same way as {StatusList}, but they are
                    ' always added when responses are requested.
                    If TU(RequestResponse) = "Y" Then
                        strReturn = strReturn + "<TR><TD>"
                        strReturn = strReturn + "You may respond to this routing directly from this email by clicking the appropriate response.  This applicant's resume can be found below."
                        strReturn = strReturn + "</TD></TR>"
                        strReturn = strReturn + "<TR><TD>&nbsp;</TD></TR>"
                        strReturn = strReturn + "<TR><TD>"

                        Dim statObj As DataRow
                        ' One link per allowed status, in description order; an empty status table
                        ' leaves this table cell empty.
                        For Each statObj In dsStatus.Tables("Status").Rows
                            Dim returns As SecureQueryString
                            returns = New SecureQueryString()
                            returns("req") = System.Web.HttpUtility.UrlEncode(TU(Req))
                            returns("seq") = System.Web.HttpUtility.UrlEncode(TU(Seq))
                            returns("applnum") = System.Web.HttpUtility.UrlEncode(TU(Applnum))
                            returns("routeto") = System.Web.HttpUtility.UrlEncode(TU(RouteTo))
                            returns("responseemail") = ResponseEmail
                            returns("status") = System.Web.HttpUtility.UrlEncode(statObj(0))
                            returns("dbase") = System.Web.HttpUtility.UrlEncode(strDBase)

                            If UseGeneric Then
                                strReturn = strReturn + "<a href=""" + CRLink + "AckRoutingFromEmail15.aspx?dbase=" + System.Web.HttpUtility.UrlEncode(strDBase) + "&req=" + System.Web.HttpUtility.UrlEncode(TU(Req)) + "&seq=" + Seq + "&applnum=" + Applnum + "&routeto=" + System.Web.HttpUtility.UrlEncode(TU(RouteTo)) + "&responseemail=" + ResponseEmail + "&status=" + System.Web.HttpUtility.UrlEncode(statObj(0)) + """ TARGET=CREmail>" + statObj(1) + "</A><BR>"
                            Else
                                strReturn = strReturn + "<a href=""" + CRLink + "AckRoutingFromEmail15.aspx?adata=" + returns.ToString() + """ TARGET=CREmail>" + statObj(1) + "</A><BR>"
                            End If
                        Next
                        strReturn = strReturn + "</TD></TR>"
                    End If

                    ' The formatted-resume link is added only when a resume file type is on
                    ' record, using the same UseGeneric choice as the template path.
                    If Len(TU(FN(drtRouting, "resumefiletype"))) > 0 Then
                        strReturn = strReturn + "<TR><TD><HR noshade color=""black""></TD></TR>"
                        If UseGeneric Then
                            strReturn = strReturn + "<TR><TD><a href=""" + CRLink + "AppResumeFileRemote.aspx?dbase=" & System.Web.HttpUtility.UrlEncode(strDBase) & "&applnum=" & Applnum & "&userid=" & TU(RouteTo) & """>Click here to view this applicant's formatted resume</A></TD></TR>"
                        Else
                            strReturn = strReturn + "<TR><TD><a href=""" + CRLink + "AppResumeFileRemote.aspx?adata=" + sources.ToString + """>Click here to view this applicant's formatted resume</A></TD></TR>"
                        End If

                    End If
                    strReturn = strReturn + "<TR><TD><HR noshade color=""black""></TD></TR>"
                    ' The plain resume text is always added last, HTML-encoded, with line breaks
                    ' turned into <BR>.
                    strReturn = strReturn + "<TR><TD>" + Replace(System.Web.HttpUtility.HtmlEncode(FN(drtRouting, "resume")), vbCrLf, "<BR>") + "</TD></TR>"
                    strReturn = strReturn + "</table>"
                    strReturn = strReturn + "</form>"
                    strReturn = strReturn + "</body>"
                End If

                ' Both the template path and the fixed layout end here with their text in
                ' strReturn.
                RoutingEmailCon = strReturn
            Else
                ' A Seq with no matching routing row returns an empty string.
                RoutingEmailCon = ""
            End If
            ' The routing reader is closed on both the found and not-found paths, which frees con.
            drtRouting.Close()
        End If

    End Function

End Class
