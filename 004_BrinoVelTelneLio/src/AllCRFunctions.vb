' Shared helpers for a requisition and applicant system. One group formats strings: file names,
' two-digit padding, truncation, day, duration and yes/no labels, and character checks. The other
' group runs database lookups that answer a yes/no or count question. All lookups except IsDup run
' their command on an open SqlConnection passed in by the caller, read a SqlDataReader and close
' it before returning, so the caller can issue the next command on the same connection. IsDup
' instead opens its own connection from a connection string and lets the reader close it.
' CheckAppDup runs up to four applicant queries, chosen by a setup value, and joins their results
' into one star-separated list.
Imports Telerik.Web.UI
Imports System.Data.sqlclient
Imports TSHAK.Components
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Web.Mail
Partial Public Class AllCRFunctions

    ''' <summary>
    ''' Builds a name from SID followed by month, day, year, minute and second of the current time,
    ''' then adds an extension picked by WhichType. The parts are not zero-padded and the hour is
    ''' not included, so month 1 day 12 and month 11 day 2 both yield "112" in the name.
    ''' </summary>
    Public Shared Function MakeFileName(ByVal SID As String, ByVal WhichType As String) As String
        If TU(WhichType) = "TXT" Then
            Return TU(SID) & Trim(CStr(Month(Today))) & Trim(CStr(Day(Today))) & Trim(CStr(Year(Today))) & Trim(CStr(Minute(TimeOfDay))) & Trim(CStr(Second(TimeOfDay))) & ".txt"
        ElseIf TU(WhichType) = "PDF" Then
            Return TU(SID) & Trim(CStr(Month(Today))) & Trim(CStr(Day(Today))) & Trim(CStr(Year(Today))) & Trim(CStr(Minute(TimeOfDay))) & Trim(CStr(Second(TimeOfDay))) & ".pdf"
        ElseIf TU(WhichType) = "DOC" Then
            Return TU(SID) & Trim(CStr(Month(Today))) & Trim(CStr(Day(Today))) & Trim(CStr(Year(Today))) & Trim(CStr(Minute(TimeOfDay))) & Trim(CStr(Second(TimeOfDay))) & ".doc"
        ElseIf TU(WhichType) = "RTF" Then
            Return TU(SID) & Trim(CStr(Month(Today))) & Trim(CStr(Day(Today))) & Trim(CStr(Year(Today))) & Trim(CStr(Minute(TimeOfDay))) & Trim(CStr(Second(TimeOfDay))) & ".rtf"
        ElseIf TU(WhichType) = "XML" Then
            Return TU(SID) & Trim(CStr(Month(Today))) & Trim(CStr(Day(Today))) & Trim(CStr(Year(Today))) & Trim(CStr(Minute(TimeOfDay))) & Trim(CStr(Second(TimeOfDay))) & ".xml"
        ElseIf TU(WhichType) = "HTM" Then
            Return TU(SID) & Trim(CStr(Month(Today))) & Trim(CStr(Day(Today))) & Trim(CStr(Year(Today))) & Trim(CStr(Minute(TimeOfDay))) & Trim(CStr(Second(TimeOfDay))) & ".htm"
        Else
            ' Any type other than the six listed produces the same name with no extension.
            Return TU(SID) & Trim(CStr(Month(Today))) & Trim(CStr(Day(Today))) & Trim(CStr(Year(Today))) & Trim(CStr(Minute(TimeOfDay))) & Trim(CStr(Second(TimeOfDay)))
        End If

    End Function

    ''' <summary>
    ''' Trims the input and returns exactly two characters: "" gives "00", "7" gives "07", "12"
    ''' stays "12", and "123" keeps only its leftmost two, "12".
    ''' </summary>
    Public Shared Function Make2(ByVal WhichField As String) As String
        If Len(Trim(WhichField)) = 0 Then
            Return "00"
        ElseIf Len(Trim(WhichField)) = 1 Then
            Return "0" & Trim(WhichField)
        ElseIf Len(Trim(WhichField)) = 2 Then
            Return Trim(WhichField)
        Else
            Return Left(Trim(WhichField), 2)
        End If
    End Function
    ''' <summary>
    ''' Both 999 and 0 mean "no limit" and return the whole trimmed text. Any other length keeps the
    ''' leftmost characters, so ("  abcdef ", 3) gives "abc". A negative length makes Left raise an
    ''' ArgumentException.
    ''' </summary>
    Public Shared Function ReqTrun(ByVal WhichField As String, ByVal WhichLength As Integer) As String
        Select Case WhichLength
            Case 999
                Return Trim(WhichField)
            Case 0
                Return Trim(WhichField)
            Case Else
                Return Left(Trim(WhichField), WhichLength)
        End Select

    End Function
    ''' <summary>
    ''' The numbering runs from 0 for Sunday to 6 for Saturday, the same as the DayOfWeek
    ''' enumeration. A value from VB's Weekday, which counts Sunday as 1, would need 1 subtracted
    ''' first. Values outside 0 to 6 return an empty string.
    ''' </summary>
    Public Shared Function TransDOW(ByVal WhichDOW As Integer) As String
        Select Case WhichDOW
            Case 0
                Return "Sunday"
            Case 1
                Return "Monday"
            Case 2
                Return "Tuesday"
            Case 3
                Return "Wednesday"
            Case 4
                Return "Thursday"
            Case 5
                Return "Friday"
            Case 6
                Return "Saturday"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Sorts the requisition's approval rows by approvalorder, highest first, and reads only the
    ''' first row. The result is True only when the given name matches the approver with the highest
    ''' order. No rows gives False. If several rows share the highest order, the query does not fix
    ''' which one is read.
    ''' </summary>
    Public Shared Function IsLastApprover(ByVal WhichReq As String, ByVal WhichApprover As String, ByRef con As sqlconnection) As Boolean
        Dim thisFound As Boolean = False
        Dim objSql2 As New sqlcommand("select seq, ApprovalName from ReqApproval where rtrim(upper(Code))=@code order by approvalorder desc", con)
        objSql2.Parameters.AddWithValue("@code", TU(WhichReq))
        Dim Rs2 As SqlDataReader
        Rs2 = objSql2.ExecuteReader()
        If Rs2.HasRows Then
            Rs2.Read()
            If TU(FN(Rs2, "approvalname")) = TU(WhichApprover) Then
                thisFound = True
            End If
        End If
        Rs2.Close()
        Return thisFound
    End Function
    ''' <summary>
    ''' Same rule as IsLastApprover, but for offer-letter approvals keyed by olseq and compared on
    ''' the approver column.
    ''' </summary>
    Public Shared Function IsLastOfferApprover(ByVal WhichSeq As String, ByVal WhichApprover As String, ByRef con As sqlconnection) As Boolean
        Dim thisFound As Boolean = False
        Dim objSql2 As New sqlcommand("select seq, approver  from offerletterapprovals where olseq=@olseq order by approvalorder desc", con)
        objSql2.Parameters.AddWithValue("@olseq", WhichSeq)
        Dim Rs2 As SqlDataReader
        Rs2 = objSql2.ExecuteReader()
        If Rs2.HasRows Then
            Rs2.Read()
            If TU(FN(Rs2, "approver")) = TU(WhichApprover) Then
                thisFound = True
            End If
        End If
        Rs2.Close()
        Return thisFound
    End Function
    ''' <summary>
    ''' regexString is treated as a pattern, not as literal text. Text containing characters such as
    ''' "." or "(" must be passed through Regex.Escape to be counted literally, and an invalid
    ''' pattern throws ArgumentException. Matches do not overlap, so counting "aa" in "aaaa" gives
    ''' 2.
    ''' </summary>
    Public Shared Function CountStrings(ByVal searchString As String, ByVal regexString As String) As Integer
        Dim re As New Regex(regexString)
        Return re.Matches(searchString).Count
    End Function
    ''' <summary>
    ''' "15", "30" and "45" are read as minutes and "1" to "6" as hours. Any other value comes back
    ''' exactly as passed in, without being trimmed.
    ''' </summary>
    Public Shared Function TransDuration(ByVal WhichDur As String) As String
        Select Case TU(WhichDur)
            Case "15"
                Return "15 Minutes"
            Case "30"
                Return "30 Minutes"
            Case "45"
                Return "45 Minutes"
            Case "1"
                Return "1 Hour"
            Case "2"
                Return "2 Hours"
            Case "3"
                Return "3 Hours"
            Case "4"
                Return "4 Hours"
            Case "5"
                Return "5 Hours"
            Case "6"
                Return "6 Hours"
            Case Else
                Return WhichDur
        End Select

    End Function
    ''' <summary>
    ''' Maps the codes Y, N and X to Yes, No and Withheld. Anything else, including an empty value,
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function TransYN(ByVal WhichCode As String) As String
        If TU(WhichCode) = "Y" Then
            Return "Yes"
        ElseIf TU(WhichCode) = "N" Then
            Return "No"
        ElseIf TU(WhichCode) = "X" Then
            Return "Withheld"
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns True when each character of the trimmed field appears somewhere in WhichChars. An
    ''' empty field or an empty character list also gives True.
    ''' </summary>
    Public Shared Function HasValidCharacters(ByVal WhichField As String, ByVal WhichChars As String) As Boolean
        Dim ReturnVal As Boolean = True
        If Len(Trim(WhichField)) > 0 And Len(Trim(WhichChars)) > 0 Then
            Dim StringLeft As String
            StringLeft = Trim(WhichField)
            For n As Integer = 1 To Len(Trim(WhichField))
                If InStr(WhichChars, Left(StringLeft, 1)) > 0 Then

                Else
                    ReturnVal = False
                    Exit For
                End If
                ' The remainder is trimmed again after each step, so inner spaces are skipped.
                ' Tracing "a b" against "ab": after "a" the rest becomes "b", after "b" it becomes
                ' "". InStr with an empty search string returns 1, so the extra passes succeed and
                ' the result is True.
                StringLeft = Trim(Mid(StringLeft, 2, 1000))
            Next

        End If
        Return ReturnVal
    End Function
    ''' <summary>
    ''' Looks for a space inside the trimmed field. Leading and trailing spaces are removed first,
    ''' so "  ab " gives False while "a b" gives True. The loop does not stop at the first space,
    ''' but later characters cannot turn the result back to False.
    ''' </summary>
    Public Shared Function HasSpace(ByVal WhichField As String) As Boolean
        Dim ReturnVal As Boolean = False
        If Len(Trim(WhichField)) > 0 Then
            Dim StringLeft As String
            StringLeft = Trim(WhichField)
            For n As Integer = 1 To Len(Trim(WhichField))
                If Len(Trim(Left(StringLeft, 1))) > 0 Then

                Else
                    ReturnVal = True
                End If
                StringLeft = Mid(StringLeft, 2, 1000)
            Next

        End If
        Return ReturnVal
    End Function
    ''' <summary>
    ''' Counts the rows of setupcreatereqform whose template is not blank. An empty table gives 0.
    ''' </summary>
    Public Shared Function CountCreateReqTemplates(ByRef con As sqlconnection) As Integer
        Dim ReturnVal As Integer = 0
        Dim objSql2 As New sqlcommand("select template from setupcreatereqform", con)
        Dim Rs2 As SqlDataReader
        Rs2 = objSql2.ExecuteReader()
        Dim CountThem As Integer = 0
        If Rs2.HasRows Then
            While Rs2.Read()
                If Len(Trim(FN(Rs2, "template"))) > 0 Then
                    CountThem = CountThem + 1
                End If
            End While
        End If
        Rs2.Close()
        ReturnVal = CountThem
        Return ReturnVal
    End Function
    ''' <summary>
    ''' Takes the createreqforms value from the first row returned for the user's login group. It
    ''' counts the non-blank entries that are each followed by "/". For "A/B//C" this counts A and
    ''' B, skips the empty entry between the slashes, and leaves "C" uncounted because no slash
    ''' follows it, giving 2.
    ''' </summary>
    Public Shared Function CountMyCreateReqTemplates(ByVal UserID As String, ByRef con As sqlconnection) As Integer
        Dim ReturnVal As Integer = 0
        Dim objSql2 As New sqlcommand("select l.username,lg.createreqforms from login l inner join logingroup lg on l.logingroup=lg.groupname where rtrim(upper(l.userid))=@userid", con)
        objSql2.Parameters.AddWithValue("@userid", TU(UserID))
        Dim Rs2 As SqlDataReader
        Rs2 = objSql2.ExecuteReader()
        Dim CountThem As Integer = 0
        Dim AllLeft As String
        If Rs2.HasRows Then
            Rs2.Read()
            AllLeft = Trim(FN(Rs2, "createreqforms"))
            ' A non-blank value with no slash at all, or a user with no matching row, leaves the
            ' count at 0.
            If Len(AllLeft) > 0 And InStr(AllLeft, "/") > 0 Then
                Do While InStr(AllLeft, "/") <> 0
                    If Len(Trim(Left(AllLeft, InStr(AllLeft, "/") - 1))) > 0 Then
                        CountThem = CountThem + 1
                    End If
                    ' Drops everything up to and including the first slash. The large length
                    ' argument simply takes the rest of the string.
                    AllLeft = Trim(Mid(AllLeft, (InStr(AllLeft, "/") + 1), 10000000))
                Loop
            End If
        End If
        Rs2.Close()
        ReturnVal = CountThem
        Return ReturnVal
    End Function
    ''' <summary>
    ''' True when any reqexport row exists for this job board and requisition. The job board value
    ''' is compared as passed.
    ''' </summary>
    Public Shared Function ReqIsOnExportList(ByVal WhichReq As String, ByVal JB As String, ByRef con As sqlconnection) As Boolean
        Dim thisFound As Boolean = False
        Dim objSql2 As New sqlcommand("select seq from reqexport where jobboard=@jobboard and rtrim(upper(code))=@code", con)
        objSql2.Parameters.AddWithValue("@jobboard", JB)
        objSql2.Parameters.AddWithValue("@code", TU(WhichReq))
        Dim Rs2 As SqlDataReader
        Rs2 = objSql2.ExecuteReader()
        If Rs2.HasRows Then
            thisFound = True
        Else
            thisFound = False
        End If
        Rs2.Close()
        Return thisFound
    End Function
    ''' <summary>
    ''' True when the applicant already has a row in appreq for the given requisition code.
    ''' </summary>
    Public Shared Function AppHasReq(ByVal Applnum As String, ByVal WhichReq As String, ByRef con As sqlconnection) As Boolean
        Dim thisFound As Boolean = False
        Dim objSql2 As New sqlcommand("select seq from appreq where applnum=@applnum and rtrim(upper(reqcode))=@reqcode", con)
        objSql2.Parameters.AddWithValue("@applnum", Applnum)
        objSql2.Parameters.AddWithValue("@reqcode", TU(WhichReq))
        Dim Rs2 As SqlDataReader
        Rs2 = objSql2.ExecuteReader()
        If Rs2.HasRows Then
            thisFound = True
        Else
            thisFound = False
        End If
        Rs2.Close()
        Return thisFound
    End Function
    ''' <summary>
    ''' Starts as True, and stays True without querying when any of the three arguments is blank.
    ''' Only a query that returns no rows yields False.
    ''' </summary>
    Public Shared Function AppHasReqQuestion(ByVal Applnum As String, ByVal AppReqSeq As String, ByVal QSeq As String, ByRef con As sqlconnection) As Boolean
        Dim thisFound As Boolean = True
        If Len(Trim(Applnum)) > 0 And Len(Trim(QSeq)) > 0 And Len(Trim(AppReqSeq)) > 0 Then
            Dim objSql2 As New sqlcommand("select seq from appreqquestions where applnum=@applnum and appreqseq=@appreqseq and qseq=@qseq", con)
            objSql2.Parameters.AddWithValue("@applnum", Applnum)
            objSql2.Parameters.AddWithValue("@appreqseq", TU(AppReqSeq))
            objSql2.Parameters.AddWithValue("@qseq", TU(QSeq))
            Dim Rs2 As SqlDataReader
            Rs2 = objSql2.ExecuteReader()
            If Rs2.HasRows Then
                thisFound = True
            Else
                thisFound = False
            End If
            Rs2.Close()
        End If
        Return thisFound
    End Function
    ''' <summary>
    ''' The result is returned by assigning to the function name rather than through a Return
    ''' statement.
    ''' </summary>
    Public Shared Function ReqHasQuestion(ByVal Req As String, ByVal QSeq As String, ByRef con As sqlconnection) As Boolean
        Dim objSql As New sqlcommand("select seq from reqquestions where rtrim(upper(code))=@code and qseq=@qseq", con)
        objSql.Parameters.AddWithValue("@code", TU(Req))
        objSql.Parameters.AddWithValue("@qseq", FBN(QSeq))
        Dim Rs As SqlDataReader
        Rs = objSql.ExecuteReader()
        If Rs.HasRows Then
            ReqHasQuestion = True
        Else
            ReqHasQuestion = False
        End If
        Rs.Close()
    End Function
    ''' <summary>
    ''' Reads the dupchecktype setup value and runs one query for each rule digit found in it. Digit
    ''' 1 matches first name plus email, 2 matches last name plus home zip, 3 matches last and first
    ''' name, and 5 matches email alone. Other digits have no effect. Every query excludes the
    ''' applicant's own applnum. Each match is appended followed by "*", so matches 10 and 12 give
    ''' "10*12*". An applicant caught by two rules appears twice.
    ''' </summary>
    Public Shared Function CheckAppDup(ByVal Applnum As String, ByVal FName As String, ByVal LName As String, ByVal Zip As String, ByVal Email As String, ByVal SSN As String, ByRef con As sqlconnection) As String
        Dim ReturnString As String = ""
        Dim TheCheck As String = FindSetupField("dupchecktype", "setup", con, "")
        ' A blank setting, or one containing "0" anywhere (even "10"), turns checking off and
        ' returns an empty string.
        If Len(Trim(TheCheck)) <= 0 Or InStr(TheCheck, "0") > 0 Then
            Return ReturnString
        End If
        If InStr(TU(TheCheck), "1") > 0 Then
            ' A rule whose required inputs are blank is skipped without error. Here that means
            ' first name or email.
            If Len(Trim(FName)) <= 0 Or Len(Trim(Email)) <= 0 Then

            Else
                Dim objSql As New sqlcommand("select applnum from applicant where applnum<>@applnum and rtrim(upper(firstname))=@firstname and rtrim(upper(email))=@email order by applnum", con)
                objSql.Parameters.AddWithValue("@applnum", Applnum)
                objSql.Parameters.AddWithValue("@firstname", TU(FName))
                objSql.Parameters.AddWithValue("@email", TU(Email))
                Dim Rs As SqlDataReader
                Rs = objSql.ExecuteReader()
                If Rs.HasRows Then
                    While Rs.Read()
                        ReturnString = ReturnString & FN(Rs, "applnum") & "*"
                    End While
                End If
                Rs.Close()
            End If
        End If
        If InStr(TU(TheCheck), "2") > 0 Then
            ' Rule 2 needs both last name and zip to be present.
            If Len(Trim(LName)) <= 0 Or Len(Trim(Zip)) <= 0 Then

            Else
                Dim objSql As New sqlcommand("select applnum from applicant where applnum<>@applnum and rtrim(upper(lastname))=@lastname and rtrim(upper(homezip))=@homezip order by applnum", con)
                objSql.Parameters.AddWithValue("@applnum", Applnum)
                objSql.Parameters.AddWithValue("@lastname", TU(LName))
                objSql.Parameters.AddWithValue("@homezip", TU(Zip))
                Dim Rs As SqlDataReader
                Rs = objSql.ExecuteReader()
                If Rs.HasRows Then
                    While Rs.Read()
                        ReturnString = ReturnString & FN(Rs, "applnum") & "*"
                    End While
                End If
                Rs.Close()
            End If
        End If
        If InStr(TU(TheCheck), "3") > 0 Then
            ' Rule 3 needs both last name and first name to be present.
            If Len(Trim(LName)) <= 0 Or Len(Trim(FName)) <= 0 Then

            Else
                Dim objSql As New sqlcommand("select applnum from applicant where applnum<>@applnum and rtrim(upper(lastname))=@lastname and rtrim(upper(firstname))=@firstname order by applnum", con)
                objSql.Parameters.AddWithValue("@applnum", Applnum)
                objSql.Parameters.AddWithValue("@lastname", TU(LName))
                objSql.Parameters.AddWithValue("@firstname", TU(FName))
                Dim Rs As SqlDataReader
                Rs = objSql.ExecuteReader()
                If Rs.HasRows Then
                    While Rs.Read()
                        ReturnString = ReturnString & FN(Rs, "applnum") & "*"
                    End While
                End If
                Rs.Close()
            End If
        End If
        If InStr(TU(TheCheck), "5") > 0 Then
            ' Rule 5 runs whenever an email is given, so an email already matched under rule 1 is
            ' listed again here.
            If Len(Trim(Email)) <= 0 Then

            Else
                Dim objSql As New sqlcommand("select applnum from applicant where applnum<>@applnum and rtrim(upper(email))=@email order by applnum", con)
                objSql.Parameters.AddWithValue("@applnum", Applnum)
                objSql.Parameters.AddWithValue("@email", TU(Email))
                Dim Rs As SqlDataReader
                Rs = objSql.ExecuteReader()
                If Rs.HasRows Then
                    While Rs.Read()
                        ReturnString = ReturnString & FN(Rs, "applnum") & "*"
                    End While
                End If
                Rs.Close()
            End If
        End If
        ' Trim removes only spaces, so the trailing "*" stays on a non-empty result.
        ReturnString = Trim(ReturnString)
        Return ReturnString
    End Function
    ''' <summary>
    ''' True when any employeereferral row exists for the applicant. The applicant number goes
    ''' through FBN before being used as the parameter.
    ''' </summary>
    Public Shared Function EmpRefExists(ByVal WhichApplnum As String, ByRef con As sqlconnection) As Boolean
        Dim found As Boolean = False
        Dim objSql As New sqlcommand("select seq from employeereferral where applnum=@applnum", con)
        objSql.Parameters.AddWithValue("@applnum", FBN(WhichApplnum))
        Dim Rs As SqlDataReader
        Rs = objSql.ExecuteReader()
        If Rs.HasRows Then
            found = True
        Else
            found = False
        End If
        Rs.Close()
        Return found
    End Function
    ''' <summary>
    ''' WhichField and WhichTable are joined into the SQL text rather than sent as parameters, so
    ''' they must be valid column and table names. Only FieldCheck is passed as a parameter. The
    ''' connection is created here from ConString, so the caller does not need one open.
    ''' </summary>
    Public Shared Function IsDup(ByVal WhichField As String, ByVal FieldCheck As String, ByVal WhichTable As String, ByVal ConString As String) As Boolean
        Dim blnReturnVal As Boolean = False
        Dim conInside As New SqlConnection(ConString)
        Dim objSql As New sqlcommand("select " & WhichField & " from " & WhichTable & " where rtrim(upper(" & WhichField & "))=@fieldcheck", conInside)
        objSql.Parameters.AddWithValue("@fieldcheck", TU(FieldCheck))
        conInside.Open()
        Dim Rs As SqlDataReader
        ' CommandBehavior.CloseConnection makes the Rs.Close call below also close conInside. That
        ' is why no separate close of the connection appears.
        Rs = objSql.ExecuteReader(CommandBehavior.CloseConnection)
        If Rs.HasRows Then
            blnReturnVal = True
        Else
            blnReturnVal = False
        End If
        Rs.Close()
        Return blnReturnVal
    End Function

End Class
