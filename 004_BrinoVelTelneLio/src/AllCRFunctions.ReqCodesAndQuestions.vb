Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class AllCRFunctions


    ''' <summary>
    ''' Fills a ListBox with active users of one kind. Each item's value is the upper-cased userid
    ''' and its text is the username. WhichType is upper-cased by TU and picks the filter: "R"
    ''' recruiters, "H" hiring managers, "B" either flag, "A" every user. In all four cases the
    ''' ADMIN login and rows whose disabled flag is 'Y' are excluded, and rows are ordered by
    ''' username. The caller owns con, which must already be open.
    ''' </summary>
    Public Shared Sub PopUserList(ByVal WhichCombo As ListBox, ByVal WhichType As String, ByRef con As SqlConnection, ByVal HighlightFirst As Boolean)
        Dim Cmd As SqlCommand
        Dim dr As SqlDataReader

        ' The blank item goes in before any query runs, so index 0 is always the empty choice and
        ' user rows start at index 1.
        WhichCombo.Items.Add("")
        If TU(WhichType) = "R" Then
            Cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and recruiter='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TU(WhichType) = "H" Then
            Cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and hiringmanager='Y' and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TU(WhichType) = "B" Then
            Cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and (hiringmanager='Y' or recruiter='Y') and isnull(disabled,'')<>'Y' order by username", con)
        ElseIf TU(WhichType) = "A" Then
            Cmd = New SqlCommand("select userid,username,recruiter,hiringmanager from login where rtrim(upper(userid))<>'ADMIN' and isnull(disabled,'')<>'Y' order by username", con)
        End If
        dr = Cmd.ExecuteReader
        If dr.HasRows = True Then
            While dr.Read
                Dim ThisOption As ListItem
                ThisOption = New ListItem
                ThisOption.Value = TU(FN(dr, "userid"))
                ThisOption.Text = FN(dr, "username")
                WhichCombo.Items.Add(ThisOption)
            End While
        End If
        ' The reader is closed before returning so con can run the caller's next command.
        dr.Close()

        ' With HighlightFirst, index 0 (the blank entry added above) is selected, and any error
        ' from setting it is swallowed.
        If HighlightFirst = True Then
            Try
                WhichCombo.SelectedIndex = 0
            Catch ex As Exception
                'do nothing
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Builds HTML option tags, one per dropdown choice stored for general requisition question
    ''' WhichSeq, ordered by choice text and separated by CRLF. Each choice is trimmed and used as
    ''' both value and visible text, and the one equal to the trimmed Answer gets the selected
    ''' attribute. With a blank Answer, or one matching no choice, nothing is selected; with no
    ''' stored choices the result is an empty string.
    ''' </summary>
    Public Shared Function FindReqQDD(ByVal WhichSeq As String, ByRef con As System.Data.SqlClient.SqlConnection, ByVal Answer As String) As String
        FindReqQDD = ""
        ' WhichSeq goes through FBN before being placed in the SQL text.
        Dim Cmd As SqlCommand = New SqlCommand("select seq,ddchoice from reqquestionsgeneraldd where qseq=" & FBN(WhichSeq) & " order by ddchoice", con)
        Dim dr As SqlDataReader = Cmd.ExecuteReader
        If dr.HasRows = True Then
            While dr.Read
                ' Example: Answer " Yes " with choices "No" and "Yes" gives an unselected No
                ' option followed by a selected Yes option.
                If Len(Trim(Answer)) > 0 Then
                    If Trim(Answer) = Trim(FN(dr, "ddchoice")) Then
                        FindReqQDD = FindReqQDD & "<option selected value=""" & Trim(FN(dr, "ddchoice")) & """>" & Trim(FN(dr, "ddchoice")) & "" & vbCrLf
                    Else
                        FindReqQDD = FindReqQDD & "<option value=""" & Trim(FN(dr, "ddchoice")) & """>" & Trim(FN(dr, "ddchoice")) & "" & vbCrLf
                    End If
                Else
                    FindReqQDD = FindReqQDD & "<option value=""" & Trim(FN(dr, "ddchoice")) & """>" & Trim(FN(dr, "ddchoice")) & "" & vbCrLf
                End If
            End While
        End If
        dr.Close()
    End Function

    ''' <summary>
    ''' Builds a new requisition code from the configured auto-number scheme. Placeholder tokens are
    ''' replaced with today's date parts, the user's initials and id, and the truncated req type,
    ''' salary grade, org levels and misc values. Then {Next#} and {NextGroup#} are filled with the
    ''' first counter value whose code is not already used in requisition. It opens and closes its
    ''' own connection from ConString. OldNew "OLD" reads settings from setup, and any other value
    ''' reads the "Default" settings of setupcreatereqform. When ten candidates in a row are taken
    ''' it returns "CANTFINDONE".
    ''' </summary>
    Public Shared Function GenerateReqCode(ByVal ConString As String, ByVal Initials As String, ByVal UserID As String, ByVal ReqType As String, ByVal L1 As String, ByVal L2 As String, ByVal L3 As String, ByVal L4 As String, ByVal L5 As String, ByVal M1 As String, ByVal M2 As String, ByVal M3 As String, ByVal M4 As String, ByVal M5 As String, ByVal M6 As String, ByVal M7 As String, ByVal M8 As String, ByVal M9 As String, ByVal M10 As String, ByVal M11 As String, ByVal M12 As String, ByVal M13 As String, ByVal M14 As String, ByVal M15 As String, ByVal M16 As String, ByVal M17 As String, ByVal M18 As String, ByVal M19 As String, ByVal M20 As String, ByVal OldNew As String, ByVal SG As String) As String
        GenerateReqCode = ""
        Dim FoundOne As Boolean = False
        Dim FoundOneGroup As Boolean = False

        Dim con As New SqlConnection(ConString)
        con.Open()

        Dim S As String
        Dim ss As String
        Dim NextSeq As Integer
        Dim NumPadTo As Integer

        Dim IsCodeScheme As String
        Dim NumTruncateTo As Integer
        Dim lx As Integer
        Dim cmd As SqlCommand
        Dim STmp As String

        ' Each setting is read from the chosen table and assigned from its string by implicit
        ' conversion. A blank last number starts the counter at 0, a blank truncate length becomes
        ' 999, and a blank or non-numeric pad length becomes 0.
        If OldNew = "OLD" Then
            IsCodeScheme = FindSetupField("reqautonumberscheme", "setup", con, "")
            If Len(Trim(FindSetupField("reqautonumberlast", "setup", con, ""))) > 0 Then
                NextSeq = FindSetupField("reqautonumberlast", "setup", con, "")
            Else
                NextSeq = 0
            End If
            If Len(Trim(FindSetupField("reqautonumbertruncate", "setup", con, ""))) > 0 Then
                NumTruncateTo = FindSetupField("reqautonumbertruncate", "setup", con, "")
            Else
                NumTruncateTo = 999
            End If
            If Len(Trim(FindSetupField("reqautonumberpad", "setup", con, ""))) > 0 Then
                If IsNumeric(FindSetupField("reqautonumberpad", "setup", con, "")) Then
                    NumPadTo = FindSetupField("reqautonumberpad", "setup", con, "")
                Else
                    NumPadTo = 0
                End If
            Else
                NumPadTo = 0
            End If
        Else
            'new way- from setupcreatereqform
            IsCodeScheme = FindSetupCreateReqFormField("Default", "reqautonumberscheme", con)
            If Len(Trim(FindSetupCreateReqFormField("Default", "reqautonumberlast", con))) > 0 Then
                NextSeq = FindSetupCreateReqFormField("Default", "reqautonumberlast", con)
            Else
                NextSeq = 0
            End If
            If Len(Trim(FindSetupCreateReqFormField("Default", "reqautonumbertruncate", con))) > 0 Then
                NumTruncateTo = FindSetupCreateReqFormField("Default", "reqautonumbertruncate", con)
            Else
                NumTruncateTo = 999
            End If
            If Len(Trim(FindSetupCreateReqFormField("Default", "reqautonumberpad", con))) > 0 Then
                If IsNumeric(FindSetupCreateReqFormField("Default", "reqautonumberpad", con)) Then
                    NumPadTo = FindSetupCreateReqFormField("Default", "reqautonumberpad", con)
                Else
                    NumPadTo = 0
                End If
            Else
                NumPadTo = 0
            End If
        End If

        ' Spaces, tabs and CRLFs are stripped from the scheme text only, so values substituted
        ' afterwards keep their own characters. The stripped scheme stays in IsCodeScheme for the
        ' token checks further down, while ss collects the substitutions.
        IsCodeScheme = Replace(Replace(Replace(IsCodeScheme, " ", ""), vbTab, ""), vbCrLf, "")
        ss = IsCodeScheme
        ss = Replace(ss, "{4DigitYear}", Trim(Year(Today())))
        ' The two-digit year is the last two characters of the four-digit year.
        ss = Replace(ss, "{2DigitYear}", Right(Trim(Year(Today())), 2))
        'pad out months and days to 2 dig if needed
        ss = Replace(ss, "{2DigitMonth}", Make2(Trim(Month(Today()))))
        ss = Replace(ss, "{2DigitDay}", Make2(Trim(Day(Today()))))

        ' Initials and UserID are upper-cased but, unlike the fields below, not truncated.
        ss = Replace(ss, "{UserInitials}", TU(Initials))
        ss = Replace(ss, "{UserID}", TU(UserID))

        ' ReqType is always substituted, even when blank. Each other field is upper-cased and cut
        ' by ReqTrun to NumTruncateTo.
        ss = Replace(ss, "{ReqType}", ReqTrun(TU(ReqType), NumTruncateTo))
        ' A blank salary grade leaves the {SalaryGrade} token in the code as literal text, and the
        ' same holds for each blank org level and misc value below.
        If Len(Trim(SG)) > 0 Then
            ss = Replace(ss, "{SalaryGrade}", ReqTrun(TU(SG), NumTruncateTo))
        End If

        If Len(Trim(L1)) > 0 Then
            ss = Replace(ss, "{OrgLevel1}", ReqTrun(TU(L1), NumTruncateTo))
        End If
        If Len(Trim(L2)) > 0 Then
            ss = Replace(ss, "{OrgLevel2}", ReqTrun(TU(L2), NumTruncateTo))
        End If
        If Len(Trim(L3)) > 0 Then
            ss = Replace(ss, "{OrgLevel3}", ReqTrun(TU(L3), NumTruncateTo))
        End If
        If Len(Trim(L4)) > 0 Then
            ss = Replace(ss, "{OrgLevel4}", ReqTrun(TU(L4), NumTruncateTo))
        End If
        If Len(Trim(L5)) > 0 Then
            ss = Replace(ss, "{OrgLevel5}", ReqTrun(TU(L5), NumTruncateTo))
        End If

        If Len(Trim(M1)) > 0 Then
            ss = Replace(ss, "{Misc1}", ReqTrun(TU(M1), NumTruncateTo))
        End If
        If Len(Trim(M2)) > 0 Then
            ss = Replace(ss, "{Misc2}", ReqTrun(TU(M2), NumTruncateTo))
        End If
        If Len(Trim(M3)) > 0 Then
            ss = Replace(ss, "{Misc3}", ReqTrun(TU(M3), NumTruncateTo))
        End If
        If Len(Trim(M4)) > 0 Then
            ss = Replace(ss, "{Misc4}", ReqTrun(TU(M4), NumTruncateTo))
        End If
        If Len(Trim(M5)) > 0 Then
            ss = Replace(ss, "{Misc5}", ReqTrun(TU(M5), NumTruncateTo))
        End If

        If Len(Trim(M6)) > 0 Then
            ss = Replace(ss, "{Misc6}", ReqTrun(TU(M6), NumTruncateTo))
        End If
        If Len(Trim(M7)) > 0 Then
            ss = Replace(ss, "{Misc7}", ReqTrun(TU(M7), NumTruncateTo))
        End If
        If Len(Trim(M8)) > 0 Then
            ss = Replace(ss, "{Misc8}", ReqTrun(TU(M8), NumTruncateTo))
        End If
        If Len(Trim(M9)) > 0 Then
            ss = Replace(ss, "{Misc9}", ReqTrun(TU(M9), NumTruncateTo))
        End If
        If Len(Trim(M10)) > 0 Then
            ss = Replace(ss, "{Misc10}", ReqTrun(TU(M10), NumTruncateTo))
        End If
        If Len(Trim(M11)) > 0 Then
            ss = Replace(ss, "{Misc11}", ReqTrun(TU(M11), NumTruncateTo))
        End If
        If Len(Trim(M12)) > 0 Then
            ss = Replace(ss, "{Misc12}", ReqTrun(TU(M12), NumTruncateTo))
        End If
        If Len(Trim(M13)) > 0 Then
            ss = Replace(ss, "{Misc13}", ReqTrun(TU(M13), NumTruncateTo))
        End If
        If Len(Trim(M14)) > 0 Then
            ss = Replace(ss, "{Misc14}", ReqTrun(TU(M14), NumTruncateTo))
        End If
        If Len(Trim(M15)) > 0 Then
            ss = Replace(ss, "{Misc15}", ReqTrun(TU(M15), NumTruncateTo))
        End If
        If Len(Trim(M16)) > 0 Then
            ss = Replace(ss, "{Misc16}", ReqTrun(TU(M16), NumTruncateTo))
        End If
        If Len(Trim(M17)) > 0 Then
            ss = Replace(ss, "{Misc17}", ReqTrun(TU(M17), NumTruncateTo))
        End If
        If Len(Trim(M18)) > 0 Then
            ss = Replace(ss, "{Misc18}", ReqTrun(TU(M18), NumTruncateTo))
        End If
        If Len(Trim(M19)) > 0 Then
            ss = Replace(ss, "{Misc19}", ReqTrun(TU(M19), NumTruncateTo))
        End If
        If Len(Trim(M20)) > 0 Then
            ss = Replace(ss, "{Misc20}", ReqTrun(TU(M20), NumTruncateTo))
        End If

        ' Example: with last number 41 the first candidate uses 42. If that code already exists in
        ' requisition, 43 is tried, and so on for at most ten checks (42 to 51). STmp keeps the
        ' text with the token, so each retry rebuilds from it.
        If InStr(IsCodeScheme, "{Next#}") > 0 Then
            NextSeq = NextSeq + 1
            STmp = ss
            ss = Replace(STmp, "{Next#}", ZeroPad(Trim(NextSeq), NumPadTo))
            lx = 0
            Do While lx < 10
                If IsDup("code", ss, "requisition", ConString) = True Then
                    NextSeq = NextSeq + 1
                    ss = Replace(STmp, "{Next#}", ZeroPad(Trim(NextSeq), NumPadTo))
                Else
                    ' The winning number is written back as the new last number in the chosen
                    ' setup table; this update has no filter, so it reaches every row. When no
                    ' free code is found the stored value is left unchanged.
                    FoundOne = True
                    If OldNew = "OLD" Then
                        cmd = New SqlCommand("update setup set reqautonumberlast=" & Trim(NextSeq), con)
                    Else
                        cmd = New SqlCommand("update setupcreatereqform set reqautonumberlast=" & Trim(NextSeq), con)
                    End If
                    cmd.ExecuteNonQuery()
                    ss = Replace(STmp, "{Next#}", ZeroPad(Trim(NextSeq), NumPadTo))
                    Exit Do
                End If
                lx = lx + 1
            Loop
            ' All ten candidates were taken, so the function stops here and closes con itself.
            If FoundOne = False Then
                GenerateReqCode = "CANTFINDONE"
                con.Close()
                Exit Function
            End If
        Else
            ' Without {Next#} there is nothing to reserve, so the group step below decides the
            ' result alone.
            FoundOne = True
        End If

        ' {NextGroup#} keeps a separate counter for each distinct code prefix, using S (the code
        ' with the token removed) as the key in reqcodeschemes. Because {Next#} is already filled
        ' in by now, its number becomes part of that key. Example: scheme "{ReqType}-{NextGroup#}"
        ' with type "RN" looks up key "RN-".
        If InStr(IsCodeScheme, "{NextGroup#}") > 0 Then
            S = Replace(ss, "{NextGroup#}", "")
            Dim STmp2 As String = ss
            ' The lookup gets its own connection because dr1 stays open while the updates run on
            ' con. CommandBehavior.CloseConnection makes dr1.Close also close con1.
            Dim con1 As New SqlConnection(ConString)
            con1.Open()
            Dim cmd1 As New SqlCommand("select seq,lastnumber from reqcodeschemes where rtrim(upper(reqscheme))=@reqscheme", con1)
            cmd1.Parameters.AddWithValue("@reqscheme", S)
            Dim dr1 As SqlDataReader = cmd1.ExecuteReader(CommandBehavior.CloseConnection)
            If dr1.HasRows = True Then
                dr1.Read()
                'this one is defined
                Dim SeqNext As String
                SeqNext = FN(dr1, "seq")
                Dim iseq As Integer
                ' A null lastnumber makes the first candidate 1; otherwise counting resumes after
                ' the stored value, retrying up to ten times as in the {Next#} loop.
                If IsDBNull(dr1("lastnumber")) Then
                    iseq = 1
                Else
                    iseq = dr1("lastnumber") + 1
                End If
                ss = Replace(STmp2, "{NextGroup#}", ZeroPad(Trim(iseq), NumPadTo))
                lx = 0
                Do While lx < 10
                    If IsDup("code", ss, "requisition", ConString) = True Then
                        iseq = iseq + 1
                        ss = Replace(STmp2, "{NextGroup#}", ZeroPad(Trim(iseq), NumPadTo))
                    Else
                        FoundOneGroup = True
                        ' Only the matching scheme row, found by its seq, gets the new last
                        ' number.
                        cmd = New SqlCommand("update reqcodeschemes set lastnumber=" & Trim(iseq) & " where seq=" & SeqNext, con)
                        cmd.ExecuteNonQuery()
                        ss = Replace(STmp2, "{NextGroup#}", ZeroPad(Trim(iseq), NumPadTo))
                        Exit Do
                    End If
                    lx = lx + 1
                Loop
            Else
                'not defined yet - create em
                Dim TempBase As String
                ' No row exists for this prefix yet, so candidates start at 1. The first free
                ' number is inserted as the new row's lastnumber, creating the counter for later
                ' calls.
                TempBase = ss
                ss = Replace(ss, "{NextGroup#}", ZeroPad("1", NumPadTo))
                Dim iseq As Integer
                iseq = 1
                lx = 0
                Do While lx < 10
                    If IsDup("code", ss, "requisition", ConString) = True Then
                        iseq = iseq + 1
                        ss = Replace(TempBase, "{NextGroup#}", ZeroPad(Trim(iseq), NumPadTo))
                    Else
                        FoundOneGroup = True
                        cmd = New SqlCommand("insert reqcodeschemes(reqscheme,lastnumber) values(@reqscheme,@lastnumber)", con)
                        cmd.Parameters.AddWithValue("@reqscheme", S)
                        cmd.Parameters.AddWithValue("@lastnumber", iseq)
                        cmd.ExecuteNonQuery()
                        ss = Replace(TempBase, "{NextGroup#}", ZeroPad(Trim(iseq), NumPadTo))
                        Exit Do
                    End If
                    lx = lx + 1
                Loop
            End If
            ' Both connections are released here on the group path, before the failure check, so
            ' the early exit below leaves nothing open.
            dr1.Close()
            con.Close()
            If FoundOneGroup = False Then
                GenerateReqCode = "CANTFINDONE"
                Exit Function
            End If
        Else
            FoundOneGroup = True
            ' On the no-group path con is closed here; the group path closes it above.
            con.Close()
        End If

        ' Reached only once every counter token in the scheme has a free number; the code then
        ' passes through FL with 30.
        GenerateReqCode = FL(ss, 30)

    End Function

    ''' <summary>
    ''' Fills a DropDownList with requisitions, each item shown as "CODE: description" with the
    ''' upper-cased code as its value, after a blank first item that ends up selected. The setup
    ''' field ofccprs is passed through BE with a comma. When it holds any status codes, only
    ''' requisitions with those statuses are listed; when it is empty, every requisition is listed.
    ''' </summary>
    Public Shared Sub PopSReq(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByRef con As System.Data.SqlClient.SqlConnection)
        AddItemtoCombo(WhichCombo, "", "")
        Dim Cmd As SqlCommand
        Dim dr As SqlDataReader

        Dim S As String

        S = BE(FindSetupField("ofccprs", "setup", con, ""), ",")
        ' Commas are removed before the length test, so a value made of commas alone counts as
        ' empty.
        If Len(Trim(Replace(S, ",", ""))) <= 0 Then
            Cmd = New SqlCommand("select code,descr from requisition order by descr", con)
        Else
            ' Each comma becomes ',' so the codes turn into separate quoted literals, and the
            ' fixed text on both sides closes the outer quotes of the IN list.
            S = Replace(S, ",", "','")
            Cmd = New SqlCommand("select code,descr from requisition where status in ('LSDGKSDJG" & S & "LDSGJLSDKGJHFFDHDFH') order by descr", con)
        End If
        dr = Cmd.ExecuteReader
        If dr.HasRows = True Then
            While dr.Read
                AddItemtoCombo(WhichCombo, TU(FN(dr, "code")), TU(FN(dr, "code")) & ": " & Trim(FN(dr, "descr")))
            End While
        End If
        dr.Close()
        ' Index 0 is the blank item added at the start.
        WhichCombo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Makes sure an application-to-requisition link has one appreqquestions row for each question
    ''' attached to the requisition. New rows get an empty answer and are stamped with ChangedBy and
    ''' the current date and time. Nothing happens unless both WhichApplnum and WhichReq are
    ''' non-blank. Rows that AppHasReqQuestion reports as present are skipped, so a repeat call adds
    ''' only questions attached since the last one.
    ''' </summary>
    Public Shared Sub PopAppReqQuestions(ByVal WhichApplnum As String, ByVal WhichReq As String, ByVal AppReqSeq As String, ByRef con As SqlConnection, ByRef conX As SqlConnection, ByVal ChangedBy As String)
        If Len(Trim(WhichApplnum)) > 0 And Len(Trim(WhichReq)) > 0 Then
            Dim cmd1 As SqlCommand = New SqlCommand("select rq.seq,rq.qseq,rq.qorder from reqquestions rq where rtrim(upper(rq.code))=@code order by rq.qorder, rq.seq", con)
            cmd1.Parameters.AddWithValue("@code", TU(WhichReq))
            Dim dr1 As SqlDataReader = cmd1.ExecuteReader
            If dr1.HasRows = True Then
                While dr1.Read
                    ' Question rows with a blank qseq are skipped.
                    If Len(Trim(FN(dr1, "qseq"))) > 0 Then
                        If AppHasReqQuestion(WhichApplnum, AppReqSeq, FN(dr1, "seq"), conX) = False Then
                            ' The insert runs on conX because dr1 still holds con. The
                            ' reqquestions row's seq goes into the qseq column and its qseq into
                            ' oseq, while qorder, through FBN, keeps the requisition's question
                            ' order.
                            Dim cmdX As SqlCommand = New SqlCommand("insert appreqquestions(appreqseq,applnum,qseq,answer,changedby,changedate,changetime,qorder,oseq) values(@appreqseq,@applnum," & FN(dr1, "seq") & ",'',@changedby,'" & Today().ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "'," & FBN(FN(dr1, "qorder")) & "," & FN(dr1, "qseq") & ")", conX)
                            cmdX.Parameters.AddWithValue("@appreqseq", AppReqSeq)
                            cmdX.Parameters.AddWithValue("@applnum", WhichApplnum)
                            cmdX.Parameters.AddWithValue("@changedby", TU(ChangedBy))
                            cmdX.ExecuteNonQuery()
                        End If
                    End If
                End While
            End If
            dr1.Close()
        End If

    End Sub

End Class
