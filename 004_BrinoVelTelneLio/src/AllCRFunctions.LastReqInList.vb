Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Mail
Partial Public Class AllCRFunctions

    Private Shared Function AddReqListParam(ByVal ReqParams As List(Of String), ByVal ParamValue As String) As String
        ReqParams.Add(ParamValue)
        Return "@rlp" & (ReqParams.Count - 1).ToString()
    End Function

    ''' <summary>
    ''' Trims each dot-separated part, doubles any "]" inside it and wraps it in square brackets.
    ''' For example " r.title " becomes "[r].[title]" and "a]b" becomes "[a]]b]".
    ''' </summary>
    Private Shared Function QuoteReqListColumn(ByVal ColumnName As String) As String
        Dim Parts() As String = Trim(ColumnName).Split("."c)
        For PartIdx As Integer = 0 To Parts.Length - 1
            Parts(PartIdx) = "[" & Replace(Trim(Parts(PartIdx)), "]", "]]") & "]"
        Next
        Return String.Join(".", Parts)
    End Function

    ''' <summary>
    ''' Builds the filtered, sorted requisition list the user may see and returns True only when
    ''' WhichReq is the code on its first row. The query runs twice: the first run only tests
    ''' whether the custom ordering works, and the second run, on a fresh connection, reads the row.
    ''' </summary>
    Public Shared Function IsLastReqInList(ByVal WhichReq As String, ByVal ConString As String, ByVal ReqDef As String, ByVal WhichUser As String) As Boolean

        Dim LastRequisition As Boolean = False
        Dim AllowedUsers As String = TU(FUF("availreqs", WhichUser, ConString))
        Dim AvailOrgLevels1 As String = TU(FUF("availreqsorg1", WhichUser, ConString))
        Dim AvailOrgLevels2 As String = TU(FUF("availreqsorg2", WhichUser, ConString))
        Dim AvailOrgLevels3 As String = TU(FUF("availreqsorg3", WhichUser, ConString))
        Dim AvailOrgLevels4 As String = TU(FUF("availreqsorg4", WhichUser, ConString))
        Dim AvailOrgLevels5 As String = TU(FUF("availreqsorg5", WhichUser, ConString))
        Dim AvailAdvSearchCriteria As String = TU(FUF("availreqsadvcrit", WhichUser, ConString))

        Dim RestrictAddendum As String = ""
        Dim ReqParams As New List(Of String)
        Dim TextOrderBy As String
        Dim OrderBy As String
        Dim ToParse As String

        ' "A" adds no filter, and neither does any value not listed here. "B" matches either
        ' column and adds the user value twice, as two separate parameters.
        Select Case TU(AllowedUsers)
            Case "A"
                RestrictAddendum = ""
            Case "S"
                RestrictAddendum = " and rtrim(upper(supervisor))=" & AddReqListParam(ReqParams, TU(WhichUser)) & " "
            Case "R"
                RestrictAddendum = " and rtrim(upper(recruiter))=" & AddReqListParam(ReqParams, TU(WhichUser)) & " "
            Case "B"
                RestrictAddendum = " and (rtrim(upper(recruiter))=" & AddReqListParam(ReqParams, TU(WhichUser)) & " or rtrim(upper(supervisor))=" & AddReqListParam(ReqParams, TU(WhichUser)) & ")"
        End Select

        ' An org-level list is used only when it holds a comma, so a value with no comma adds no
        ' filter. With exactly one comma, only the text before it is used, so "SALES," gives
        ' olevel1 = "SALES".
        If Len(TU(AvailOrgLevels1)) > 0 And InStr(TU(AvailOrgLevels1), ",", CompareMethod.Binary) > 0 Then
            If CountCommas(TU(AvailOrgLevels1)) = 1 Then
                RestrictAddendum = RestrictAddendum & " and olevel1=" & AddReqListParam(ReqParams, Left(TU(AvailOrgLevels1), InStr(TU(AvailOrgLevels1), ",", CompareMethod.Binary) - 1)) & " "
            Else
                RestrictAddendum = RestrictAddendum & " and olevel1 in ("
                ToParse = TU(AvailOrgLevels1)
                Dim idx As Integer = 0
                ' Each pass keeps the text before the first comma and carries the trimmed rest
                ' forward, so only comma-terminated items are added. With no earlier parameters,
                ' "A,B,C," gives "olevel1 in (@rlp0,@rlp1,@rlp2)". idx only decides whether a
                ' separating comma goes before the placeholder.
                While InStr(ToParse, ",", CompareMethod.Binary) <> 0
                    If idx <= 0 Then
                        RestrictAddendum = RestrictAddendum & AddReqListParam(ReqParams, TU(Left(ToParse, InStr(ToParse, ",", CompareMethod.Binary) - 1)))
                    Else
                        RestrictAddendum = RestrictAddendum & "," & AddReqListParam(ReqParams, TU(Left(ToParse, InStr(ToParse, ",", CompareMethod.Binary) - 1)))
                    End If
                    ToParse = Trim(Mid(ToParse, InStr(ToParse, ",", CompareMethod.Binary) + 1, 100000))
                    idx = idx + 1
                End While
                RestrictAddendum = RestrictAddendum & ") "
            End If
        End If

        ' Levels 2 to 5 repeat the level-1 parsing against their own olevel column, so the same
        ' list text yields the same kind of filter.
        If Len(TU(AvailOrgLevels2)) > 0 And InStr(TU(AvailOrgLevels2), ",", CompareMethod.Binary) > 0 Then
            If CountCommas(TU(AvailOrgLevels2)) = 1 Then
                RestrictAddendum = RestrictAddendum & " and olevel2=" & AddReqListParam(ReqParams, Left(TU(AvailOrgLevels2), InStr(TU(AvailOrgLevels2), ",", CompareMethod.Binary) - 1)) & " "
            Else
                RestrictAddendum = RestrictAddendum & " and olevel2 in ("
                ToParse = TU(AvailOrgLevels2)
                Dim idx As Integer = 0
                While InStr(ToParse, ",", CompareMethod.Binary) <> 0
                    If idx <= 0 Then
                        RestrictAddendum = RestrictAddendum & AddReqListParam(ReqParams, TU(Left(ToParse, InStr(ToParse, ",", CompareMethod.Binary) - 1)))
                    Else
                        RestrictAddendum = RestrictAddendum & "," & AddReqListParam(ReqParams, TU(Left(ToParse, InStr(ToParse, ",", CompareMethod.Binary) - 1)))
                    End If
                    ToParse = Trim(Mid(ToParse, InStr(ToParse, ",", CompareMethod.Binary) + 1, 100000))
                    idx = idx + 1
                End While
                RestrictAddendum = RestrictAddendum & ") "
            End If
        End If

        If Len(TU(AvailOrgLevels3)) > 0 And InStr(TU(AvailOrgLevels3), ",", CompareMethod.Binary) > 0 Then
            If CountCommas(TU(AvailOrgLevels3)) = 1 Then
                RestrictAddendum = RestrictAddendum & " and olevel3=" & AddReqListParam(ReqParams, Left(TU(AvailOrgLevels3), InStr(TU(AvailOrgLevels3), ",", CompareMethod.Binary) - 1)) & " "
            Else
                RestrictAddendum = RestrictAddendum & " and olevel3 in ("
                ToParse = TU(AvailOrgLevels3)
                Dim idx As Integer = 0
                While InStr(ToParse, ",", CompareMethod.Binary) <> 0
                    If idx <= 0 Then
                        RestrictAddendum = RestrictAddendum & AddReqListParam(ReqParams, TU(Left(ToParse, InStr(ToParse, ",", CompareMethod.Binary) - 1)))
                    Else
                        RestrictAddendum = RestrictAddendum & "," & AddReqListParam(ReqParams, TU(Left(ToParse, InStr(ToParse, ",", CompareMethod.Binary) - 1)))
                    End If
                    ToParse = Trim(Mid(ToParse, InStr(ToParse, ",", CompareMethod.Binary) + 1, 100000))
                    idx = idx + 1
                End While
                RestrictAddendum = RestrictAddendum & ") "
            End If
        End If

        If Len(TU(AvailOrgLevels4)) > 0 And InStr(TU(AvailOrgLevels4), ",", CompareMethod.Binary) > 0 Then
            If CountCommas(TU(AvailOrgLevels4)) = 1 Then
                RestrictAddendum = RestrictAddendum & " and olevel4=" & AddReqListParam(ReqParams, Left(TU(AvailOrgLevels4), InStr(TU(AvailOrgLevels4), ",", CompareMethod.Binary) - 1)) & " "
            Else
                RestrictAddendum = RestrictAddendum & " and olevel4 in ("
                ToParse = TU(AvailOrgLevels4)
                Dim idx As Integer = 0
                While InStr(ToParse, ",", CompareMethod.Binary) <> 0
                    If idx <= 0 Then
                        RestrictAddendum = RestrictAddendum & AddReqListParam(ReqParams, TU(Left(ToParse, InStr(ToParse, ",", CompareMethod.Binary) - 1)))
                    Else
                        RestrictAddendum = RestrictAddendum & "," & AddReqListParam(ReqParams, TU(Left(ToParse, InStr(ToParse, ",", CompareMethod.Binary) - 1)))
                    End If
                    ToParse = Trim(Mid(ToParse, InStr(ToParse, ",", CompareMethod.Binary) + 1, 100000))
                    idx = idx + 1
                End While
                RestrictAddendum = RestrictAddendum & ") "
            End If
        End If

        If Len(TU(AvailOrgLevels5)) > 0 And InStr(TU(AvailOrgLevels5), ",", CompareMethod.Binary) > 0 Then
            If CountCommas(TU(AvailOrgLevels5)) = 1 Then
                RestrictAddendum = RestrictAddendum & " and olevel5=" & AddReqListParam(ReqParams, Left(TU(AvailOrgLevels5), InStr(TU(AvailOrgLevels5), ",", CompareMethod.Binary) - 1)) & " "
            Else
                RestrictAddendum = RestrictAddendum & " and olevel5 in ("
                ToParse = TU(AvailOrgLevels5)
                Dim idx As Integer = 0
                While InStr(ToParse, ",", CompareMethod.Binary) <> 0
                    If idx <= 0 Then
                        RestrictAddendum = RestrictAddendum & AddReqListParam(ReqParams, TU(Left(ToParse, InStr(ToParse, ",", CompareMethod.Binary) - 1)))
                    Else
                        RestrictAddendum = RestrictAddendum & "," & AddReqListParam(ReqParams, TU(Left(ToParse, InStr(ToParse, ",", CompareMethod.Binary) - 1)))
                    End If
                    ToParse = Trim(Mid(ToParse, InStr(ToParse, ",", CompareMethod.Binary) + 1, 100000))
                    idx = idx + 1
                End While
                RestrictAddendum = RestrictAddendum & ") "
            End If
        End If

        ' The advanced criteria are appended as SQL text after " and ". Every "requisition."
        ' prefix is removed regardless of case, so the criteria's columns are left unqualified.
        If Len(Trim(AvailAdvSearchCriteria)) > 0 Then RestrictAddendum = RestrictAddendum & " and " & Replace(AvailAdvSearchCriteria, "requisition.", "", 1, -1, CompareMethod.Text)

        Dim ReqOpen As String
        Dim ReqFilled As String
        Dim ReqClosed As String
        Dim ReqMySets As String
        ' The first three characters of the trimmed ReqDef are flags for statuses O, C and H. A
        ' flag that is not set leaves its string Nothing, which the concatenation below treats as
        ' empty.
        If Left(Trim(ReqDef), 1) = "1" Then ReqOpen = " or status='O' "
        If Mid(Trim(ReqDef), 2, 1) = "1" Then ReqFilled = " or status='C' "
        If Mid(Trim(ReqDef), 3, 1) = "1" Then ReqClosed = " or status='H' "
        If Len(Trim(Mid(ReqDef & "    ", 5, 50))) > 0 Then
            ' The custom status starts at position 5, just after a "*" at position 4, and runs up
            ' to the "/". For "110*XY/title", "*" is at 4 and "/" is at 7, so 7 - 4 - 1 = 2
            ' characters from position 5 give "XY".
            If InStr(ReqDef, "*", CompareMethod.Binary) > 0 And InStr(ReqDef, "/", CompareMethod.Binary) > 0 Then ReqMySets = " or status=" & AddReqListParam(ReqParams, Mid(ReqDef & Space(60), 5, InStr(ReqDef & Space(60), "/", CompareMethod.Binary) - InStr(ReqDef & Space(60), "*", CompareMethod.Binary) - 1)) & " "
        End If

        ' The ordering is the text after "/" in the trimmed ReqDef, up to 50 characters, so
        ' "110*XY/title" gives "title". Without both "*" and "/", code desc is used.
        If InStr(ReqDef, "*", CompareMethod.Binary) > 0 And InStr(ReqDef, "/", CompareMethod.Binary) > 0 Then OrderBy = Trim(Mid(Trim(ReqDef) & Space(60), InStr(Trim(ReqDef) & Space(60), "/", CompareMethod.Binary) + 1, 50)) Else OrderBy = ""
        If Len(Trim(OrderBy)) <= 0 Then
            TextOrderBy = " order by code desc"
        Else
            If TU(OrderBy) = "CODE" Then
                TextOrderBy = " order by code desc"
            Else
                ' Each listed column is bracket-quoted and sorted descending, with code last:
                ' "title,olevel1" gives " order by [title] desc, [olevel1] desc, code desc".
                TextOrderBy = " order by " & String.Join(" desc, ", Array.ConvertAll(OrderBy.Split(","c), AddressOf QuoteReqListColumn)) & " desc, code desc"
            End If
        End If

        ' "where 1=1" lets each restriction start with " and". The fixed first status test gives
        ' each " or status" clause something to follow, so the parentheses stay valid when no
        ' flags are set.
        Dim ReqObtainingSql As String = "select code from requisition r where 1=1 and (status='KLDGJLKGJ' " & ReqOpen & ReqFilled & ReqClosed & ReqMySets & ") " & RestrictAddendum & TextOrderBy

        Dim ReqRDR As SqlDataReader
        Dim ReqCon As New SqlConnection(ConString)
        ' If opening or executing fails, the SQL is replaced by one with the same filters ordered
        ' by r.code desc, and the error is logged instead of thrown.
        Try
            ReqCon.Open()
            Dim ReqComm As SqlCommand = New SqlCommand(ReqObtainingSql, ReqCon)
            For ParamIdx As Integer = 0 To ReqParams.Count - 1
                ReqComm.Parameters.AddWithValue("@rlp" & ParamIdx.ToString(), ReqParams(ParamIdx))
            Next
            ReqRDR = ReqComm.ExecuteReader(CommandBehavior.CloseConnection)
        Catch exc As Exception
            ReqObtainingSql = "select code from requisition r where 1=1 and (status='DLKGJDSLJ' " & ReqOpen & ReqFilled & ReqClosed & ReqMySets & ") " & RestrictAddendum & " order by r.code desc"
            WriteLog(exc, TU(WhichUser), ConString)
        Finally
            ' The probe reader is never read, so only whether the probe succeeded affects the
            ' result.
            ReqCon.Close()
        End Try

        Try
            ' ReqRDR is unassigned when the probe failed, so this close may raise an error, which
            ' is ignored.
            ReqRDR.Close()
        Catch exc As Exception
        End Try

        Dim dr As SqlDataReader
        Dim con As New SqlConnection(ConString)
        ' The same parameters are bound again. The fallback SQL keeps every placeholder because
        ' only its order-by part differs. An error here is not caught: Finally closes the
        ' connection and the exception reaches the caller.
        Try
        con.Open()
        Dim cmd As SqlCommand = New SqlCommand(ReqObtainingSql, con)
        For ParamIdx As Integer = 0 To ReqParams.Count - 1
            cmd.Parameters.AddWithValue("@rlp" & ParamIdx.ToString(), ReqParams(ParamIdx))
        Next
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

        If dr.HasRows = False Then
            LastRequisition = False
        Else
            ' Only the first row is read, so the result is True only when WhichReq sorts to the
            ' top of the descending list. An empty list returns False.
            dr.Read()
            If TU(FN(dr, "code")) = TU(WhichReq) Then LastRequisition = True
        End If
        dr.Close()
        Finally
            con.Close()
        End Try
        Return LastRequisition
    End Function

End Class
