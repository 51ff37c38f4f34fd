' Builds the subject line for a requisition status email by filling a configured template with
' values from one requisition row. The template is read first, then the requisition and its status
' description are read through one connection, while a second open connection serves the code
' lookups made during token substitution. A blank template falls back to a fixed subject built
' from the code and description, and an unmatched requisition yields an empty string.
Partial Public Class AllCRFunctions

#Region "Email Functions"

    Public Shared Function ReqRecStatusEmailSubject(ByVal Req As String, ByVal ConString As String) As String
        Dim cmd As SqlClient.SqlCommand
        Dim cn As SqlClient.SqlConnection
        Dim dr As SqlClient.SqlDataReader
        Dim M As String
        ' The function name doubles as the return variable, so this empty value is what comes back
        ' when no requisition row is found.
        ReqRecStatusEmailSubject = ""

        M = FindSetupField("emailreqrecstatussubject", "setupsystem", ConString, "")

        cn = New SqlClient.SqlConnection(ConString)
        ' A second connection is needed because the reader keeps cn busy until it is closed, and
        ' the FD lookups below run while the reader is still open.
        Dim myConnection As New SqlClient.SqlConnection(ConString)

        cn.Open()
        myConnection.Open()

        ' The left outer join keeps the requisition even when no RS code row matches its status.
        ' Only the column side is trimmed and uppercased, so Req is compared exactly as passed.
        cmd = New SqlClient.SqlCommand("select r.code,r.descr,r.jobdesc,r.ksa,r.recruiter,r.supervisor,r.status,r.statusdate,r.opendate," &
                                       "r.dateneeded,r.jobtype,r.fromsalary,r.tosalary,r.salarygrade,r.whyopen,r.ftpt,r.direct,r.exempt," &
                                       "r.olevel1,r.olevel2,r.olevel3,r.olevel4,r.olevel5," &
                                       "r.misc1,r.misc2,r.misc3,r.misc4,r.misc5,r.misc6,r.misc7,r.misc8,r.misc9,r.misc10," &
                                       "r.misc11,r.misc12,r.misc13,r.misc14,r.misc15,r.misc16,r.misc17,r.misc18,r.misc19,r.misc20," &
                                       "ct.descr as StatusDesc from requisition r left outer join codetables ct on r.status=ct.code and ct.wtable='RS' " &
                                       "where rtrim(upper(r.code))=@Req", cn)
        ' A Nothing Req is sent as an empty string, so the parameter always carries a value.
        cmd.Parameters.AddWithValue("@Req", If(Req, ""))

        ' CloseConnection ties cn's lifetime to the reader, so closing dr later also closes cn.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

        If dr.HasRows = True Then
            ' Only the first matching row is read, even if several codes match.
            dr.Read()
            If Len(Trim(M)) > 0 Then

                ' Replace compares case-sensitively by default, so a token must match exactly.
                ' Tokens absent from the template leave M unchanged, and unlisted tokens stay in
                ' the subject as literal text.
                M = Replace(M, "{ReqCode}", TU(FN(dr, "code")))
                M = Replace(M, "{ReqDescr}", FN(dr, "descr"))
                M = Replace(M, "{Supervisor}", FUF("username", TU(FN(dr, "supervisor")), ConString))
                M = Replace(M, "{SupervisorID}", TU(FN(dr, "supervisor")))
                M = Replace(M, "{Recruiter}", FUF("username", TU(FN(dr, "recruiter")), ConString))
                M = Replace(M, "{RecruiterID}", TU(FN(dr, "recruiter")))
                M = Replace(M, "{ReqType}", FD(TU(FN(dr, "jobtype")), "RT", myConnection))
                M = Replace(M, "{ReqStatus}", FD(TU(FN(dr, "status")), "RS", myConnection))
                M = Replace(M, "{ReqStatusDate}", FN(dr, "statusdate"))
                M = Replace(M, "{ReqOpenDate}", FN(dr, "opendate"))
                M = Replace(M, "{DateNeeded}", FN(dr, "dateneeded"))
                M = Replace(M, "{SalGrade}", FD(FN(dr, "salarygrade"), "SG", myConnection))
                M = Replace(M, "{FromSal}", FN(dr, "fromsalary"))
                M = Replace(M, "{ToSal}", FN(dr, "tosalary"))
                M = Replace(M, "{WhyOpen}", FD(TU(FN(dr, "whyopen")), "WO", myConnection))
                M = Replace(M, "{FTPT}", FN(dr, "ftpt"))
                M = Replace(M, "{Direct}", FN(dr, "direct"))
                M = Replace(M, "{Exempt}", FN(dr, "exempt"))
                M = Replace(M, "{ReqOrg1}", FD(TU(FN(dr, "olevel1")), "O1", myConnection))
                M = Replace(M, "{ReqOrg2}", FD(TU(FN(dr, "olevel2")), "O2", myConnection))
                M = Replace(M, "{ReqOrg3}", FD(TU(FN(dr, "olevel3")), "O3", myConnection))
                M = Replace(M, "{ReqOrg4}", FD(TU(FN(dr, "olevel4")), "O4", myConnection))
                M = Replace(M, "{ReqOrg5}", FD(TU(FN(dr, "olevel5")), "O5", myConnection))
                ' The closing brace is part of each token, so "{RMisc1}" cannot match inside
                ' "{RMisc10}", and the order of these lines does not matter.
                M = Replace(M, "{RMisc1}", FD(TU(FN(dr, "misc1")), "R1", myConnection))
                M = Replace(M, "{RMisc2}", FD(TU(FN(dr, "misc2")), "R2", myConnection))
                M = Replace(M, "{RMisc3}", FD(TU(FN(dr, "misc3")), "R3", myConnection))
                M = Replace(M, "{RMisc4}", FD(TU(FN(dr, "misc4")), "R4", myConnection))
                M = Replace(M, "{RMisc5}", FD(TU(FN(dr, "misc5")), "R5", myConnection))
                M = Replace(M, "{RMisc6}", FD(TU(FN(dr, "misc6")), "R6", myConnection))
                M = Replace(M, "{RMisc7}", FD(TU(FN(dr, "misc7")), "R7", myConnection))
                M = Replace(M, "{RMisc8}", FD(TU(FN(dr, "misc8")), "R8", myConnection))
                M = Replace(M, "{RMisc9}", FD(TU(FN(dr, "misc9")), "R9", myConnection))
                M = Replace(M, "{RMisc10}", FD(TU(FN(dr, "misc10")), "R10", myConnection))
                M = Replace(M, "{RMisc11}", FD(TU(FN(dr, "misc11")), "R11", myConnection))
                M = Replace(M, "{RMisc12}", FD(TU(FN(dr, "misc12")), "R12", myConnection))
                M = Replace(M, "{RMisc13}", FD(TU(FN(dr, "misc13")), "R13", myConnection))
                M = Replace(M, "{RMisc14}", FD(TU(FN(dr, "misc14")), "R14", myConnection))
                M = Replace(M, "{RMisc15}", FD(TU(FN(dr, "misc15")), "R15", myConnection))
                M = Replace(M, "{RMisc16}", FD(TU(FN(dr, "misc16")), "R16", myConnection))
                M = Replace(M, "{RMisc17}", FD(TU(FN(dr, "misc17")), "R17", myConnection))
                M = Replace(M, "{RMisc18}", FD(TU(FN(dr, "misc18")), "R18", myConnection))
                M = Replace(M, "{RMisc19}", FD(TU(FN(dr, "misc19")), "R19", myConnection))
                M = Replace(M, "{RMisc20}", FD(TU(FN(dr, "misc20")), "R20", myConnection))
                ' The date is formatted as two-digit month, two-digit day and four-digit year,
                ' separated by slashes.
                M = Replace(M, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                ' The "T" specifier follows the current culture's long time pattern and shows the
                ' time only.
                M = Replace(M, "{CurTime}", TimeOfDay.ToString("T"))

                ReqRecStatusEmailSubject = M

            Else

                ' This is reached when the template is empty or whitespace only. The description
                ' comes from a separate lookup through ConString, not from the open reader.
                ReqRecStatusEmailSubject = "Requisition Approval - " & TU(Req) & ": " & FindReqField(TU(Req), "descr", ConString)

            End If

        End If
        dr.Close()

        ' cn is already closed by dr.Close through CloseConnection, so only the lookup connection
        ' needs closing here.
        myConnection.Close()

    End Function

#End Region

End Class
