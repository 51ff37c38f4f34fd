' Keeps per-user inbox rows in the favorites table, where each row links one user to one applicant
' number. IsInInbox checks membership on a connection the caller has already opened. AddToInbox
' uses that check before inserting, so the same applicant is not added twice for one user.
' IsFirstInInbox and IsLastInInbox each open their own connections from a connection string and
' join favorites to applicant to compare an applicant against the ends of the sorted inbox.
' NumbertoLetter is a separate lookup from numeric codes to single characters.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.DBNull
Imports Telerik.Web.UI

Partial Public Class AllCRFunctions

    ''' <summary>
    ''' Maps a code to one character through the fixed Select Case table below. The key is whatever
    ''' TU returns for the number. Any code not in the table yields 999, which comes back as the
    ''' string "999", so callers can treat that value as "no match".
    ''' </summary>
    Friend Shared Function NumbertoLetter(ByVal WhichNumber As Double) As String
        Dim sMod As String
        sMod = TU(WhichNumber)

        Select Case sMod
            Case 116
                Return "A"
            Case 237
                Return "B"
            Case 357
                Return "C"
            Case 413
                Return "D"
            Case 547
                Return "E"
            Case 168
                Return "F"
            Case 263
                Return "G"
            Case 348
                Return "H"
            Case 456
                Return "I"
            Case 527
                Return "J"
            Case 121
                Return "K"
            Case 246
                Return "L"
            Case 376
                Return "M"
            Case 412
                Return "N"
            Case 533
                Return "O"
            Case 126
                Return "P"
            Case 258
                Return "Q"
            Case 322
                Return "R"
            Case 423
                Return "S"
            Case 538
                Return "T"
            Case 162
                Return "U"
            Case 211
                Return "V"
            Case 364
                Return "W"
            Case 455
                Return "X"
            Case 566
                Return "Y"
            Case 150
                Return "Z"
            Case 236
                Return "1"
            Case 335
                Return "2"
            Case 445
                Return "3"
            Case 560
                Return "4"
            Case 177
                Return "5"
            Case 228
                Return "6"
            Case 359
                Return "7"
            Case 417
                Return "8"
            Case 518
                Return "9"
            Case 139
                Return "0"
            Case 234
                Return "!"
            Case 369
                Return "@"
            Case 449
                Return "#"
            Case 565
                Return "$"
            Case 129
                Return "%"
            Case 214
                Return "^"
            Case 361
                Return "&"
            Case 443
                Return "*"
            Case 571
                Return "("
            Case 151
                Return ")"
            Case 275
                Return "`"
            Case 372
                Return "~"
            Case 444
                Return "<"
            Case 524
                Return ">"
            Case 115
                Return "."
            Case 240
                Return ","
            Case 331
                Return "/"
            Case 470
                Return "?"
            Case 552
                Return ";"
            Case 167
                Return ":"
            Case 230
                Return "{"
            Case 342
                Return "}"
            Case 420
                Return "["
            Case 554
                Return "]"
            Case 174
                Return "\"
            Case 253
                Return "|"
            Case 373
                Return "-"
            Case 432
                Return "_"
            Case 525
                Return "="
            Case 119
                Return "+"
            Case 241
                Return "'"
            Case Else
                Return 999
        End Select

    End Function
#Region "INBOX"

    ''' <summary>
    ''' Returns True when at least one favorites row exists for this applicant and user. The userid
    ''' column is trimmed and upper-cased on the SQL side before it is compared. The connection must
    ''' already be open, and the reader is closed before returning so the caller can keep using the
    ''' same connection.
    ''' </summary>
    Public Shared Function IsInInbox(ByVal WhichApplnum As String, ByVal WhichUser As String, ByRef con As SqlConnection) As Boolean
        IsInInbox = False
        Dim cmdtemp As New SqlCommand("select seq from favorites where applnum=@applnum and rtrim(upper(userid))=@userid", con)
        cmdtemp.Parameters.AddWithValue("@applnum", WhichApplnum)
        cmdtemp.Parameters.AddWithValue("@userid", If(TU(WhichUser), ""))
        Dim dtrTemp As SqlDataReader
        dtrTemp = cmdtemp.ExecuteReader
        If dtrTemp.HasRows = True Then
            IsInInbox = True
        Else
            IsInInbox = False
        End If
        dtrTemp.Close()
    End Function
    ''' <summary>
    ''' Returns True when WhichApplnum is the first row of the user's inbox in the requested sort
    ''' order. An empty inbox gives False. A blank WhichSort or "LASTNAME" sorts by last then first
    ''' name; any other value is quoted and used as the leading sort key.
    ''' </summary>
    Public Shared Function IsFirstInInbox(ByVal WhichApplnum As String, ByVal WhichUser As String, ByVal ConString As String, ByVal WhichSort As String) As Boolean
        Dim cmdTemp As SqlCommand
        Dim conTemp, conTemp1 As SqlConnection
        Dim dtrTemp As SqlDataReader
        Dim SQLstring As String
        IsFirstInInbox = False
        Dim sSort As String
        If Len(Trim(WhichSort)) <= 0 Then
            sSort = " order by a.lastname,a.firstname"
        ElseIf TU(WhichSort) = "LASTNAME" Then
            sSort = " order by a.lastname,a.firstname"
        Else
            ' For example, WhichSort "a.city" becomes " order by
            ' [a].[city],a.lastname,a.firstname"; last and first name break ties.
            sSort = " order by " & QuoteSortColumn(WhichSort) & ",a.lastname,a.firstname"
        End If
        SQLstring = "select i.seq,i.applnum,a.lastname,a.firstname from favorites i, applicant a where i.applnum=a.applnum and rtrim(upper(i.userid))=@userid " & sSort
        conTemp1 = New SqlConnection(ConString)
        ' Trial run of the built query on a throwaway connection. If it fails, for example because
        ' the sort column does not exist, the catch block swaps in the default name ordering and
        ' logs the error. This way the real query below does not fail for the same reason.
        Try
            conTemp1.Open()
            Dim cmdTemp1 As New SqlCommand(SQLstring, conTemp1)
            cmdTemp1.Parameters.AddWithValue("@userid", If(TU(WhichUser), ""))

            dtrTemp = cmdTemp1.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As System.Exception
            SQLstring = "select i.seq,i.applnum,a.lastname,a.firstname from favorites i, applicant a where i.applnum=a.applnum and rtrim(upper(i.userid))=@userid order by lastname, firstname"
            WriteLog(ex, TU(WhichUser), ConString)
        Finally
            conTemp1.Close()
        End Try
        ' The reader is left unassigned when the trial query threw, so Close is wrapped to ignore
        ' that case.
        Try
            dtrTemp.Close()
        Catch ex As System.Exception
        End Try

        conTemp = New SqlConnection(ConString)
        conTemp.Open()
        cmdTemp = New SqlCommand(SQLstring, conTemp)
        cmdTemp.Parameters.AddWithValue("@userid", If(TU(WhichUser), ""))
        ' CloseConnection makes the dtrTemp.Close() call at the end also close conTemp.
        dtrTemp = cmdTemp.ExecuteReader(CommandBehavior.CloseConnection)

        If dtrTemp.HasRows = False Then
            IsFirstInInbox = False
        Else
            ' Only the first row is read; its applicant number is compared with WhichApplnum after
            ' both values go through TU.
            dtrTemp.Read()
            If TU(FN(dtrTemp, "applnum")) = TU(WhichApplnum) Then
                IsFirstInInbox = True
            End If
        End If
        dtrTemp.Close()
    End Function
    ''' <summary>
    ''' Mirror of IsFirstInInbox. Every sort key is reversed to descending, so the first row read
    ''' here is the last row of the ascending inbox. An empty inbox gives False.
    ''' </summary>
    Public Shared Function IsLastInInbox(ByVal WhichApplnum As String, ByVal WhichUser As String, ByVal ConString As String, ByVal WhichSort As String) As Boolean
        Dim cmdTemp As SqlCommand
        Dim conTemp, conTemp1 As SqlConnection
        Dim dtrTemp As SqlDataReader
        Dim SQLstring As String
        IsLastInInbox = False
        Dim sSortDesc As String, sSort As String
        If Len(Trim(WhichSort)) <= 0 Then
            sSort = " order by a.lastname desc,a.firstname desc"
        ElseIf TU(WhichSort) = "LASTNAME" Then
            sSort = " order by a.lastname desc,a.firstname desc"
        Else
            ' Each part of the order by clause takes its own desc. For example, "a.city" becomes "
            ' order by [a].[city] desc,a.lastname desc,a.firstname desc".
            sSort = " order by " & QuoteSortColumn(WhichSort) & " desc,a.lastname desc,a.firstname desc"
        End If
        SQLstring = "select i.seq,i.applnum,a.lastname,a.firstname from favorites i, applicant a where i.applnum=a.applnum and rtrim(upper(i.userid))=@userid " & sSort

        conTemp1 = New SqlConnection(ConString)
        ' Same trial run as in IsFirstInInbox. On failure it falls back to descending last and
        ' first name ordering and logs the error.
        Try
            conTemp1.Open()
            Dim cmdTemp1 As New SqlCommand(SQLstring, conTemp1)
            cmdTemp1.Parameters.AddWithValue("@userid", If(TU(WhichUser), ""))

            dtrTemp = cmdTemp1.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As System.Exception
            SQLstring = "select i.seq,i.applnum,a.lastname,a.firstname from favorites i, applicant a where i.applnum=a.applnum and rtrim(upper(i.userid))=@userid order by lastname desc, firstname desc"
            WriteLog(ex, TU(WhichUser), ConString)
        Finally
            conTemp1.Close()
        End Try
        ' The reader may never have been assigned if the trial query threw, so any error on Close
        ' is ignored.
        Try
            dtrTemp.Close()
        Catch ex As System.Exception
        End Try

        conTemp = New SqlConnection(ConString)

        conTemp.Open()
        cmdTemp = New SqlCommand(SQLstring, conTemp)
        cmdTemp.Parameters.AddWithValue("@userid", If(TU(WhichUser), ""))
        ' Closing the reader after the comparison also closes conTemp, because of CloseConnection.
        dtrTemp = cmdTemp.ExecuteReader(CommandBehavior.CloseConnection)

        If dtrTemp.HasRows = False Then
            IsLastInInbox = False
        Else
            dtrTemp.Read()
            If TU(FN(dtrTemp, "applnum")) = TU(WhichApplnum) Then
                IsLastInInbox = True
            End If
        End If
        dtrTemp.Close()
    End Function

    ''' <summary>
    ''' Turns a possibly dotted column name into a quoted identifier that can be placed directly in
    ''' an order by clause. It splits on dots, trims each part and quotes it with
    ''' SqlCommandBuilder.QuoteIdentifier, which adds square brackets and doubles any closing
    ''' bracket. For example, " a.city " becomes "[a].[city]". A name without dots gives one quoted
    ''' part.
    ''' </summary>
    Private Shared Function QuoteSortColumn(ByVal WhichSort As String) As String
        Dim parts() As String = Trim(WhichSort).Split("."c)
        Using builder As New SqlCommandBuilder()
            For i As Integer = 0 To parts.Length - 1
                parts(i) = builder.QuoteIdentifier(Trim(parts(i)))
            Next
        End Using
        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' Adds the applicant to one user's inbox unless a row already exists for that user. Nothing
    ''' happens when Applnum is blank. WhichType picks the target user: "RECRUITER"/"R" uses the
    ''' recruiter field of the requisition, "SUPERVISOR"/"S" uses its supervisor field, and any
    ''' other type uses UserID directly. The caller's open connection is used for both the lookups
    ''' and the insert.
    ''' </summary>
    Public Shared Sub AddToInbox(ByVal Applnum As String, ByVal UserID As String, ByVal WhichType As String, ByVal Req As String, ByVal ChangedBy As String, ByRef con As SqlConnection)
        'check if recruiter is in the inbox
        Dim cmd As SqlCommand
        If Len(Trim(Applnum)) > 0 Then
            If TU(WhichType) = "RECRUITER" Or TU(WhichType) = "R" Then
                ' VB's And evaluates both sides, so the recruiter lookup runs even when Req is
                ' blank. The insert still needs both a non-blank Req and a non-blank recruiter.
                If Len(Trim(Req)) > 0 And Len(Trim(TU(FindReqFieldCon(TU(Req), "recruiter", con)))) > 0 Then
                    If IsInInbox(Applnum, Trim(TU(FindReqFieldCon(TU(Req), "recruiter", con))), con) = False Then
                        ' The change date and time are built into the SQL text from the server
                        ' clock. The date uses month/day/four-digit-year, and the time uses the
                        ' current culture's long time pattern. Only the user, applicant,
                        ' requisition and changer are passed as parameters.
                        cmd = New SqlCommand("insert favorites(userid,applnum,req,changedby,changedate,changetime) values(@userid,@applnum,@req,@changedby,'" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')", con)
                        cmd.Parameters.AddWithValue("@userid", If(TU(FindReqFieldCon(TU(Req), "recruiter", con)), ""))
                        cmd.Parameters.AddWithValue("@applnum", Applnum)
                        cmd.Parameters.AddWithValue("@req", If(TU(Req), ""))
                        cmd.Parameters.AddWithValue("@changedby", If(ChangedBy, ""))
                        cmd.ExecuteNonQuery()
                    End If
                End If
            ElseIf TU(WhichType) = "SUPERVISOR" Or TU(WhichType) = "S" Then
                ' Same pattern as the recruiter branch, reading the supervisor field of the
                ' requisition instead.
                If Len(Trim(Req)) > 0 And Len(Trim(TU(FindReqFieldCon(TU(Req), "supervisor", con)))) > 0 Then
                    If IsInInbox(Applnum, Trim(TU(FindReqFieldCon(TU(Req), "supervisor", con))), con) = False Then
                        cmd = New SqlCommand("insert favorites(userid,applnum,req,changedby,changedate,changetime) values(@userid,@applnum,@req,@changedby,'" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')", con)
                        cmd.Parameters.AddWithValue("@userid", If(TU(FindReqFieldCon(TU(Req), "supervisor", con)), ""))
                        cmd.Parameters.AddWithValue("@applnum", Applnum)
                        cmd.Parameters.AddWithValue("@req", If(TU(Req), ""))
                        cmd.Parameters.AddWithValue("@changedby", If(ChangedBy, ""))
                        cmd.ExecuteNonQuery()
                    End If
                End If
            ElseIf Len(Trim(UserID)) > 0 Then
                ' The duplicate check and the insert below both pass the user ID through TU, so
                ' the value checked matches the value stored.
                If IsInInbox(Applnum, TU(UserID), con) = False Then
                    cmd = New SqlCommand("insert favorites(userid,applnum,req,changedby,changedate,changetime) values(@userid,@applnum,@req,@changedby,'" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')", con)
                    cmd.Parameters.AddWithValue("@userid", If(TU(UserID), ""))
                    cmd.Parameters.AddWithValue("@applnum", Applnum)
                    cmd.Parameters.AddWithValue("@req", If(TU(Req), ""))
                    cmd.Parameters.AddWithValue("@changedby", If(ChangedBy, ""))
                    cmd.ExecuteNonQuery()
                End If
            End If
        End If

    End Sub

#End Region

End Class
