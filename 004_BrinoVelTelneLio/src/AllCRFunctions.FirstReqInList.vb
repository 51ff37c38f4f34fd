Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports TSHAK.Components

Partial Public Class AllCRFunctions


    ''' <summary>
    ''' Answers whether WhichReq is the first code in the user's requisition list. It rebuilds the
    ''' list query from the user's stored availability settings and from ReqDef, runs it, and
    ''' compares the first code returned with WhichReq, both trimmed and upper-cased. An empty list
    ''' gives False.
    ''' </summary>
    Public Shared Function IsFirstReqInList(ByVal WhichReq As String, ByVal ConString As String, ByVal ReqDef As String, ByVal WhichUser As String) As Boolean
        Dim da As SqlDataReader
        Dim scrapp, scrca, scrch, scra, scr, sserch As String
        Dim IsIt As Boolean
        Dim i As Integer
        Dim s4 As String
        Dim ssort, sele As String
        Dim what1, lev1, lev2, lev3, lev4, lev5, advcr As String
        Dim prms As New System.Collections.Generic.Dictionary(Of String, String)
        IsIt = False
        ' Each value is the user's setting for that login column as returned by FUF, upper-cased
        ' and trimmed.
        what1 = TU(FUF("availreqs", WhichUser, ConString))
        lev1 = TU(FUF("availreqsorg1", WhichUser, ConString))
        lev2 = TU(FUF("availreqsorg2", WhichUser, ConString))
        lev3 = TU(FUF("availreqsorg3", WhichUser, ConString))
        lev4 = TU(FUF("availreqsorg4", WhichUser, ConString))
        lev5 = TU(FUF("availreqsorg5", WhichUser, ConString))
        advcr = TU(FUF("availreqsadvcrit", WhichUser, ConString))

        scr = ""
        ' availreqs picks the ownership filter. A adds none; S limits the list to rows whose
        ' supervisor is the user; R limits it to rows whose recruiter is the user; B accepts
        ' either. Any other value also adds no filter.
        Select Case TU(what1)
            Case "A"
                scr = ""
            Case "S"
                scr = " and rtrim(upper(supervisor))=@WhichUser "
            Case "R"
                scr = " and rtrim(upper(recruiter))=@WhichUser "
            Case "B"
                scr = " and (rtrim(upper(recruiter))=@WhichUser or rtrim(upper(supervisor))=@WhichUser)"
        End Select

        ' An org level filters only when its stored list contains a comma. With one comma, the
        ' text before it is used, so 'X,' and 'X,Y' both give olevel1=@p0 holding 'X'. With more
        ' commas, each comma-terminated item goes into an in (...) list, so 'X,Y,Z,' gives three
        ' parameters. Text after the last comma is ignored.
        If Len(TU(lev1)) > 0 And InStr(TU(lev1), ",", CompareMethod.Binary) > 0 Then
            If CountCommas(TU(lev1)) = 1 Then
                scr = scr & " and olevel1=" & AddQueryValue(prms, Microsoft.VisualBasic.Left(TU(lev1), InStr(TU(lev1), ",", CompareMethod.Binary) - 1)) & " "
            Else
                scr = scr & " and olevel1 in ("
                s4 = TU(lev1)
                i = 0
                ' Each pass takes the text before the first comma of s4 and then drops that text
                ' with its comma, so the loop runs once per comma.
                Do While InStr(s4, ",", CompareMethod.Binary) <> 0
                    If i <= 0 Then
                        scr = scr & AddQueryValue(prms, TU(Microsoft.VisualBasic.Left(s4, InStr(s4, ",", CompareMethod.Binary) - 1)))
                    Else
                        scr = scr & "," & AddQueryValue(prms, TU(Microsoft.VisualBasic.Left(s4, InStr(s4, ",", CompareMethod.Binary) - 1)))
                    End If
                    s4 = Trim(Microsoft.VisualBasic.Mid(s4, InStr(s4, ",", CompareMethod.Binary) + 1, 100000))
                    i = i + 1
                Loop
                scr = scr & ") "
            End If

        End If

        ' Same rule for olevel2. Parameter names keep counting across levels, so they never clash.
        If Len(TU(lev2)) > 0 And InStr(TU(lev2), ",", CompareMethod.Binary) > 0 Then
            If CountCommas(TU(lev2)) = 1 Then
                scr = scr & " and olevel2=" & AddQueryValue(prms, Microsoft.VisualBasic.Left(TU(lev2), InStr(TU(lev2), ",", CompareMethod.Binary) - 1)) & " "
            Else
                scr = scr & " and olevel2 in ("
                s4 = TU(lev2)
                i = 0
                Do While InStr(s4, ",", CompareMethod.Binary) <> 0
                    If i <= 0 Then
                        scr = scr & AddQueryValue(prms, TU(Microsoft.VisualBasic.Left(s4, InStr(s4, ",", CompareMethod.Binary) - 1)))
                    Else
                        scr = scr & "," & AddQueryValue(prms, TU(Microsoft.VisualBasic.Left(s4, InStr(s4, ",", CompareMethod.Binary) - 1)))
                    End If
                    s4 = Trim(Microsoft.VisualBasic.Mid(s4, InStr(s4, ",", CompareMethod.Binary) + 1, 100000))
                    i = i + 1
                Loop
                scr = scr & ") "
            End If
        End If

        If Len(TU(lev3)) > 0 And InStr(TU(lev3), ",", CompareMethod.Binary) > 0 Then
            If CountCommas(TU(lev3)) = 1 Then
                scr = scr & " and olevel3=" & AddQueryValue(prms, Microsoft.VisualBasic.Left(TU(lev3), InStr(TU(lev3), ",", CompareMethod.Binary) - 1)) & " "
            Else
                scr = scr & " and olevel3 in ("
                s4 = TU(lev3)
                i = 0
                Do While InStr(s4, ",", CompareMethod.Binary) <> 0
                    If i <= 0 Then
                        scr = scr & AddQueryValue(prms, TU(Microsoft.VisualBasic.Left(s4, InStr(s4, ",", CompareMethod.Binary) - 1)))
                    Else
                        scr = scr & "," & AddQueryValue(prms, TU(Microsoft.VisualBasic.Left(s4, InStr(s4, ",", CompareMethod.Binary) - 1)))
                    End If
                    s4 = Trim(Microsoft.VisualBasic.Mid(s4, InStr(s4, ",", CompareMethod.Binary) + 1, 100000))
                    i = i + 1
                Loop
                scr = scr & ") "
            End If
        End If

        If Len(TU(lev4)) > 0 And InStr(TU(lev4), ",", CompareMethod.Binary) > 0 Then
            If CountCommas(TU(lev4)) = 1 Then
                scr = scr & " and olevel4=" & AddQueryValue(prms, Microsoft.VisualBasic.Left(TU(lev4), InStr(TU(lev4), ",", CompareMethod.Binary) - 1)) & " "
            Else
                scr = scr & " and olevel4 in ("
                s4 = TU(lev4)
                i = 0
                Do While InStr(s4, ",", CompareMethod.Binary) <> 0
                    If i <= 0 Then
                        scr = scr & AddQueryValue(prms, TU(Microsoft.VisualBasic.Left(s4, InStr(s4, ",", CompareMethod.Binary) - 1)))
                    Else
                        scr = scr & "," & AddQueryValue(prms, TU(Microsoft.VisualBasic.Left(s4, InStr(s4, ",", CompareMethod.Binary) - 1)))
                    End If
                    s4 = Trim(Microsoft.VisualBasic.Mid(s4, InStr(s4, ",", CompareMethod.Binary) + 1, 100000))
                    i = i + 1
                Loop
                scr = scr & ") "
            End If
        End If

        If Len(TU(lev5)) > 0 And InStr(TU(lev5), ",", CompareMethod.Binary) > 0 Then
            If CountCommas(TU(lev5)) = 1 Then
                scr = scr & " and olevel5=" & AddQueryValue(prms, Microsoft.VisualBasic.Left(TU(lev5), InStr(TU(lev5), ",", CompareMethod.Binary) - 1)) & " "
            Else
                scr = scr & " and olevel5 in ("
                s4 = TU(lev5)
                i = 0
                Do While InStr(s4, ",", CompareMethod.Binary) <> 0
                    If i <= 0 Then
                        scr = scr & AddQueryValue(prms, TU(Microsoft.VisualBasic.Left(s4, InStr(s4, ",", CompareMethod.Binary) - 1)))
                    Else
                        scr = scr & "," & AddQueryValue(prms, TU(Microsoft.VisualBasic.Left(s4, InStr(s4, ",", CompareMethod.Binary) - 1)))
                    End If
                    s4 = Trim(Microsoft.VisualBasic.Mid(s4, InStr(s4, ",", CompareMethod.Binary) + 1, 100000))
                    i = i + 1
                Loop
                scr = scr & ") "
            End If
        End If

        ' The stored advanced criterion is appended as SQL text after an extra 'and', with any
        ' 'requisition.' qualifier removed case-insensitively so column references are left bare.
        If Len(Trim(advcr)) > 0 Then
            scr = scr & " and " & Replace(advcr, "requisition.", "", 1, -1, CompareMethod.Text)
        End If

        ' ReqDef characters 1 to 3 switch on statuses O, C and H when they are '1'. Each one adds
        ' an ' or status=...' piece. A piece that stays unset is Nothing and adds nothing to the
        ' concatenation.
        If Microsoft.VisualBasic.Left(Trim(ReqDef), 1) = "1" Then
            scrca = " or status='O' "
        End If

        If Microsoft.VisualBasic.Mid(Trim(ReqDef), 2, 1) = "1" Then
            scrapp = " or status='C' "
        End If

        If Microsoft.VisualBasic.Mid(Trim(ReqDef), 3, 1) = "1" Then
            scrch = " or status='H' "
        End If

        ' A custom status sits between '*' and '/'. It is read from position 5 with length
        ' pos('/') - pos('*') - 1, which expects '*' to be the fourth character. For '110*X/code'
        ' that gives Mid(…,5,1) = 'X', while O and C come from the first two '1's.
        If Len(Trim(Microsoft.VisualBasic.Mid(ReqDef & "    ", 5, 50))) > 0 Then
            If InStr(ReqDef, "*") > 0 And InStr(ReqDef, "/") > 0 Then
                scra = " or status=" & AddQueryValue(prms, Microsoft.VisualBasic.Mid(ReqDef & Microsoft.VisualBasic.Space(60), 5, InStr(ReqDef & Microsoft.VisualBasic.Space(60), "/") - InStr(ReqDef & Microsoft.VisualBasic.Space(60), "*") - 1)) & " "
            End If
        End If

        ' The sort is whatever follows '/', so '110*X/code' sorts by code. Without both markers,
        ' no sort text is taken.
        If InStr(ReqDef, "*") > 0 And InStr(ReqDef, "/") > 0 Then
            ssort = Trim(Microsoft.VisualBasic.Mid(Trim(ReqDef) & Microsoft.VisualBasic.Space(60), InStr(Trim(ReqDef) & Microsoft.VisualBasic.Space(60), "/") + 1, 50))
        Else
            ssort = ""
        End If
        ' The sort text goes into ORDER BY as SQL. Text containing anything outside IsSortList's
        ' characters is dropped, and the list falls back to ordering by code.
        If Not IsSortList(ssort) Then
            ssort = ""
        End If
        If Len(Trim(ssort)) <= 0 Then
            sele = " order by code"
        Else
            ' code alone is used as is; any other sort gets code appended as a tie-breaker.
            If TU(ssort) = "CODE" Then
                sele = " order by " & ssort
            Else
                sele = " order by " & ssort & ", code"
            End If
        End If
        ' The fixed first status comparison gives the optional ' or status=' pieces a term to
        ' follow, so the parenthesized group stays valid when none is added.
        sserch = "select code from requisition where 1=1 and " & _
                 "(status='DLKGJDSLJ' " & scrca & scrapp & scrch & scra & ") " & scr & sele

        Dim cmd As SqlCommand
        Dim conn As SqlConnection

        Dim dr As SqlDataReader
        conn = New SqlConnection(ConString)

        ' This first run only tests that the built SQL executes; its rows are never read.
        Try
            conn.Open()
            cmd = New SqlCommand(sserch, conn)
            cmd.Parameters.AddWithValue("@WhichUser", TU(WhichUser))
            For Each kv As System.Collections.Generic.KeyValuePair(Of String, String) In prms
                cmd.Parameters.AddWithValue(kv.Key, kv.Value)
            Next
            da = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch e As Exception
            sserch = "select code from requisition r where 1=1 and " & _
                     "(status='DLKGJDSLJ' " & scrca & scrapp & scrch & scra & ") " & scr & " order by r.code"
            WriteLog(e, TU(WhichUser), ConString)
        Finally
            conn.Close()
        End Try
        Try
            ' da is Nothing when ExecuteReader failed, so the Close is wrapped to ignore that
            ' case.
            da.Close()
        Catch ee As Exception

        End Try

        ' Second run, with whichever SQL text survived. This block has no Catch, so an error here
        ' reaches the caller, and the Finally still closes the connection.
        conn = New SqlConnection(ConString)
        Try
        conn.Open()
        cmd = New SqlCommand(sserch, conn)
        ' Parameters are added again from prms, because the first command's parameter objects stay
        ' with that command.
        cmd.Parameters.AddWithValue("@WhichUser", TU(WhichUser))
        For Each kv As System.Collections.Generic.KeyValuePair(Of String, String) In prms
            cmd.Parameters.AddWithValue(kv.Key, kv.Value)
        Next
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        If dr.HasRows = False Then
            IsIt = False
        Else
            ' Only the first row matters; its code is compared with WhichReq, both trimmed and
            ' upper-cased.
            dr.Read()
            If TU(FN(dr, "code")) = TU(WhichReq) Then
                IsIt = True
            End If
        End If
        dr.Close()
        Finally
            conn.Close()
        End Try
        IsFirstReqInList = IsIt
    End Function

    Private Shared Function AddQueryValue(ByVal Prms As System.Collections.Generic.Dictionary(Of String, String), ByVal Value As String) As String
        Dim pname As String = "@p" & Prms.Count.ToString()
        Prms.Add(pname, Value)
        Return pname
    End Function

    ''' <summary>
    ''' Allows only letters, digits, underscore, space, comma, period and square brackets, so a
    ''' column list like 'code, descr' passes. An empty string also passes, and then the list is
    ''' ordered by code.
    ''' </summary>
    Private Shared Function IsSortList(ByVal Value As String) As Boolean
        For Each c As Char In Value
            If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = " "c OrElse c = ","c OrElse c = "."c OrElse c = "["c OrElse c = "]"c) Then
                Return False
            End If
        Next
        Return True
    End Function


End Class
