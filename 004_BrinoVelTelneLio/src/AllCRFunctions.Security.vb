Imports System.Data.SqlClient

Partial Public Class AllCRFunctions


    ''' <summary>
    ''' Answers whether one requisition code is among the requisitions the user's login settings
    ''' allow. It opens its own connection from ConString and releases it in the Finally block. A
    ''' missing login row gives False, because every flag then stays "" and the filter matches
    ''' nothing.
    ''' </summary>
    Public Shared Function UserCanSeeReq(ByVal WhichUser As String, ByVal WhichReq As String, ByVal ConString As String) As Boolean
        '========================================================================================
        '==  This function determines if the user can see the given requisition			    ==
        '==  We will use the two part method, first we get a general idea then we will do the  ==
        '==  More specific*** check					        							==
        '========================================================================================
        Dim ReturnCode As Boolean
        ' Entries 0 to 4 hold login.availreqsorg1 to availreqsorg5, and they filter
        ' requisition.olevel1 to olevel5 in the same order.
        Dim ViewOrgs(4) As String
        Dim ViewAll, ViewRec, ViewHM, ViewCreated, ViewAppr, AdvSecClause As String
        Dim KeyCmd, KeyCmd2 As SqlCommand
        Dim KeyDR, KeyDR2 As SqlDataReader
        Dim KeyCon As SqlConnection
        Dim WhereClause As String

        ' Every value starts as "", so a user with no login row goes through the restricted branch
        ' with no rights granted.
        ReturnCode = False
        ViewOrgs(0) = ""
        ViewOrgs(1) = ""
        ViewOrgs(2) = ""
        ViewOrgs(3) = ""
        ViewOrgs(4) = ""
        ViewAll = ""
        ViewRec = ""
        ViewHM = ""
        ViewCreated = ""
        ViewAppr = ""
        AdvSecClause = ""

        ' The connection is opened before the Try, so a failed Open throws straight to the caller
        ' without reaching the Finally block.
        KeyCon = New SqlConnection(ConString)
        KeyCon.Open()
        Try


        ' Reads the user's requisition visibility settings. SQL right-trims and upper-cases the
        ' stored userid and compares it with TU(WhichUser).
        KeyCmd = New SqlCommand("select l.availreqsadvcrit,l.availreqsorg1,l.availreqsorg2,l.availreqsorg3,l.availreqsorg4,l.availreqsorg5, l.reqsecall,l.reqsecrec,l.reqsechm,l.reqsecapprover, l.reqseccreated from login l where rtrim(upper(l.userid))=@WhichUser", KeyCon)
        KeyCmd.Parameters.AddWithValue("@WhichUser", TU(WhichUser))
        KeyDR = KeyCmd.ExecuteReader()
        ' Only the first row is read. If several login rows share the user id, the rest are
        ' ignored.
        If KeyDR.HasRows Then
            KeyDR.Read()
            ViewOrgs(0) = TU(FN(KeyDR, "availreqsorg1"))
            ViewOrgs(1) = TU(FN(KeyDR, "availreqsorg2"))
            ViewOrgs(2) = TU(FN(KeyDR, "availreqsorg3"))
            ViewOrgs(3) = TU(FN(KeyDR, "availreqsorg4"))
            ViewOrgs(4) = TU(FN(KeyDR, "availreqsorg5"))
            ViewAll = TU(FN(KeyDR, "reqsecall"))
            ViewRec = TU(FN(KeyDR, "reqsecrec"))
            ViewHM = TU(FN(KeyDR, "reqsechm"))
            ViewCreated = TU(FN(KeyDR, "reqseccreated"))
            ViewAppr = TU(FN(KeyDR, "reqsecapprover"))
            AdvSecClause = TU(FN(KeyDR, "availreqsadvcrit"))
        End If
        ' The reader is closed before the second command runs on the same connection. Without
        ' multiple active result sets, SqlClient refuses a new command while a reader is open.
        KeyDR.Close()
        WhereClause = ""
        ' When reqsecall is "Y", WhereClause stays "" and the second query returns every
        ' requisition code.
        If TU(ViewAll) <> "Y" Then
            'Since we already know he cant see everything, we check him for specific levels here
            WhereClause = " and (1=2 "
            ' The recruiter, supervisor and createdby columns are compared with @WhichUser
            ' directly, without the rtrim/upper applied to login.userid.
            If TU(ViewRec) = "Y" Then WhereClause = WhereClause & " or requisition.recruiter=@WhichUser "
            If TU(ViewHM) = "Y" Then WhereClause = WhereClause & " or requisition.supervisor=@WhichUser "
            If TU(ViewCreated) = "Y" Then WhereClause = WhereClause & " or requisition.createdby=@WhichUser "
            ' Grants the requisition when at least one reqapproval row for that requisition code
            ' has the user in approvalname, compared right-trimmed and upper-cased.
            If TU(ViewAppr) = "Y" Then WhereClause = WhereClause & " or (select count(*) from reqapproval ReqSecApprover inner join requisition ReqSecReq on ReqSecApprover.code=ReqSecReq.code where rtrim(upper(ReqSecApprover.approvalname))=@WhichUser and ReqSecApprover.code=requisition.code)>0 "
            ' An org list is used only when it is non-empty and contains a comma. A single value
            ' with no comma, such as "SALES", adds nothing.
            If (Len(TU(ViewOrgs(0))) > 0) And (InStr(TU(ViewOrgs(0)), ",") > 0) Then
                ' With exactly one comma, only the text before it becomes an equality test. For
                ' example, "SALES," compares olevel1 with "SALES", passed through FQ.
                If CountCommas(TU(ViewOrgs(0))) = 1 Then
                    WhereClause = WhereClause & " or requisition.olevel1='" & FQ(Microsoft.VisualBasic.Left(TU(ViewOrgs(0)), InStr(TU(ViewOrgs(0)), ",") - 1)) & "' "
                Else
                    ' Several commas build an IN list, and each entry must end with a comma.
                    ' "A,B,C" yields ('A','B') because the loop stops once no comma remains, while
                    ' "A,B,C," yields ('A','B','C').
                    WhereClause = WhereClause & " or requisition.olevel1 in ("
                    Dim ProcessStr As String
                    Dim ProcessLoop As Integer
                    ProcessStr = TU(ViewOrgs(0))
                    ProcessLoop = 0
                    Do While InStr(ProcessStr, ",") <> 0
                        ' The first entry has no leading comma and later entries are prefixed with
                        ' one, which keeps the IN list well formed.
                        If ProcessLoop <= 0 Then
                            WhereClause = WhereClause & "'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        Else
                            WhereClause = WhereClause & ",'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        End If
                        ' Drops the entry just used and its comma, then trims the rest. Mid keeps
                        ' at most 100000 characters.
                        ProcessStr = Trim(Microsoft.VisualBasic.Mid(ProcessStr, InStr(ProcessStr, ",") + 1, 100000))
                        ProcessLoop = ProcessLoop + 1
                    Loop
                    WhereClause = WhereClause & ") "
                End If
            End If
            ' Same parsing as the olevel1 block, applied to availreqsorg2 and requisition.olevel2.
            ' The blocks for levels 3 to 5 repeat it, so a change to one must be made in all five.
            If (Len(TU(ViewOrgs(1))) > 0) And (InStr(TU(ViewOrgs(1)), ",") > 0) Then
                If CountCommas(TU(ViewOrgs(1))) = 1 Then
                    WhereClause = WhereClause & " or requisition.olevel2='" & FQ(Microsoft.VisualBasic.Left(TU(ViewOrgs(1)), InStr(TU(ViewOrgs(1)), ",") - 1)) & "' "
                Else
                    WhereClause = WhereClause & " or requisition.olevel2 in ("
                    Dim ProcessStr As String
                    Dim ProcessLoop As Integer
                    ProcessStr = TU(ViewOrgs(1))
                    ProcessLoop = 0
                    Do While InStr(ProcessStr, ",") <> 0
                        If ProcessLoop <= 0 Then
                            WhereClause = WhereClause & "'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        Else
                            WhereClause = WhereClause & ",'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        End If
                        ProcessStr = Trim(Microsoft.VisualBasic.Mid(ProcessStr, InStr(ProcessStr, ",") + 1, 100000))
                        ProcessLoop = ProcessLoop + 1
                    Loop
                    WhereClause = WhereClause & ") "
                End If
            End If
            If (Len(TU(ViewOrgs(2))) > 0) And (InStr(TU(ViewOrgs(2)), ",") > 0) Then
                If CountCommas(TU(ViewOrgs(2))) = 1 Then
                    WhereClause = WhereClause & " or requisition.olevel3='" & FQ(Microsoft.VisualBasic.Left(TU(ViewOrgs(2)), InStr(TU(ViewOrgs(2)), ",") - 1)) & "' "
                Else
                    WhereClause = WhereClause & " or requisition.olevel3 in ("
                    Dim ProcessStr As String
                    Dim ProcessLoop As Integer
                    ProcessStr = TU(ViewOrgs(2))
                    ProcessLoop = 0
                    Do While InStr(ProcessStr, ",") <> 0
                        If ProcessLoop <= 0 Then
                            WhereClause = WhereClause & "'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        Else
                            WhereClause = WhereClause & ",'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        End If
                        ProcessStr = Trim(Microsoft.VisualBasic.Mid(ProcessStr, InStr(ProcessStr, ",") + 1, 100000))
                        ProcessLoop = ProcessLoop + 1
                    Loop
                    WhereClause = WhereClause & ") "
                End If
            End If
            If (Len(TU(ViewOrgs(3))) > 0) And (InStr(TU(ViewOrgs(3)), ",") > 0) Then
                If CountCommas(TU(ViewOrgs(3))) = 1 Then
                    WhereClause = WhereClause & " or requisition.olevel4='" & FQ(Microsoft.VisualBasic.Left(TU(ViewOrgs(3)), InStr(TU(ViewOrgs(3)), ",") - 1)) & "' "
                Else
                    WhereClause = WhereClause & " or requisition.olevel4 in ("
                    Dim ProcessStr As String
                    Dim ProcessLoop As Integer
                    ProcessStr = TU(ViewOrgs(3))
                    ProcessLoop = 0
                    Do While InStr(ProcessStr, ",") <> 0
                        If ProcessLoop <= 0 Then
                            WhereClause = WhereClause & "'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        Else
                            WhereClause = WhereClause & ",'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        End If
                        ProcessStr = Trim(Microsoft.VisualBasic.Mid(ProcessStr, InStr(ProcessStr, ",") + 1, 100000))
                        ProcessLoop = ProcessLoop + 1
                    Loop
                    WhereClause = WhereClause & ") "
                End If
            End If
            If (Len(TU(ViewOrgs(4))) > 0) And (InStr(TU(ViewOrgs(4)), ",") > 0) Then
                If CountCommas(TU(ViewOrgs(4))) = 1 Then
                    WhereClause = WhereClause & " or requisition.olevel5='" & FQ(Microsoft.VisualBasic.Left(TU(ViewOrgs(4)), InStr(TU(ViewOrgs(4)), ",") - 1)) & "' "
                Else
                    WhereClause = WhereClause & " or requisition.olevel5 in ("
                    Dim ProcessStr As String
                    Dim ProcessLoop As Integer
                    ProcessStr = TU(ViewOrgs(4))
                    ProcessLoop = 0
                    Do While InStr(ProcessStr, ",") <> 0
                        If ProcessLoop <= 0 Then
                            WhereClause = WhereClause & "'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        Else
                            WhereClause = WhereClause & ",'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        End If
                        ProcessStr = Trim(Microsoft.VisualBasic.Mid(ProcessStr, InStr(ProcessStr, ",") + 1, 100000))
                        ProcessLoop = ProcessLoop + 1
                    Loop
                    WhereClause = WhereClause & ") "
                End If
            End If
            ' The advanced criterion from login.availreqsadvcrit is appended as SQL text after "
            ' or ". It must be a complete boolean expression that may refer to the requisition
            ' table.
            If Len(Trim(AdvSecClause)) > 0 Then
                WhereClause = WhereClause & " or " & AdvSecClause
            End If
            ' Closes the parenthesis opened with "1=2", so all OR terms stay grouped under one
            ' AND.
            WhereClause = WhereClause & ") "
        End If
        ' "where 1=1" lets WhereClause be appended whether it is empty or starts with " and ".
        KeyCmd2 = New SqlCommand("select code from requisition where 1=1 " & WhereClause, KeyCon)
        ' The parameter is added in every case, whichever terms the clause ended up containing.
        KeyCmd2.Parameters.AddWithValue("@WhichUser", TU(WhichUser))
        ' CloseConnection makes closing KeyDR2 close KeyCon as well.
        KeyDR2 = KeyCmd2.ExecuteReader(CommandBehavior.CloseConnection)
        ' No rows means the filter permits no requisition at all, so the result stays False.
        If KeyDR2.HasRows Then
            Do While KeyDR2.Read()
                ' The match against WhichReq happens in code by scanning the permitted codes, and
                ' the loop stops at the first equal code. With reqsecall "Y", rows are read from
                ' the whole requisition table until the code turns up.
                If TU(FN(KeyDR2, "code")) = TU(WhichReq) Then
                    ReturnCode = True
                    Exit Do
                End If
            Loop
        Else
            ReturnCode = False
        End If
        ' Because of CloseConnection, this also closes the connection.
        KeyDR2.Close()
        UserCanSeeReq = ReturnCode
        Finally
            ' Runs even when a query throws. Closing a SqlConnection that is already closed raises
            ' no error.
            KeyCon.Close()
        End Try
    End Function



    ''' <summary>
    ''' Applies the same rules as UserCanSeeReq, but on the caller's connection, which it never
    ''' opens or closes. The caller must pass an open connection with no other reader active on it.
    ''' </summary>
    Public Shared Function UserCanSeeReqCon(ByVal WhichUser As String, ByVal WhichReq As String, ByRef con As SqlConnection) As Boolean
        '========================================================================================
        '==  This function determines if the user can see the given requisition			    ==
        '==  We will use the two part method, first we get a general idea then we will do the  ==
        '==  More specific*** check					        							==
        '========================================================================================
        Dim ReturnCode As Boolean
        Dim ViewOrgs(4) As String
        Dim ViewAll, ViewRec, ViewHM, ViewCreated, ViewAppr, AdvSecClause As String
        Dim KeyCmd, KeyCmd2 As SqlCommand
        Dim KeyDR, KeyDR2 As SqlDataReader

        Dim WhereClause As String

        ReturnCode = False
        ViewOrgs(0) = ""
        ViewOrgs(1) = ""
        ViewOrgs(2) = ""
        ViewOrgs(3) = ""
        ViewOrgs(4) = ""
        ViewAll = ""
        ViewRec = ""
        ViewHM = ""
        ViewCreated = ""
        ViewAppr = ""
        AdvSecClause = ""


        ' Same login query as in UserCanSeeReq. Keep the two in step when columns change.
        KeyCmd = New SqlCommand("select l.availreqsadvcrit,l.availreqsorg1,l.availreqsorg2,l.availreqsorg3,l.availreqsorg4,l.availreqsorg5, l.reqsecall,l.reqsecrec,l.reqsechm,l.reqsecapprover, l.reqseccreated from login l where rtrim(upper(l.userid))=@WhichUser", con)
        KeyCmd.Parameters.AddWithValue("@WhichUser", TU(WhichUser))
        KeyDR = KeyCmd.ExecuteReader()
        If KeyDR.HasRows Then
            KeyDR.Read()
            ViewOrgs(0) = TU(FN(KeyDR, "availreqsorg1"))
            ViewOrgs(1) = TU(FN(KeyDR, "availreqsorg2"))
            ViewOrgs(2) = TU(FN(KeyDR, "availreqsorg3"))
            ViewOrgs(3) = TU(FN(KeyDR, "availreqsorg4"))
            ViewOrgs(4) = TU(FN(KeyDR, "availreqsorg5"))
            ViewAll = TU(FN(KeyDR, "reqsecall"))
            ViewRec = TU(FN(KeyDR, "reqsecrec"))
            ViewHM = TU(FN(KeyDR, "reqsechm"))
            ViewCreated = TU(FN(KeyDR, "reqseccreated"))
            ViewAppr = TU(FN(KeyDR, "reqsecapprover"))
            AdvSecClause = TU(FN(KeyDR, "availreqsadvcrit"))
        End If
        KeyDR.Close()
        WhereClause = ""
        ' From here the clause is built exactly as in UserCanSeeReq, with the same comma rules for
        ' the five org lists.
        If TU(ViewAll) <> "Y" Then
            'Since we already know he cant see everything, we check him for specific levels here
            WhereClause = " and (1=2 "
            If TU(ViewRec) = "Y" Then WhereClause = WhereClause & " or requisition.recruiter=@WhichUser "
            If TU(ViewHM) = "Y" Then WhereClause = WhereClause & " or requisition.supervisor=@WhichUser "
            If TU(ViewCreated) = "Y" Then WhereClause = WhereClause & " or requisition.createdby=@WhichUser "
            If TU(ViewAppr) = "Y" Then WhereClause = WhereClause & " or (select count(*) from reqapproval ReqSecApprover inner join requisition ReqSecReq on ReqSecApprover.code=ReqSecReq.code where rtrim(upper(ReqSecApprover.approvalname))=@WhichUser and ReqSecApprover.code=requisition.code)>0 "
            If (Len(TU(ViewOrgs(0))) > 0) And (InStr(TU(ViewOrgs(0)), ",") > 0) Then
                If CountCommas(TU(ViewOrgs(0))) = 1 Then
                    WhereClause = WhereClause & " or requisition.olevel1='" & FQ(Microsoft.VisualBasic.Left(TU(ViewOrgs(0)), InStr(TU(ViewOrgs(0)), ",") - 1)) & "' "
                Else
                    WhereClause = WhereClause & " or requisition.olevel1 in ("
                    Dim ProcessStr As String
                    Dim ProcessLoop As Integer
                    ProcessStr = TU(ViewOrgs(0))
                    ProcessLoop = 0
                    Do While InStr(ProcessStr, ",") <> 0
                        If ProcessLoop <= 0 Then
                            WhereClause = WhereClause & "'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        Else
                            WhereClause = WhereClause & ",'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        End If
                        ProcessStr = Trim(Microsoft.VisualBasic.Mid(ProcessStr, InStr(ProcessStr, ",") + 1, 100000))
                        ProcessLoop = ProcessLoop + 1
                    Loop
                    WhereClause = WhereClause & ") "
                End If
            End If
            If (Len(TU(ViewOrgs(1))) > 0) And (InStr(TU(ViewOrgs(1)), ",") > 0) Then
                If CountCommas(TU(ViewOrgs(1))) = 1 Then
                    WhereClause = WhereClause & " or requisition.olevel2='" & FQ(Microsoft.VisualBasic.Left(TU(ViewOrgs(1)), InStr(TU(ViewOrgs(1)), ",") - 1)) & "' "
                Else
                    WhereClause = WhereClause & " or requisition.olevel2 in ("
                    Dim ProcessStr As String
                    Dim ProcessLoop As Integer
                    ProcessStr = TU(ViewOrgs(1))
                    ProcessLoop = 0
                    Do While InStr(ProcessStr, ",") <> 0
                        If ProcessLoop <= 0 Then
                            WhereClause = WhereClause & "'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        Else
                            WhereClause = WhereClause & ",'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        End If
                        ProcessStr = Trim(Microsoft.VisualBasic.Mid(ProcessStr, InStr(ProcessStr, ",") + 1, 100000))
                        ProcessLoop = ProcessLoop + 1
                    Loop
                    WhereClause = WhereClause & ") "
                End If
            End If
            If (Len(TU(ViewOrgs(2))) > 0) And (InStr(TU(ViewOrgs(2)), ",") > 0) Then
                If CountCommas(TU(ViewOrgs(2))) = 1 Then
                    WhereClause = WhereClause & " or requisition.olevel3='" & FQ(Microsoft.VisualBasic.Left(TU(ViewOrgs(2)), InStr(TU(ViewOrgs(2)), ",") - 1)) & "' "
                Else
                    WhereClause = WhereClause & " or requisition.olevel3 in ("
                    Dim ProcessStr As String
                    Dim ProcessLoop As Integer
                    ProcessStr = TU(ViewOrgs(2))
                    ProcessLoop = 0
                    Do While InStr(ProcessStr, ",") <> 0
                        If ProcessLoop <= 0 Then
                            WhereClause = WhereClause & "'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        Else
                            WhereClause = WhereClause & ",'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        End If
                        ProcessStr = Trim(Microsoft.VisualBasic.Mid(ProcessStr, InStr(ProcessStr, ",") + 1, 100000))
                        ProcessLoop = ProcessLoop + 1
                    Loop
                    WhereClause = WhereClause & ") "
                End If
            End If
            If (Len(TU(ViewOrgs(3))) > 0) And (InStr(TU(ViewOrgs(3)), ",") > 0) Then
                If CountCommas(TU(ViewOrgs(3))) = 1 Then
                    WhereClause = WhereClause & " or requisition.olevel4='" & FQ(Microsoft.VisualBasic.Left(TU(ViewOrgs(3)), InStr(TU(ViewOrgs(3)), ",") - 1)) & "' "
                Else
                    WhereClause = WhereClause & " or requisition.olevel4 in ("
                    Dim ProcessStr As String
                    Dim ProcessLoop As Integer
                    ProcessStr = TU(ViewOrgs(3))
                    ProcessLoop = 0
                    Do While InStr(ProcessStr, ",") <> 0
                        If ProcessLoop <= 0 Then
                            WhereClause = WhereClause & "'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        Else
                            WhereClause = WhereClause & ",'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        End If
                        ProcessStr = Trim(Microsoft.VisualBasic.Mid(ProcessStr, InStr(ProcessStr, ",") + 1, 100000))
                        ProcessLoop = ProcessLoop + 1
                    Loop
                    WhereClause = WhereClause & ") "
                End If
            End If
            If (Len(TU(ViewOrgs(4))) > 0) And (InStr(TU(ViewOrgs(4)), ",") > 0) Then
                If CountCommas(TU(ViewOrgs(4))) = 1 Then
                    WhereClause = WhereClause & " or requisition.olevel5='" & FQ(Microsoft.VisualBasic.Left(TU(ViewOrgs(4)), InStr(TU(ViewOrgs(4)), ",") - 1)) & "' "
                Else
                    WhereClause = WhereClause & " or requisition.olevel5 in ("
                    Dim ProcessStr As String
                    Dim ProcessLoop As Integer
                    ProcessStr = TU(ViewOrgs(4))
                    ProcessLoop = 0
                    Do While InStr(ProcessStr, ",") <> 0
                        If ProcessLoop <= 0 Then
                            WhereClause = WhereClause & "'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        Else
                            WhereClause = WhereClause & ",'" & FQ(TU(Microsoft.VisualBasic.Left(ProcessStr, InStr(ProcessStr, ",") - 1))) & "'"
                        End If
                        ProcessStr = Trim(Microsoft.VisualBasic.Mid(ProcessStr, InStr(ProcessStr, ",") + 1, 100000))
                        ProcessLoop = ProcessLoop + 1
                    Loop
                    WhereClause = WhereClause & ") "
                End If
            End If
            If Len(Trim(AdvSecClause)) > 0 Then
                WhereClause = WhereClause & " or " & AdvSecClause
            End If
            WhereClause = WhereClause & ") "
        End If
        ' Same permitted-code scan as in UserCanSeeReq.
        KeyCmd2 = New SqlCommand("select code from requisition where 1=1 " & WhereClause, con)
        KeyCmd2.Parameters.AddWithValue("@WhichUser", TU(WhichUser))
        ' No CloseConnection here, so closing this reader leaves the caller's connection open for
        ' further use.
        KeyDR2 = KeyCmd2.ExecuteReader()
        If KeyDR2.HasRows Then
            Do While KeyDR2.Read()
                If TU(FN(KeyDR2, "code")) = TU(WhichReq) Then
                    ReturnCode = True
                    Exit Do
                End If
            Loop
        Else
            ReturnCode = False
        End If
        KeyDR2.Close()
        ' False when no permitted code equals WhichReq, including when nothing is permitted.
        UserCanSeeReqCon = ReturnCode
    End Function


    Public Shared Function UserCanSeeApp(ByVal WhichApp As String, ByVal WhichUser As String, ByVal ConString As String, ByVal ReqString As String, ByVal WhichType As String) As Boolean
        '========================================================================================
        '==  This function determines if the user can see the given applicant			    ==
        '==  We will use the two part method, first we get a general idea then we will do the  ==
        '==  More specific*** check					        							==
        '========================================================================================
        Dim ReturnCode As Boolean
        ' These flags are stored as read and compared only through TU. The advanced criterion is
        ' appended unchanged, not passed through TU as in the requisition functions.
        Dim AdvSecClause, ViewAll, ReqSec, InvSec, LOISec, RouteSec As String
        Dim KeyCmd As SqlCommand
        Dim KeyDR As SqlDataReader
        Dim KeyCon As SqlConnection
        Dim WhereClause As String

        Dim KeyCmd2 As SqlCommand
        Dim KeyDR2 As SqlDataReader


        ReturnCode = False
        AdvSecClause = ""
        ViewAll = ""
        ReqSec = ""
        InvSec = ""
        RouteSec = ""
        LOISec = ""


        ' As in UserCanSeeReq, the connection is opened before the Try, so a failed Open bypasses
        ' the Finally.
        KeyCon = New SqlConnection(ConString)
        KeyCon.Open()
        Try

        ' Reads the applicant visibility settings from the user's login row. A missing row leaves
        ' every flag "", and the filter then matches no applicant.
        KeyCmd = New SqlCommand("select l.availappsadvcrit,l.appsecall, l.appsecreq, l.appsecinvite, l.appsecroute, l.appsecoffer from login l where rtrim(upper(l.userid))=@WhichUser", KeyCon)
        KeyCmd.Parameters.AddWithValue("@WhichUser", TU(WhichUser))
        KeyDR = KeyCmd.ExecuteReader()
        If KeyDR.HasRows Then
            KeyDR.Read()
            AdvSecClause = FN(KeyDR, "availappsadvcrit")
            ViewAll = FN(KeyDR, "appsecall")
            ReqSec = FN(KeyDR, "appsecreq")
            InvSec = FN(KeyDR, "appsecinvite")
            RouteSec = FN(KeyDR, "appsecroute")
            LOISec = FN(KeyDR, "appsecoffer")
        End If
        KeyDR.Close()
        WhereClause = ""
        ' Full access returns True at once. The connection is closed here and again by the
        ' Finally, which raises no error.
        If TU(ViewAll) = "Y" Then
            ReturnCode = True
            KeyCon.Close()
        Else
            ' Same always-false seed as the requisition filter. Each granted right adds one " or "
            ' subquery.
            WhereClause = " and (1=2 "
            ' Grants the applicant when any requisition linked through appreq.reqcode passes
            ' ReqString. The Replace points "requisition." at the AppSecReq alias, so " and
            ' requisition.recruiter='X'" becomes " and AppSecReq.recruiter='X'". ReqString follows
            ' the applnum test directly, so it must be empty or begin with a connector such as "
            ' and ".
            If TU(ReqSec) = "Y" Then WhereClause = WhereClause & " or (select count(*) from appreq AppSecAR inner join requisition AppSecReq on AppSecAR.reqcode=AppSecReq.code where AppSecAR.applnum=applicant.applnum " & Replace(ReqString, "requisition.", "AppSecReq.") & ")>0 "
            ' The invite, routing and offer terms each count rows for this applicant whose person
            ' column (tosee, routeto, approver), right-trimmed and upper-cased, equals @WhichUser.
            If TU(InvSec) = "Y" Then WhereClause = WhereClause & " or (select count(*) from invite AppSecInvite inner join applicant AppSecInviteApp on AppSecInvite.applnum=AppSecInviteApp.applnum where rtrim(upper(AppSecInvite.tosee))=@WhichUser and AppSecInvite.applnum=applicant.applnum)>0 "
            If TU(RouteSec) = "Y" Then WhereClause = WhereClause & " or (select count(*) from routing AppSecRoute inner join applicant AppSecRouteApp on AppSecRoute.applnum=AppSecRouteApp.applnum where rtrim(upper(AppSecRoute.routeto))=@WhichUser and AppSecRoute.applnum=applicant.applnum)>0 "
            If TU(LOISec) = "Y" Then WhereClause = WhereClause & " or (select count(*) from offerletterapprovals AppSecOffer inner join applicant AppSecOfferApp on AppSecOffer.applnum=AppSecOfferApp.applnum where rtrim(upper(AppSecOffer.approver))=@WhichUser and AppSecOffer.applnum=applicant.applnum)>0 "
            ' Appended as SQL text after " or ". It must be a complete condition that may refer to
            ' the applicant table.
            If Len(Trim(AdvSecClause)) > 0 Then
                WhereClause = WhereClause & " or " & AdvSecClause
            End If
            WhereClause = WhereClause & ") "
            ' The applnum test is ANDed with the grouped permission terms, so at most this one
            ' applicant's rows can come back.
            KeyCmd2 = New SqlCommand("select applnum from applicant where applnum=@WhichApp " & WhereClause, KeyCon)
            KeyCmd2.Parameters.AddWithValue("@WhichApp", WhichApp)
            KeyCmd2.Parameters.AddWithValue("@WhichUser", TU(WhichUser))
            ' CloseConnection ties the connection to KeyDR2, so closing the reader below also
            ' closes KeyCon.
            KeyDR2 = KeyCmd2.ExecuteReader(CommandBehavior.CloseConnection)
            ' Visibility depends only on whether a row exists. The applnum value itself is never
            ' read.
            If KeyDR2.HasRows Then
                ReturnCode = True
            Else
                ReturnCode = False
            End If
            KeyDR2.Close()
        End If
        UserCanSeeApp = ReturnCode
        Finally
            ' Closes the connection when a query throws, and also after both the full-access and
            ' filtered paths.
            KeyCon.Close()
        End Try
    End Function

End Class
