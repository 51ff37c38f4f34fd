Imports BrinoVel.TelneLio
Imports System.Data.SqlClient

Namespace Global.BrinoVel
Public Class PopStuff
    ''' <summary>
    ''' Builds HTML option tags for the reqquestionsgeneraldd rows whose qseq matches WhichSeq,
    ''' sorted by ddchoice. The caller owns con, which must be open with no other reader pending on
    ''' it. The reader is closed before returning. An empty string comes back when nothing matches.
    ''' </summary>
    Public Shared Function FindReqQDD(ByVal WhichSeq As String, ByRef con As SqlConnection, ByVal Answer As String) As String

        'popreqquestions
        Dim drDD As SqlDataReader
        Dim sSel As String
        Dim cmdDD As SqlCommand
        Dim displayString As String = ""

        sSel = "select seq,ddchoice from reqquestionsgeneraldd where qseq=@qseq order by ddchoice"

        cmdDD = New SqlCommand(sSel, con)
        ' A blank WhichSeq becomes a SQL NULL through SeqParam, so the query matches no rows and
        ' the result is an empty string.
        cmdDD.Parameters.AddWithValue("@qseq", SeqParam(WhichSeq))
        drDD = cmdDD.ExecuteReader()

        If drDD.HasRows = True Then

            Do While drDD.Read()
                ' A blank Answer skips the comparison entirely, so no option is marked selected,
                ' even a blank choice. Both sides are trimmed, so an Answer of " Yes " selects a
                ' stored "Yes".
                If Len(Trim(Answer)) > 0 Then
                    If Trim(Answer) = Trim(FN(drDD, "ddchoice")) Then
                        ' The trimmed choice text is used as both the value attribute and the
                        ' visible label, and each option is followed by CRLF.
                        displayString = displayString & "<option selected value=""" & Trim(FN(drDD, "ddchoice")) & """>" & Trim(FN(drDD, "ddchoice")) & vbCrLf
                    Else
                        displayString = displayString & "<option value=""" & Trim(FN(drDD, "ddchoice")) & """>" & Trim(FN(drDD, "ddchoice")) & vbCrLf
                    End If
                Else
                    displayString = displayString & "<option value=""" & Trim(FN(drDD, "ddchoice")) & """>" & Trim(FN(drDD, "ddchoice")) & vbCrLf
                End If
            Loop
        End If

        ' The reader must be closed before the caller can run another command on the same
        ' connection.
        drDD.Close()

        Return displayString

    End Function
    ''' <summary>
    ''' Builds a requisition code by filling the placeholders of a configured scheme, then
    ''' optionally numbering it with {Next#} and/or {NextGroup#}. It opens its own connection from
    ''' ConString and closes it before every return. Each numbering step tries up to ten candidates
    ''' against requisition.code through IsDup. If all ten are taken, it returns the literal
    ''' "CANTFINDONE" instead of a code.
    ''' </summary>
    Public Shared Function GenerateReqCode(ByVal ConString As String, ByVal Initials As String, ByVal UserID As String, ByVal ReqType As String, ByVal L1 As String, ByVal L2 As String, ByVal L3 As String, ByVal L4 As String, ByVal L5 As String, ByVal M1 As String, ByVal M2 As String, ByVal M3 As String, ByVal M4 As String, ByVal M5 As String, ByVal M6 As String, ByVal M7 As String, ByVal M8 As String, ByVal M9 As String, ByVal M10 As String, ByVal M11 As String, ByVal M12 As String, ByVal M13 As String, ByVal M14 As String, ByVal M15 As String, ByVal M16 As String, ByVal M17 As String, ByVal M18 As String, ByVal M19 As String, ByVal M20 As String, ByVal OldNew As String, ByVal SG As String) As String

        Dim ReqCodeScheme As String
        Dim LastNumber As Integer
        Dim Truncate As Integer
        Dim Pad As Integer
        Dim ReqCode As String
        Dim ReqCode2 As String
        Dim ReqCode3 As String
        Dim UseAsIs As String
        Dim ReqAutonumScheme As String
        Dim OKJobCode As Boolean
        Dim OKJobCode2 As Boolean
        Dim con As SqlConnection
        Dim ct As Integer

        ' Each flag turns True either when its numbering step finds an unused code or when the
        ' scheme lacks that token. The method reports failure only while a flag stays False.
        OKJobCode = False
        OKJobCode2 = False

        con = New SqlConnection(ConString)
        con.Open()


        ' Only the exact, case-sensitive value "OLD" reads the scheme settings from setup. Any
        ' other value, including "old", reads the "Default" settings through
        ' FindSetupCreateReqFormField.
        If OldNew = "OLD" Then
            ReqCodeScheme = FindSetupField("reqautonumberscheme", "setup", con, "")

            ' Each setting is read once for the blank test and again for the conversion. A blank
            ' last number counts as 0 and a blank truncate as 999. A nonblank value that CInt
            ' cannot convert throws.
            If Len(Trim(FindSetupField("reqautonumberlast", "setup", con, ""))) > 0 Then
                LastNumber = CInt(FindSetupField("reqautonumberlast", "setup", con, ""))
            Else
                LastNumber = 0
            End If

            If Len(Trim(FindSetupField("reqautonumbertruncate", "setup", con, ""))) > 0 Then
                Truncate = CInt(FindSetupField("reqautonumbertruncate", "setup", con, ""))
            Else
                Truncate = 999
            End If

            ' Pad alone is checked with IsNumeric, so a blank or non-numeric pad setting falls
            ' back to 0 instead of throwing.
            If Len(Trim(FindSetupField("reqautonumberpad", "setup", con, ""))) > 0 Then
                If IsNumeric(FindSetupField("reqautonumberpad", "setup", con, "")) = True Then
                    Pad = CInt(FindSetupField("reqautonumberpad", "setup", con, ""))
                Else
                    Pad = 0
                End If
            Else
                Pad = 0
            End If

        Else
            ReqCodeScheme = FindSetupCreateReqFormField("Default", "reqautonumberscheme", con)

            If Len(Trim(FindSetupCreateReqFormField("Default", "reqautonumberlast", con))) > 0 Then
                LastNumber = CInt(FindSetupCreateReqFormField("Default", "reqautonumberlast", con))
            Else
                LastNumber = 0
            End If

            If Len(Trim(FindSetupCreateReqFormField("Default", "reqautonumbertruncate", con))) > 0 Then
                Truncate = CInt(FindSetupCreateReqFormField("Default", "reqautonumbertruncate", con))
            Else
                Truncate = 999
            End If

            If Len(Trim(FindSetupCreateReqFormField("Default", "reqautonumberpad", con))) > 0 Then
                If IsNumeric(FindSetupCreateReqFormField("Default", "reqautonumberpad", con)) = True Then
                    Pad = CInt(FindSetupCreateReqFormField("Default", "reqautonumberpad", con))
                Else
                    Pad = 0
                End If
            Else
                Pad = 0
            End If

        End If

        ' Spaces, tabs and CRLF pairs are removed so placeholders match even when the scheme was
        ' typed with spacing. For example, "{2DigitYear} - {Next#}" becomes
        ' "{2DigitYear}-{Next#}". A lone line feed is not removed.
        ReqCodeScheme = Replace(Replace(Replace(ReqCodeScheme, " ", ""), vbTab, ""), vbCrLf, "")

        ReqCode = ReqCodeScheme


        ' VB Replace compares case-sensitively by default, so tokens must match this casing
        ' exactly. The year is taken from the local date: {4DigitYear} gets all its digits and
        ' {2DigitYear} the rightmost two.
        ReqCode = Replace(ReqCode, "{4DigitYear}", Trim(CStr(DateAndTime.Year(Today))))
        ReqCode = Replace(ReqCode, "{2DigitYear}", Right(Trim(CStr(DateAndTime.Year(Today))), 2))
        ReqCode = Replace(ReqCode, "{2DigitMonth}", Make2(Trim(CStr(DateAndTime.Month(Today)))))
        ReqCode = Replace(ReqCode, "{2DigitDay}", Make2(Trim(CStr(DateAndTime.Day(Today)))))
        ReqCode = Replace(ReqCode, "{UserInitials}", TU(Initials))
        ReqCode = Replace(ReqCode, "{UserID}", TU(UserID))
        ' ReqType is substituted even when blank. The tokens below are replaced only for nonblank
        ' arguments, so a blank L3 leaves the literal "{OrgLevel3}" in the code.
        ReqCode = Replace(ReqCode, "{ReqType}", ReqTrun(TU(ReqType), Truncate))
        If Len(Trim(SG)) > 0 Then
            ReqCode = Replace(ReqCode, "{SalaryGrade}", ReqTrun(TU(SG), Truncate))
        End If

        If Len(Trim(L1)) > 0 Then
            ReqCode = Replace(ReqCode, "{OrgLevel1}", ReqTrun(TU(L1), Truncate))
        End If

        If Len(Trim(L2)) > 0 Then
            ReqCode = Replace(ReqCode, "{OrgLevel2}", ReqTrun(TU(L2), Truncate))
        End If

        If Len(Trim(L3)) > 0 Then
            ReqCode = Replace(ReqCode, "{OrgLevel3}", ReqTrun(TU(L3), Truncate))
        End If

        If Len(Trim(L4)) > 0 Then
            ReqCode = Replace(ReqCode, "{OrgLevel4}", ReqTrun(TU(L4), Truncate))
        End If

        If Len(Trim(L5)) > 0 Then
            ReqCode = Replace(ReqCode, "{OrgLevel5}", ReqTrun(TU(L5), Truncate))
        End If


        ' Because the closing brace is part of each token, "{Misc1}" cannot match inside
        ' "{Misc10}", so the order of these replacements does not matter.
        If Len(Trim(M1)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc1}", ReqTrun(TU(M1), Truncate))
        End If
        If Len(Trim(M2)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc2}", ReqTrun(TU(M2), Truncate))
        End If
        If Len(Trim(M3)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc3}", ReqTrun(TU(M3), Truncate))
        End If
        If Len(Trim(M4)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc4}", ReqTrun(TU(M4), Truncate))
        End If
        If Len(Trim(M5)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc5}", ReqTrun(TU(M5), Truncate))
        End If
        If Len(Trim(M6)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc6}", ReqTrun(TU(M6), Truncate))
        End If
        If Len(Trim(M7)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc7}", ReqTrun(TU(M7), Truncate))
        End If
        If Len(Trim(M8)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc8}", ReqTrun(TU(M8), Truncate))
        End If
        If Len(Trim(M9)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc9}", ReqTrun(TU(M9), Truncate))
        End If
        If Len(Trim(M10)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc10}", ReqTrun(TU(M10), Truncate))
        End If

        If Len(Trim(M11)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc11}", ReqTrun(TU(M11), Truncate))
        End If
        If Len(Trim(M12)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc12}", ReqTrun(TU(M12), Truncate))
        End If
        If Len(Trim(M13)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc13}", ReqTrun(TU(M13), Truncate))
        End If
        If Len(Trim(M14)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc14}", ReqTrun(TU(M14), Truncate))
        End If
        If Len(Trim(M15)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc15}", ReqTrun(TU(M15), Truncate))
        End If
        If Len(Trim(M16)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc16}", ReqTrun(TU(M16), Truncate))
        End If
        If Len(Trim(M17)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc17}", ReqTrun(TU(M17), Truncate))
        End If
        If Len(Trim(M18)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc18}", ReqTrun(TU(M18), Truncate))
        End If
        If Len(Trim(M19)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc19}", ReqTrun(TU(M19), Truncate))
        End If
        If Len(Trim(M20)) > 0 Then
            ReqCode = Replace(ReqCode, "{Misc20}", ReqTrun(TU(M20), Truncate))
        End If


        ' The stripped scheme, not the partly filled code, decides whether numbering applies.
        ' ReqCode2 keeps the template with the token intact, so each retry substitutes a fresh
        ' number into the same text. For example, a stored last number of 41 first tries 42, then
        ' 43 if 42 is taken.
        If InStr(ReqCodeScheme, "{Next#}") > 0 Then
            LastNumber = LastNumber + 1
            ReqCode2 = ReqCode
            ReqCode = Replace(ReqCode2, "{Next#}", CStr(ZeroPad(Trim(CStr(LastNumber)), Pad)))
            ' At most ten candidates are checked. The counter is written back only once a free
            ' code is found. The update has no WHERE clause, so every row of the chosen table
            ' receives the new last number.
            For ct = 0 To 9
                If IsDup("code", ReqCode, "requisition", ConString) = True Then
                    LastNumber = LastNumber + 1
                    ReqCode = Replace(ReqCode2, "{Next#}", CStr(ZeroPad(Trim(CStr(LastNumber)), Pad)))

                Else

                    OKJobCode = True

                    Dim cmd2 As SqlCommand
                    If OldNew = "OLD" Then
                        cmd2 = New SqlCommand("update setup set reqautonumberlast=" & Trim(CStr(LastNumber)), con)
                    Else
                        cmd2 = New SqlCommand("update setupcreatereqform set reqautonumberlast=" & Trim(CStr(LastNumber)), con)
                    End If
                    cmd2.ExecuteNonQuery()
                    ReqCode = Replace(ReqCode2, "{Next#}", CStr(ZeroPad(Trim(CStr(LastNumber)), Pad)))
                    Exit For
                End If
            Next


            ' When all ten candidates are duplicates, the stored counter is left unchanged and the
            ' connection is closed before the failure marker is returned.
            If OKJobCode = False Then
                ReqCode3 = "CANTFINDONE"
                con.Close()
                Return ReqCode3
            End If


        Else
            OKJobCode = True ' no next # within the requisition number
        End If

        ' The code with {NextGroup#} removed becomes the key in reqcodeschemes, so each distinct
        ' prefix keeps its own counter. Because {Next#} was already filled in, the key includes
        ' that number. For example, "AB-{NextGroup#}" uses the key "AB-".
        If InStr(ReqCodeScheme, "{NextGroup#}") > 0 Then
            UseAsIs = Replace(ReqCode, "{NextGroup#}", "")
            ReqCode2 = ReqCode
            ' A second connection carries the reader, because con must still run the update or
            ' insert while drXX is open.
            Dim con2 As New SqlConnection(ConString)
            con2.Open()
            Dim sSel As String
            Dim cmdXX As SqlCommand
            Dim drXX As SqlDataReader
            ' The stored scheme is upper-cased and right-trimmed before comparison, but UseAsIs is
            ' sent as built. A match therefore needs UseAsIs to be upper case with no trailing
            ' spaces.
            sSel = "select seq,lastnumber from reqcodeschemes where rtrim(upper(reqscheme))=@reqscheme"
            cmdXX = New SqlCommand(sSel, con2)
            cmdXX.Parameters.AddWithValue("@reqscheme", UseAsIs)
            drXX = cmdXX.ExecuteReader()
            If drXX.HasRows = True Then
                'add 1 to lastnumber in this table
                drXX.Read()
                Dim SchemeID As String
                SchemeID = FN(drXX, "seq")
                Dim JustGrabTheNextNumber As Integer
                ' Only the first matching row is read. A NULL lastnumber starts the group at 1;
                ' otherwise numbering resumes at the stored value plus one, so a stored 7 tries 8
                ' first.
                If IsDBNull(drXX("lastnumber")) = True Then
                    JustGrabTheNextNumber = 1
                Else
                    JustGrabTheNextNumber = CInt(drXX("lastnumber") + 1)
                End If

                ReqCode = Replace(ReqCode2, "{NextGroup#}", CStr(ZeroPad(Trim(CStr(JustGrabTheNextNumber)), Pad)))
                For ct = 0 To 9
                    If IsDup("code", ReqCode, "requisition", ConString) = True Then
                        JustGrabTheNextNumber = JustGrabTheNextNumber + 1
                        ReqCode = Replace(ReqCode2, "{NextGroup#}", CStr(ZeroPad(Trim(CStr(JustGrabTheNextNumber)), Pad)))

                    Else
                        OKJobCode2 = True
                        Dim cmd3 As SqlCommand
                        ' The accepted number is written back by the row's seq through con, so the
                        ' next call for this prefix continues after it.
                        cmd3 = New SqlCommand("update reqcodeschemes set lastnumber=" & Trim(CStr(JustGrabTheNextNumber)) & " where seq=" & SchemeID, con)
                        cmd3.ExecuteNonQuery()
                        ReqCode = Replace(ReqCode2, "{NextGroup#}", CStr(ZeroPad(Trim(CStr(JustGrabTheNextNumber)), Pad)))
                        Exit For
                    End If
                Next
            Else

                ' With no row for this prefix, the group starts at 1. A row is inserted only once
                ' a free code is found, holding the accepted number, e.g. 3 if codes ending in 1
                ' and 2 already exist.
                ReqCode = Replace(ReqCode2, "{NextGroup#}", CStr(ZeroPad("1", Pad)))

                Dim NewGroupNumber As Integer = 1
                For ct = 0 To 9
                    If IsDup("code", ReqCode, "requisition", ConString) = True Then
                        NewGroupNumber = NewGroupNumber + 1
                        ReqCode = Replace(ReqCode2, "{NextGroup#}", CStr(ZeroPad(Trim(CStr(NewGroupNumber)), Pad)))

                    Else
                        OKJobCode2 = True
                        Dim cmd3 As SqlCommand
                        cmd3 = New SqlCommand("insert reqcodeschemes(reqscheme,lastnumber) values(@reqscheme,@lastnumber)", con)
                        cmd3.Parameters.AddWithValue("@reqscheme", UseAsIs)
                        cmd3.Parameters.AddWithValue("@lastnumber", NewGroupNumber)
                        cmd3.ExecuteNonQuery()
                        ReqCode = Replace(ReqCode2, "{NextGroup#}", CStr(ZeroPad(Trim(CStr(NewGroupNumber)), Pad)))
                        Exit For
                    End If
                Next

            End If
            ' The reader and both connections are closed before the failure check, so returning
            ' "CANTFINDONE" here leaves nothing open.
            drXX.Close()
            con2.Close()
            con.Close()

            If OKJobCode2 = False Then
                ReqCode3 = "CANTFINDONE"
                Return ReqCode3
            End If

        Else
            OKJobCode2 = True ' no next# or NextGroup# within the requisition number
            con.Close()
        End If

        ' Every successful path reaches this point with con already closed, and the code is passed
        ' through FL with 30.
        ReqCode3 = FL(ReqCode, 30)


        Return ReqCode3

    End Function

    ''' <summary>
    ''' Copies the questions of requisition WhichReq into appreqquestions for application
    ''' WhichApplnum with blank answers, skipping any that AppHasReqQuestion reports as already
    ''' present. Questions are read through con and written through conX. conX must be a different
    ''' connection, because the reader stays open on con while the inserts run. Nothing happens when
    ''' either WhichApplnum or WhichReq is blank.
    ''' </summary>
    Public Shared Sub PopAppReqQuestions(ByVal WhichApplnum As String, ByVal WhichReq As String, ByVal AppReqSeq As String, ByRef con As SqlConnection, ByRef conX As SqlConnection, ByVal ChangedBy As String)

        If Len(Trim(WhichApplnum)) > 0 And Len(Trim(WhichReq)) > 0 Then
            Dim cmdReqQuest As SqlCommand
            Dim drReqQuest As SqlDataReader
            Dim sSel As String
            ' Rows come in qorder order, with seq breaking ties, so inserted rows follow the
            ' requisition's question order.
            sSel = "select rq.seq,rq.qseq,rq.qorder from reqquestions rq where rtrim(upper(rq.code))=@code order by rq.qorder, rq.seq"

            cmdReqQuest = New SqlCommand(sSel, con)
            cmdReqQuest.Parameters.AddWithValue("@code", TU(WhichReq))
            drReqQuest = cmdReqQuest.ExecuteReader()

            If drReqQuest.HasRows = True Then
                Do While drReqQuest.Read()
                    'Update or insert
                    If Len(Trim(FN(drReqQuest, "qseq"))) > 0 Then
                        ' The existence check uses the reqquestions seq, the same value the insert
                        ' stores in the qseq column. The question's own qseq goes into oseq.
                        If AppHasReqQuestion(WhichApplnum, AppReqSeq, FN(drReqQuest, "seq"), conX) = False Then

                            Dim cmd2 As SqlCommand
                            Dim Sql2 As String
                            ' The custom "MM/dd/yyyy" format writes the culture's date separator
                            ' in place of "/". "T" is the current culture's long time pattern. The
                            ' qorder value goes through FBN before being placed in the SQL text.
                            Sql2 = "insert appreqquestions(appreqseq,applnum,qseq,answer,changedby,changedate,changetime,qorder,oseq) values(@appreqseq,@applnum," & FN(drReqQuest, "seq") & ",'',@changedby,'" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "'," & FBN(FN(drReqQuest, "qorder")) & "," & FN(drReqQuest, "qseq") & ")"
                            cmd2 = New SqlCommand(Sql2, conX)
                            cmd2.Parameters.AddWithValue("@appreqseq", AppReqSeq)
                            cmd2.Parameters.AddWithValue("@applnum", WhichApplnum)
                            cmd2.Parameters.AddWithValue("@changedby", TU(ChangedBy))
                            cmd2.ExecuteNonQuery()
                        End If
                    End If

                Loop

            End If
            drReqQuest.Close()

        End If

    End Sub

    ''' <summary>
    ''' Builds option tags from appapplicationdd rows for WhichSeq in ddchoice order. Unlike
    ''' FindReqQDD, the comparison always runs, so a blank Answer marks any blank choice as
    ''' selected. The caller's connection must have no other open reader.
    ''' </summary>
    Public Shared Function PopAppQDD(ByVal WhichSeq As String, ByRef con As SqlConnection, ByVal Answer As String) As String

        Dim drDD As SqlDataReader
        Dim sSel As String
        Dim cmdDD As SqlCommand
        Dim displayString As String = ""

        sSel = "select * from appapplicationdd where qseq=@qseq order by ddchoice"

        cmdDD = New SqlCommand(sSel, con)
        cmdDD.Parameters.AddWithValue("@qseq", SeqParam(WhichSeq))
        drDD = cmdDD.ExecuteReader()

        If drDD.HasRows = True Then

            Do While drDD.Read()
                Dim Sel As String = ""
                If Trim(Answer) = Trim(FN(drDD, "ddchoice")) Then
                    Sel = " selected "
                End If
                displayString = displayString & "<option " & Sel & "value=""" & Trim(FN(drDD, "ddchoice")) & """>" & Trim(FN(drDD, "ddchoice")) & vbCrLf
            Loop
        End If

        drDD.Close()

        Return displayString

    End Function

    ''' <summary>
    ''' Works like PopAppQDD over invitequestionsdd. It selects the same rows that
    ''' InviteQDDMaxLength measures.
    ''' </summary>
    Public Shared Function PopInviteQDD(ByVal WhichSeq As String, ByRef con As SqlConnection, ByVal Answer As String) As String

        Dim drDD As SqlDataReader
        Dim sSel As String
        Dim cmdDD As SqlCommand
        Dim displayString As String = ""

        sSel = "select * from invitequestionsdd where qseq=@qseq order by ddchoice"

        cmdDD = New SqlCommand(sSel, con)
        cmdDD.Parameters.AddWithValue("@qseq", SeqParam(WhichSeq))
        drDD = cmdDD.ExecuteReader()

        If drDD.HasRows = True Then

            Do While drDD.Read()
                Dim Sel As String = ""
                If Trim(Answer) = Trim(FN(drDD, "ddchoice")) Then
                    Sel = " selected "
                End If
                displayString = displayString & "<option " & Sel & "value=""" & Trim(FN(drDD, "ddchoice")) & """>" & Trim(FN(drDD, "ddchoice")) & vbCrLf
            Loop
        End If

        drDD.Close()

        Return displayString

    End Function

    ''' <summary>
    ''' Maps a zone name, after TU, to a whole-hour UTC offset. Indiana shares Eastern's value and
    ''' Arizona shares Mountain's. The fixed numbers match standard-time offsets, and nothing here
    ''' adjusts for daylight saving. An unknown or blank name returns 0.
    ''' </summary>
    Public Shared Function TransTZ(ByVal TZ As String) As Integer
        Dim FindTZ As Integer = 0
        Select Case TU(TZ)
            Case "ATLANTIC"
                FindTZ = -4
            Case "EASTERN"
                FindTZ = -5
            Case "CENTRAL"
                FindTZ = -6
            Case "INDIANA"
                FindTZ = -5
            Case "MOUNTAIN"
                FindTZ = -7
            Case "ARIZONA"
                FindTZ = -7
            Case "PACIFIC"
                FindTZ = -8
            Case "ALASKA"
                FindTZ = -9
            Case "HAWAII"
                FindTZ = -10
        End Select
        Return FindTZ

    End Function

    ''' <summary>
    ''' Turns a range code into a cutoff date counted back from today. Every month counts as 31 days
    ''' and every year as 365, so "3M" gives 93 days before today. An unknown code returns 1/1/1900,
    ''' a cutoff earlier than most stored dates.
    ''' </summary>
    Public Shared Function TransRange(ByVal WhichRange As String) As Date
        Dim dt As Date = CDate("1/1/1900")
        Select Case TU(WhichRange)
            Case "0D"
                dt = Today
            Case "1D"
                dt = DateAdd(DateInterval.Day, -1, Today)
            Case "2D"
                dt = DateAdd(DateInterval.Day, -2, Today)
            Case "3D"
                dt = DateAdd(DateInterval.Day, -3, Today)
            Case "5D"
                dt = DateAdd(DateInterval.Day, -5, Today)
            Case "7D"
                dt = DateAdd(DateInterval.Day, -7, Today)
            Case "2W"
                dt = DateAdd(DateInterval.Day, -14, Today)
            Case "3W"
                dt = DateAdd(DateInterval.Day, -21, Today)
            Case "1M"
                dt = DateAdd(DateInterval.Day, -31, Today)
            Case "2M"
                dt = DateAdd(DateInterval.Day, -62, Today)
            Case "3M"
                dt = DateAdd(DateInterval.Day, -93, Today)
            Case "4M"
                dt = DateAdd(DateInterval.Day, -124, Today)
            Case "6M"
                dt = DateAdd(DateInterval.Day, -183, Today)
            Case "1Y"
                dt = DateAdd(DateInterval.Day, -365, Today)
            Case ("2Y")
                dt = DateAdd(DateInterval.Day, -730, Today)
        End Select
        Return dt

    End Function

    ''' <summary>
    ''' Returns the length of the longest trimmed ddchoice among the rows PopInviteQDD renders for
    ''' the same WhichSeq. For example, "Yes" and "Maybe" give 5. It returns 0 when there are no
    ''' rows or WhichSeq is blank.
    ''' </summary>
    Public Shared Function InviteQDDMaxLength(ByVal WhichSeq As String, ByRef con As SqlConnection) As Integer

        Dim drDD As SqlDataReader
        Dim sSel As String
        Dim cmdDD As SqlCommand
        Dim MaxLength As Integer = 0
        Dim Temp As Integer

        sSel = "select * from invitequestionsdd where qseq=@qseq order by ddchoice"

        cmdDD = New SqlCommand(sSel, con)
        cmdDD.Parameters.AddWithValue("@qseq", SeqParam(WhichSeq))
        drDD = cmdDD.ExecuteReader()

        If drDD.HasRows = True Then

            Do While drDD.Read()

                Temp = Len(Trim(FN(drDD, "ddchoice")))
                If Temp > MaxLength Then
                    MaxLength = Temp
                End If

            Loop

        End If

        drDD.Close()

        InviteQDDMaxLength = MaxLength

    End Function

    ''' <summary>
    ''' A blank or whitespace value is sent as DBNull. Because "qseq = NULL" is never true in SQL,
    ''' such a query returns no rows rather than failing. Any other value is trimmed.
    ''' </summary>
    Private Shared Function SeqParam(ByVal Value As String) As Object
        If Len(Trim(Value)) = 0 Then
            Return DBNull.Value
        End If
        Return Trim(Value)
    End Function

End Class
End Namespace
