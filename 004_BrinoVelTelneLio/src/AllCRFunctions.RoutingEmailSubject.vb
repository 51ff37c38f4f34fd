' Builds the subject line for an applicant-routing email by filling a template from system setup
' with values from one routing row joined to its applicant. Two connections share the connection
' string. The first runs the template lookup and the routing reader. The second serves the
' requisition, user and applicant lookups needed while that reader is still open. If the template
' is blank, the subject falls back to a fixed prefix plus the applicant name. If no row matches,
' the result is an empty string.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Linq
Imports System.Security.Cryptography
Imports TSHAK.Components
Partial Public Class AllCRFunctions
    ''' <summary>
    ''' Returns an empty string when no routing row matches Seq. Otherwise it returns the filled
    ''' template, or the fallback subject when the template is blank. There is no Catch, so
    ''' exceptions propagate to the caller after Finally has closed everything.
    ''' </summary>
    Public Shared Function RoutingEmailSubject(ByVal Seq As String, ByVal Applnum As String, ByVal AppName As String, ByVal Req As String, ByVal UserName As String, ByVal ConString As String, ByVal RouteTo As String, ByVal ResponseEmail As String, ByVal RouteNote As String) As String
        Dim sCmd As SqlClient.SqlCommand
        Dim myCon As New SqlClient.SqlConnection(ConString)
        ' A connection with an open data reader cannot run other commands, so lookups made while
        ' DR is open go through CmdCon instead of myCon.
        Dim CmdCon As New SqlClient.SqlConnection(ConString)
        ' Starts as Nothing so the Finally block can tell whether ExecuteReader was ever reached.
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim strMsg As String
        Dim FinalMsg As String = ""
        Try
        myCon.Open()
        CmdCon.Open()
        strMsg = FindSetupField("emailroutingsubject", "setupsystem", myCon, "")
        ' The inner join means a routing row whose applnum has no applicant row yields no rows, so
        ' the result stays empty.
        sCmd = New SqlClient.SqlCommand("select r.seq,r.applnum,r.routedate,r.code,r.routeto,r.returndate,r.routedby,r.comments,a.lastname,a.firstname,a.nickname,a.homestreet1,a.homestreet2,a.homecity,a.homestate,a.homezip,a.homephone,a.email,a.workemail,a.primaryemail,a.applicationdate,a.resume,a.coverletter from routing r inner join applicant a on r.applnum=a.applnum where r.seq=@seq", myCon)
        sCmd.Parameters.AddWithValue("@seq", Seq)
        DR = sCmd.ExecuteReader
        ' Only the first matching row is read.
        If DR.HasRows Then 'we found a routing
            DR.Read()
            ' A template that is empty or only whitespace takes the fallback branch.
            If Len(Trim(strMsg)) > 0 Then
                ' Each token includes its closing brace, so {RouteFrom} does not match inside
                ' {RouteFromID} and {RMisc1} does not match inside {RMisc10}. The order of these
                ' replacements therefore does not change the result.
                strMsg = Replace(strMsg, "{Applnum}", TU(Applnum))
                strMsg = Replace(strMsg, "{LastName}", Trim(FN(DR, "lastname")))
                strMsg = Replace(strMsg, "{FirstName}", Trim(FN(DR, "firstname")))
                strMsg = Replace(strMsg, "{NickName}", Trim(FN(DR, "nickname")))
                strMsg = Replace(strMsg, "{LastFirst}", Trim(FN(DR, "lastname")) & ", " & Trim(FN(DR, "firstname")))
                strMsg = Replace(strMsg, "{FirstLast}", Trim(FN(DR, "firstname")) & " " & Trim(FN(DR, "lastname")))
                ' Each part is trimmed before the parts are joined. An empty homestreet2 therefore
                ' leaves {Address} as street1 followed by one trailing space.
                strMsg = Replace(strMsg, "{Address}", Trim(FN(DR, "homestreet1")) & " " & Trim(FN(DR, "homestreet2")))
                strMsg = Replace(strMsg, "{CityStZip}", Trim(FN(DR, "homecity")) & ", " & Trim(FN(DR, "homestate")) & " " & Trim(FN(DR, "homezip")))
                strMsg = Replace(strMsg, "{HPhone}", Trim(FN(DR, "homephone")))
                ' Only the value W selects workemail. Any other value, including blank, uses
                ' email.
                If TU(FN(DR, "primaryemail")) = "W" Then
                    strMsg = Replace(strMsg, "{Email}", Trim(FN(DR, "workemail")))
                Else
                    strMsg = Replace(strMsg, "{Email}", Trim(FN(DR, "email")))
                End If
                strMsg = Replace(strMsg, "{AppDate}", Trim(FN(DR, "applicationdate")))
                ' The routing user IDs are resolved through FUF with the connection string, while
                ' the ID placeholders keep the raw trimmed values.
                strMsg = Replace(strMsg, "{RouteFrom}", FUF("username", Trim(FN(DR, "routedby")), ConString))
                strMsg = Replace(strMsg, "{RouteFromID}", Trim(FN(DR, "routedby")))
                strMsg = Replace(strMsg, "{RouteTo}", FUF("username", Trim(FN(DR, "routeto")), ConString))
                strMsg = Replace(strMsg, "{RouteToID}", Trim(FN(DR, "routeto")))
                strMsg = Replace(strMsg, "{RouteDate}", Trim(FN(DR, "routedate")))
                strMsg = Replace(strMsg, "{RouteNote}", Trim(FN(DR, "comments")))
                strMsg = Replace(strMsg, "{ReqCode}", TU(FN(DR, "code")))
                ' Every requisition placeholder below runs its own lookups through CmdCon, whether
                ' or not the template contains that token. The supervisor and recruiter fields are
                ' each fetched twice, once for the name and once for the ID.
                strMsg = Replace(strMsg, "{ReqDescr}", FindReqFieldCon(FN(DR, "code"), "descr", CmdCon))
                strMsg = Replace(strMsg, "{Supervisor}", FUFCon("username", FindReqFieldCon(TU(FN(DR, "code")), "supervisor", CmdCon), CmdCon))
                strMsg = Replace(strMsg, "{SupervisorID}", FindReqFieldCon(TU(FN(DR, "code")), "supervisor", CmdCon))
                strMsg = Replace(strMsg, "{Recruiter}", FUFCon("username", FindReqFieldCon(TU(FN(DR, "code")), "recruiter", CmdCon), CmdCon))
                strMsg = Replace(strMsg, "{RecruiterID}", FindReqFieldCon(TU(FN(DR, "code")), "recruiter", CmdCon))
                ' Organization levels are passed to FD with codes O1 to O5, and the misc fields
                ' that follow use R1 to R20.
                strMsg = Replace(strMsg, "{ReqOrg1}", FD(FindReqFieldCon(TU(FN(DR, "code")), "olevel1", CmdCon), "O1", CmdCon))
                strMsg = Replace(strMsg, "{ReqOrg2}", FD(FindReqFieldCon(TU(FN(DR, "code")), "olevel2", CmdCon), "O2", CmdCon))
                strMsg = Replace(strMsg, "{ReqOrg3}", FD(FindReqFieldCon(TU(FN(DR, "code")), "olevel3", CmdCon), "O3", CmdCon))
                strMsg = Replace(strMsg, "{ReqOrg4}", FD(FindReqFieldCon(TU(FN(DR, "code")), "olevel4", CmdCon), "O4", CmdCon))
                strMsg = Replace(strMsg, "{ReqOrg5}", FD(FindReqFieldCon(TU(FN(DR, "code")), "olevel5", CmdCon), "O5", CmdCon))
                strMsg = Replace(strMsg, "{RMisc1}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc1", CmdCon), "R1", CmdCon))
                strMsg = Replace(strMsg, "{RMisc2}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc2", CmdCon), "R2", CmdCon))
                strMsg = Replace(strMsg, "{RMisc3}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc3", CmdCon), "R3", CmdCon))
                strMsg = Replace(strMsg, "{RMisc4}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc4", CmdCon), "R4", CmdCon))
                strMsg = Replace(strMsg, "{RMisc5}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc5", CmdCon), "R5", CmdCon))
                strMsg = Replace(strMsg, "{RMisc6}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc6", CmdCon), "R6", CmdCon))
                strMsg = Replace(strMsg, "{RMisc7}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc7", CmdCon), "R7", CmdCon))
                strMsg = Replace(strMsg, "{RMisc8}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc8", CmdCon), "R8", CmdCon))
                strMsg = Replace(strMsg, "{RMisc9}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc9", CmdCon), "R9", CmdCon))
                strMsg = Replace(strMsg, "{RMisc10}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc10", CmdCon), "R10", CmdCon))
                strMsg = Replace(strMsg, "{RMisc11}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc11", CmdCon), "R11", CmdCon))
                strMsg = Replace(strMsg, "{RMisc12}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc12", CmdCon), "R12", CmdCon))
                strMsg = Replace(strMsg, "{RMisc13}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc13", CmdCon), "R13", CmdCon))
                strMsg = Replace(strMsg, "{RMisc14}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc14", CmdCon), "R14", CmdCon))
                strMsg = Replace(strMsg, "{RMisc15}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc15", CmdCon), "R15", CmdCon))
                strMsg = Replace(strMsg, "{RMisc16}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc16", CmdCon), "R16", CmdCon))
                strMsg = Replace(strMsg, "{RMisc17}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc17", CmdCon), "R17", CmdCon))
                strMsg = Replace(strMsg, "{RMisc18}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc18", CmdCon), "R18", CmdCon))
                strMsg = Replace(strMsg, "{RMisc19}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc19", CmdCon), "R19", CmdCon))
                strMsg = Replace(strMsg, "{RMisc20}", FD(FindReqFieldCon(TU(FN(DR, "code")), "misc20", CmdCon), "R20", CmdCon))
                ' The date format is fixed as month/day/year. The T pattern for the time follows
                ' the current culture's long time format.
                strMsg = Replace(strMsg, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                strMsg = Replace(strMsg, "{CurTime}", TimeOfDay.ToString("T"))
                FinalMsg = strMsg
            Else
                ' The fallback uses the Applnum argument rather than the row, and it looks up the
                ' name through CmdCon because DR still holds myCon.
                FinalMsg = "Applicant Routing - " & FindApplicantName(Applnum, CmdCon)
            End If

        End If
        Finally
            ' The reader is closed before its connection. Closing a SqlConnection that never
            ' opened does not throw, so this is harmless when Open fails.
            If DR IsNot Nothing Then DR.Close()
            myCon.Close()
            CmdCon.Close()
        End Try
        ' Holds the empty string unless a routing row was found.
        Return FinalMsg
    End Function


End Class
