Imports System.Data.SqlClient
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Web.UI.Page
Imports TSHAK.Components
Partial Public Class AllCRFunctions
 ''' <summary>
 ''' Reports whether the code already exists in the given code table. The stored code and wtable are
 ''' right-trimmed and upper-cased in SQL, then compared with the TU form of each argument. It opens
 ''' and closes its own connection built from ConString.
 ''' </summary>
 Public Shared Function IsDupCode(ByVal WhichCode As String, ByVal WhichTable As String, ByVal ConString As String) As Boolean
  IsDupCode = False
  Dim objCmd As SqlCommand
  Dim objCon As New SqlConnection(ConString)
  Dim objDR As SqlDataReader
  objCmd = New SqlCommand("select code from codetables where rtrim(upper(code))=@code and rtrim(upper(wtable))=@wtable", objCon)
  objCmd.Parameters.AddWithValue("@code", TU(WhichCode))
  objCmd.Parameters.AddWithValue("@wtable", TU(WhichTable))
  objCon.Open()
  ' CommandBehavior.CloseConnection ties the connection's life to the reader, so the objDR.Close()
  ' below also closes objCon. Skipping that Close would leave the connection open.
  objDR = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
  ' Only whether a row exists matters. The reader is never read, so any number of matching rows
  ' gives True.
  If objDR.HasRows Then
   IsDupCode = True
  Else
   IsDupCode = False
  End If
  objDR.Close()
  Return (IsDupCode)
 End Function
 ''' <summary>
 ''' Same test as IsDupCode, but on the caller's connection, which must already be open and is left
 ''' open. The reader is closed before returning so the caller can run its next command on that
 ''' connection.
 ''' </summary>
 Public Shared Function IsDupCodeCon(ByVal WhichCode As String, ByVal WhichTable As String, ByRef con As SqlConnection) As Boolean
  Dim IsDupCode As Boolean = False
  Dim objCmd As SqlCommand
  Dim objDR As SqlDataReader
  objCmd = New SqlCommand("select code from codetables where rtrim(upper(code))=@code and rtrim(upper(wtable))=@wtable", con)
  objCmd.Parameters.AddWithValue("@code", TU(WhichCode))
  objCmd.Parameters.AddWithValue("@wtable", TU(WhichTable))
  objDR = objCmd.ExecuteReader()
  If objDR.HasRows Then
   IsDupCode = True
  Else
   IsDupCode = False
  End If
  objDR.Close()
  Return (IsDupCode)
 End Function
 ''' <summary>
 ''' WhichField and WhichTable are joined into the SQL text as a column name and a table name, so
 ''' they must name a real column and table. Only the applicant number and the compared value travel
 ''' as parameters. Returns True when that applicant has a row whose field, right-trimmed and
 ''' upper-cased, equals the TU form of FieldCheck. The applicant number is compared exactly as
 ''' passed.
 ''' </summary>
 Public Shared Function IsAppDup(ByVal WhichApplnum As String, ByVal WhichField As String, ByVal FieldCheck As String, ByVal WhichTable As String, ByRef con As SqlConnection) As Boolean
  Dim IsDupCode As Boolean = False
  Dim objCmd As SqlCommand
  Dim objDR As SqlDataReader
  objCmd = New SqlCommand("select " & WhichField & " from " & WhichTable & " where applnum=@applnum and rtrim(upper(" & WhichField & "))=@fieldcheck", con)
  objCmd.Parameters.AddWithValue("@applnum", WhichApplnum)
  objCmd.Parameters.AddWithValue("@fieldcheck", TU(FieldCheck))
  objDR = objCmd.ExecuteReader()
  If objDR.HasRows Then
   IsDupCode = True
  Else
   IsDupCode = False
  End If
  objDR.Close()
  Return (IsDupCode)
 End Function
 ''' <summary>
 ''' Same check as IsAppDup, keyed on a requisition code instead of an applicant number. The code
 ''' column is also right-trimmed and upper-cased on the database side.
 ''' </summary>
 Public Shared Function IsReqDup(ByVal WhichReq As String, ByVal WhichField As String, ByVal FieldCheck As String, ByVal WhichTable As String, ByRef con As SqlConnection) As Boolean
  Dim IsDupCode As Boolean = False
  Dim objCmd As SqlCommand
  Dim objDR As SqlDataReader
  objCmd = New SqlCommand("select " & WhichField & " from " & WhichTable & " where rtrim(upper(code))=@code and rtrim(upper(" & WhichField & "))=@fieldcheck", con)
  objCmd.Parameters.AddWithValue("@code", TU(WhichReq))
  objCmd.Parameters.AddWithValue("@fieldcheck", TU(FieldCheck))
  objDR = objCmd.ExecuteReader()
  If objDR.HasRows Then
   IsDupCode = True
  Else
   IsDupCode = False
  End If
  objDR.Close()
  Return (IsDupCode)
 End Function
 ''' <summary>
 ''' Returns True when applicantrankings holds at least one row for this user and applicant. The
 ''' applicant number goes into the SQL text through FBN, while the user id is sent as a parameter.
 ''' </summary>
 Public Shared Function HasBeenRanked(ByVal Applnum As String, ByVal UserID As String, ByRef con As SqlConnection) As Boolean
  Dim objDr As SqlDataReader
  Dim objCmd As SqlCommand
  Dim ReturnVal As Boolean = False
  objCmd = New SqlCommand("select seq from applicantrankings where rtrim(upper(userid))=@userid and applnum=" & FBN(Applnum), con)
  objCmd.Parameters.AddWithValue("@userid", TU(UserID))
  objDr = objCmd.ExecuteReader
  If objDr.HasRows Then
   ReturnVal = True
  Else
   ReturnVal = False
  End If
  objDr.Close()
  Return ReturnVal
 End Function
 ''' <summary>
 ''' Reads crlink through FindSetup, whose CRLINK branch already appends a slash. The check here
 ''' therefore adds one only when FindSetup returned a value without it, such as the "" it gives for
 ''' a null column or a missing setup row, which yields "/".
 ''' </summary>
 Public Shared Function GetCRLink(ByVal ConString As String)
  Dim CRLink As String
  CRLink = FindSetup("crlink", ConString)
  ' The test looks at the trimmed value, but the value kept is untrimmed. So "abc/ " passes the
  ' test and is returned with its trailing space, while "abc" becomes "abc/".
  If Right(Trim(CRLink), 1) <> "/" Then   'append trailing "/" if it is not entered in the setup record.
   CRLink = CRLink & "/"
  End If
  Return CRLink
 End Function
 ''' <summary>
 ''' Connection-based form. It reads crlink from the setup table through FindSetupField with no
 ''' template, then applies the same trailing-slash rule as GetCRLink.
 ''' </summary>
 Public Shared Function GetCRLinkCon(ByRef con As SqlConnection)
  Dim CRLink As String
  CRLink = FindSetupField("crlink", "setup", con, "")
  If Right(Trim(CRLink), 1) <> "/" Then   'append trailing "/" if it is not entered in the setup record.
   CRLink = CRLink & "/"
  End If
  Return CRLink
 End Function
 ''' <summary>
 ''' Returns one column of the row whose seq equals WhichSeq, from any table, on a new connection
 ''' opened from WhichConString. A blank or whitespace-only seq returns "" without running a query.
 ''' The column is aliased "duh" so it can be read by one fixed name whatever field was asked for.
 ''' When several rows share the seq, only the first one returned is read.
 ''' </summary>
 Public Shared Function FF(ByVal WhichSeq As String, ByVal WhichField As String, ByVal WhichTable As String, ByVal WhichConString As String) As String
  Dim WhichValue As String = ""
  If Len(Trim(WhichSeq)) > 0 Then
   Dim objCmd As SqlCommand
   Dim objDR As SqlDataReader
   Dim objCon As New SqlConnection(WhichConString)
   objCon.Open()
   objCmd = New SqlCommand("select " & WhichField & " as duh from " & WhichTable & " where seq=@seq", objCon)
   objCmd.Parameters.AddWithValue("@seq", TU(WhichSeq))
   objDR = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
   If objDR.HasRows Then
    objDR.Read()
    WhichValue = FN(objDR, "duh")
   End If
   objDR.Close()
  End If
  Return (WhichValue)
 End Function
 ''' <summary>
 ''' Same lookup as FF, but on the caller's open connection, and the seq is put into the SQL text
 ''' through FBN instead of being sent as a parameter.
 ''' </summary>
 Public Shared Function FFCon(ByVal WhichSeq As String, ByVal WhichField As String, ByVal WhichTable As String, ByRef con As SqlConnection) As String
  Dim WhichValue As String = ""
  If Len(Trim(WhichSeq)) > 0 Then
   Dim objCmd As SqlCommand
   Dim objDR As SqlDataReader
   objCmd = New SqlCommand("select " & WhichField & " as duh from " & WhichTable & " where seq=" & FBN(WhichSeq), con)
   objDR = objCmd.ExecuteReader()
   If objDR.HasRows Then
    objDR.Read()
    WhichValue = FN(objDR, "duh")
   End If
   objDR.Close()
  End If
  Return (WhichValue)
 End Function
 ''' <summary>
 ''' Returns one column of the talentfilterusers row for the given user, or "" when there is none.
 ''' The cruser column is right-trimmed and upper-cased before the comparison, and only the first
 ''' matching row is read.
 ''' </summary>
 Public Shared Function FindTFUserField(ByVal WhichField As String, ByVal UserID As String, ByRef con As SqlConnection) As String
  Dim FoundItem As String = ""
  Dim objCmd As SqlCommand
  Dim objDR As SqlDataReader
  objCmd = New SqlCommand("select " & WhichField & " as duh from talentfilterusers where rtrim(upper(cruser))=@cruser", con)
  objCmd.Parameters.AddWithValue("@cruser", TU(UserID))
  objDR = objCmd.ExecuteReader()
  If objDR.HasRows Then
   objDR.Read()
   FoundItem = FN(objDR, "duh")
  End If
  objDR.Close()
  Return (FoundItem)
 End Function
 ''' <summary>
 ''' Same pattern as FindTFUserField, against broadbeanusers.
 ''' </summary>
 Public Shared Function FindBBUserField(ByVal WhichField As String, ByVal UserID As String, ByRef con As SqlConnection) As String
  Dim FoundItem As String = ""
  Dim objCmd As SqlCommand
  Dim objDR As SqlDataReader
  objCmd = New SqlCommand("select " & WhichField & " as duh from broadbeanusers where rtrim(upper(cruser))=@cruser", con)
  objCmd.Parameters.AddWithValue("@cruser", TU(UserID))
  objDR = objCmd.ExecuteReader()
  If objDR.HasRows Then
   objDR.Read()
   FoundItem = FN(objDR, "duh")
  End If
  objDR.Close()
  Return (FoundItem)
 End Function
 ''' <summary>
 ''' Same pattern as FindTFUserField, against ebiusers.
 ''' </summary>
 Public Shared Function FindEBIUserField(ByVal WhichField As String, ByVal UserID As String, ByRef con As SqlConnection) As String
  Dim FoundItem As String = ""
  Dim objCmd As SqlCommand
  Dim objDR As SqlDataReader
  objCmd = New SqlCommand("select " & WhichField & " as duh from ebiusers where rtrim(upper(cruser))=@cruser", con)
  objCmd.Parameters.AddWithValue("@cruser", TU(UserID))
  objDR = objCmd.ExecuteReader()
  If objDR.HasRows Then
   objDR.Read()
   FoundItem = FN(objDR, "duh")
  End If
  objDR.Close()
  Return (FoundItem)
 End Function
 ''' <summary>
 ''' Maps a vision name to the crfield stored for it in setupvisioncustom, using its own connection.
 ''' Returns "" when the name is not listed.
 ''' </summary>
 Public Shared Function FindCRVisionField(ByVal VisionName As String, ByVal ConString As String) As String
  Dim CRField As String = ""
  Dim objCmd As SqlCommand
  Dim objDR As SqlDataReader
  Dim objCon As New SqlConnection(ConString)
  objCon.Open()
  objCmd = New SqlCommand("select crfield from setupvisioncustom where rtrim(upper(visionname))=@visionname", objCon)
  objCmd.Parameters.AddWithValue("@visionname", TU(VisionName))
  objDR = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
  If objDR.HasRows Then
   objDR.Read()
   CRField = FN(objDR, "crfield")
  End If
  objDR.Close()
  Return (CRField)
 End Function
 ''' <summary>
 ''' Counts the codes in one code table, skipping rows whose code is null, empty or only spaces. For
 ''' codes "A", "  " and null in the same table, the result is 1. A blank table name returns 0
 ''' without running a query.
 ''' </summary>
 Public Shared Function CodeCount(ByVal WhichTable As String, ByVal WhichConString As String) As Integer
  Dim HowMany As Integer = 0
  If Len(Trim(WhichTable)) > 0 Then
   Dim objCmd As SqlCommand
   Dim objDR As SqlDataReader
   Dim objCon As New SqlConnection(WhichConString)
   objCon.Open()
   objCmd = New SqlCommand("select count(*) as duh from codetables where rtrim(upper(wtable))=@wtable and len(rtrim(isnull(code,'')))>0", objCon)
   objCmd.Parameters.AddWithValue("@wtable", TU(WhichTable))
   objDR = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
   ' count(*) returns exactly one row, so this branch runs whenever the query does, and an unknown
   ' table gives 0.
   If objDR.HasRows Then
    objDR.Read()
    HowMany = CInt(FN(objDR, "duh"))
   End If
   objDR.Close()
  End If
  Return (HowMany)
 End Function
 ''' <summary>
 ''' Same count as CodeCount, on the caller's open connection, which stays open.
 ''' </summary>
 Public Shared Function CodeCountCon(ByVal WhichTable As String, ByRef con As SqlConnection) As Integer
  Dim HowMany As Integer = 0
  If Len(Trim(WhichTable)) > 0 Then
   Dim objCmd As SqlCommand
   Dim objDR As SqlDataReader
   objCmd = New SqlCommand("select count(*) as duh from codetables where rtrim(upper(wtable))=@wtable and len(rtrim(isnull(code,'')))>0", con)
   objCmd.Parameters.AddWithValue("@wtable", TU(WhichTable))
   objDR = objCmd.ExecuteReader()
   If objDR.HasRows Then
    objDR.Read()
    HowMany = CInt(FN(objDR, "duh"))
   End If
   objDR.Close()
  End If
  Return (HowMany)
 End Function
 ''' <summary>
 ''' Returns any column of a code-table row, found by table and code. All three arguments must be
 ''' non-blank, or "" is returned without running a query. An unmatched code also gives "", unlike
 ''' FindDescr, which falls back to the code itself.
 ''' </summary>
 Public Shared Function FindCodeField(ByVal WhichCode As String, ByVal WhichTable As String, ByVal WhichField As String, ByVal WhichConString As String) As String
  Dim WhichFieldValue As String = ""
  If Len(Trim(WhichCode)) > 0 And Len(Trim(WhichTable)) > 0 And Len(Trim(WhichField)) > 0 Then
   Dim objCmd As SqlCommand
   Dim objDR As SqlDataReader
   Dim objCon As New SqlConnection(WhichConString)
   objCon.Open()
   objCmd = New SqlCommand("select " & WhichField & " as duh from codetables where rtrim(upper(wtable))=@wtable and rtrim(upper(code))=@code", objCon)
   objCmd.Parameters.AddWithValue("@wtable", TU(WhichTable))
   objCmd.Parameters.AddWithValue("@code", TU(WhichCode))
   objDR = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
   If objDR.HasRows Then
    objDR.Read()
    WhichFieldValue = FN(objDR, "duh")
   End If
   objDR.Close()
  End If
  Return (WhichFieldValue)
 End Function
 ''' <summary>
 ''' Overload of the lookup above that runs on the caller's open connection instead of opening its
 ''' own.
 ''' </summary>
 Public Shared Function FindCodeField(ByVal WhichCode As String, ByVal WhichTable As String, ByVal WhichField As String, ByRef con As SqlConnection) As String
  Dim WhichFieldValue As String = ""
  If Len(Trim(WhichCode)) > 0 And Len(Trim(WhichTable)) > 0 And Len(Trim(WhichField)) > 0 Then
   Dim objCmd As SqlCommand
   Dim objDR As SqlDataReader
   objCmd = New SqlCommand("select " & WhichField & " as duh from codetables where rtrim(upper(wtable))=@wtable and rtrim(upper(code))=@code", con)
   objCmd.Parameters.AddWithValue("@wtable", TU(WhichTable))
   objCmd.Parameters.AddWithValue("@code", TU(WhichCode))
   objDR = objCmd.ExecuteReader()
   If objDR.HasRows Then
    objDR.Read()
    WhichFieldValue = FN(objDR, "duh")
   End If
   objDR.Close()
  End If
  Return (WhichFieldValue)
 End Function
 ''' <summary>The code whose description matches, the inverse of FindCodeField; "" when none does.</summary>
 Public Shared Function FindCodeFromDescr(ByVal WhichTable As String, ByVal WhichDescr As String, ByRef con As SqlConnection) As String
  Dim WhichCode As String = ""
  ' Both arguments must be non-blank. When several codes share the description, the first row the
  ' server returns wins, since the query has no ORDER BY.
  If Len(Trim(WhichTable)) > 0 And Len(Trim(WhichDescr)) > 0 Then
   Dim objCmd As New SqlCommand("select code from codetables where rtrim(upper(wtable))=@wtable and rtrim(upper(descr))=@descr", con)
   objCmd.Parameters.AddWithValue("@wtable", TU(WhichTable))
   objCmd.Parameters.AddWithValue("@descr", TU(WhichDescr))
   Dim objDR As SqlDataReader = objCmd.ExecuteReader()
   If objDR.HasRows Then
    objDR.Read()
    WhichCode = FN(objDR, "code")
   End If
   objDR.Close()
  End If
  Return (WhichCode)
 End Function
 ''' <summary>
 ''' Returns the description for a code and defaults to the code itself, so a caller gets something
 ''' to show either way. For example, code "XYZ" with no matching row comes back as "XYZ". A blank
 ''' code is returned as passed, without running a query.
 ''' </summary>
 Public Shared Function FindDescr(ByVal WhichCode As String, ByVal WhichTable As String, ByVal WhichConString As String) As String
  Dim WhichDescr = WhichCode
  If Len(Trim(WhichCode)) > 0 Then
   Dim objCmd As SqlCommand
   Dim objDR As SqlDataReader
   Dim objCon As New SqlConnection(WhichConString)
   objCon.Open()
   objCmd = New SqlCommand("select descr from codetables where rtrim(upper(wtable))=@wtable and rtrim(upper(code))=@code", objCon)
   objCmd.Parameters.AddWithValue("@wtable", TU(WhichTable))
   objCmd.Parameters.AddWithValue("@code", TU(WhichCode))
   objDR = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
   If objDR.HasRows Then
    objDR.Read()
    WhichDescr = FN(objDR, "descr")
   End If
   objDR.Close()
  End If
  Return (WhichDescr)
 End Function
 ''' <summary>
 ''' Same as FindDescr, on the caller's open connection.
 ''' </summary>
 Public Shared Function FD(ByVal WhichCode As String, ByVal WhichTable As String, ByRef con As SqlConnection) As String
  Dim WhichDescr = WhichCode
  If Len(Trim(WhichCode)) > 0 Then
   Dim objCmd As SqlCommand
   Dim objDR As SqlDataReader
   objCmd = New SqlCommand("select descr from codetables where rtrim(upper(wtable))=@wtable and rtrim(upper(code))=@code", con)
   objCmd.Parameters.AddWithValue("@wtable", TU(WhichTable))
   objCmd.Parameters.AddWithValue("@code", TU(WhichCode))
   objDR = objCmd.ExecuteReader()
   If objDR.HasRows Then
    objDR.Read()
    WhichDescr = FN(objDR, "descr")
   End If
   objDR.Close()
  End If
  Return (WhichDescr)
 End Function
 ''' <summary>
 ''' Returns one column of the requisition whose right-trimmed, upper-cased code matches. Returns ""
 ''' for a blank code or when nothing matches.
 ''' </summary>
 Public Shared Function FindReqField(ByVal WhichCode As String, ByVal WhichField As String, ByVal WhichConString As String) As String
  Dim WhichFieldValue As String = ""
  If Len(Trim(WhichCode)) > 0 Then
   Dim objCmd As SqlCommand
   Dim objDR As SqlDataReader
   Dim objCon As New SqlConnection(WhichConString)
   objCon.Open()
   objCmd = New SqlCommand("select " & WhichField & " as duh from requisition where rtrim(upper(code))=@code", objCon)
   objCmd.Parameters.AddWithValue("@code", TU(WhichCode))
   objDR = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
   If objDR.HasRows Then
    objDR.Read()
    WhichFieldValue = FN(objDR, "duh")
   End If
   objDR.Close()
  End If
  Return (WhichFieldValue)
 End Function
 ''' <summary>
 ''' Same as FindReqField, on the caller's open connection.
 ''' </summary>
 Public Shared Function FindReqFieldCon(ByVal WhichCode As String, ByVal WhichField As String, ByRef con As SqlConnection) As String
  Dim WhichFieldValue As String = ""
  If Len(Trim(WhichCode)) > 0 Then
   Dim objCmd As SqlCommand
   Dim objDR As SqlDataReader
   objCmd = New SqlCommand("select " & WhichField & " as duh from requisition where rtrim(upper(code))=@code", con)
   objCmd.Parameters.AddWithValue("@code", TU(WhichCode))
   objDR = objCmd.ExecuteReader()
   If objDR.HasRows Then
    objDR.Read()
    WhichFieldValue = FN(objDR, "duh")
   End If
   objDR.Close()
  End If
  Return (WhichFieldValue)
 End Function
 ''' <summary>
 ''' Returns the note of the given type for a requisition. Rows come newest notedate first and only
 ''' the first is read, so the most recent note wins. Returns "" when no note exists or the code is
 ''' blank.
 ''' </summary>
 Public Shared Function FindReqNote(ByVal WhichCode As String, ByVal WhichType As String, ByVal WhichConString As String) As String
  Dim WhichFieldValue As String = ""
  If Len(Trim(WhichCode)) > 0 Then
   Dim objCmd As SqlCommand
   Dim objDR As SqlDataReader
   Dim objCon As New SqlConnection(WhichConString)
   objCon.Open()
   objCmd = New SqlCommand("select note from reqnote where rtrim(upper(code))=@code and rtrim(upper(notetype))=@notetype order by notedate desc", objCon)
   objCmd.Parameters.AddWithValue("@code", TU(WhichCode))
   objCmd.Parameters.AddWithValue("@notetype", TU(WhichType))
   objDR = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
   If objDR.HasRows Then
    objDR.Read()
    WhichFieldValue = FN(objDR, "note")
   End If
   objDR.Close()
  End If
  Return (WhichFieldValue)
 End Function
 ''' <summary>
 ''' Returns one applicant column, on its own connection. A request for "EMAIL" is handled
 ''' specially: it returns workemail when primaryemail is "W", and email in every other case,
 ''' including an empty flag.
 ''' </summary>
 Public Shared Function FindAppField(ByVal WhichApplnum As String, ByVal WhichField As String, ByVal WhichConString As String) As String
  Dim WhichFieldValue As String = ""
  If Len(Trim(WhichApplnum)) > 0 Then
   Dim objCmd As SqlCommand
   Dim objDR As SqlDataReader
   Dim objCon As New SqlConnection(WhichConString)
   objCon.Open()
   ' The EMAIL test is made twice: here to pick the query, and again after reading to pick the
   ' column. The two must stay in step, since the first query has no "duh" column and the second
   ' has no email columns.
   If TU(WhichField) = "EMAIL" Then
    objCmd = New SqlCommand("select email, workemail, primaryemail from applicant where applnum=@applnum", objCon)
   Else
    objCmd = New SqlCommand("select " & WhichField & " as duh from applicant where applnum=@applnum", objCon)
   End If
   objCmd.Parameters.AddWithValue("@applnum", TU(WhichApplnum))
   objDR = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
   If objDR.HasRows Then
    objDR.Read()
    If TU(WhichField) = "EMAIL" Then
     If TU(FN(objDR, "primaryemail")) = "W" Then
      WhichFieldValue = FN(objDR, "workemail")
     Else
      WhichFieldValue = FN(objDR, "email")
     End If
    Else
     WhichFieldValue = FN(objDR, "duh")
    End If
   End If
   objDR.Close()
  End If
  Return (WhichFieldValue)
 End Function
 ''' <summary>
 ''' Same as FindAppField, including the EMAIL rule, on the caller's open connection.
 ''' </summary>
 Public Shared Function FindAppFieldCon(ByVal WhichApplnum As String, ByVal WhichField As String, ByRef con As SqlConnection) As String
  Dim WhichFieldValue As String = ""
  If Len(Trim(WhichApplnum)) > 0 Then
   Dim objCmd As SqlCommand
   Dim objDR As SqlDataReader
   If TU(WhichField) = "EMAIL" Then
    objCmd = New SqlCommand("select email, workemail, primaryemail from applicant where applnum=@applnum", con)
   Else
    objCmd = New SqlCommand("select " & WhichField & " as duh from applicant where applnum=@applnum", con)
   End If
   objCmd.Parameters.AddWithValue("@applnum", TU(WhichApplnum))
   objDR = objCmd.ExecuteReader()
   If objDR.HasRows Then
    objDR.Read()
    If TU(WhichField) = "EMAIL" Then
     If TU(FN(objDR, "primaryemail")) = "W" Then
      WhichFieldValue = FN(objDR, "workemail")
     Else
      WhichFieldValue = FN(objDR, "email")
     End If
    Else
     WhichFieldValue = FN(objDR, "duh")
    End If
   End If
   objDR.Close()
  End If
  Return (WhichFieldValue)
 End Function
 ''' <summary>
 ''' Returns the seq of the appreq row that links an applicant to a requisition, or "" when they are
 ''' not linked. The applicant number goes into the SQL text through FBN, while the requisition code
 ''' is a parameter.
 ''' </summary>
 Public Shared Function FindAppReqSeqCon(ByVal WhichApplnum As String, ByVal WhichReq As String, ByRef con As SqlConnection) As String
  Dim Seq As String = ""
  Dim objCmd As SqlCommand
  Dim objDR As SqlDataReader
  objCmd = New SqlCommand("select seq from appreq where applnum=" & FBN(WhichApplnum) & " and rtrim(upper(reqcode))=@reqcode", con)
  objCmd.Parameters.AddWithValue("@reqcode", TU(WhichReq))
  objDR = objCmd.ExecuteReader()
  If objDR.HasRows Then
   objDR.Read()
   Seq = FN(objDR, "seq")
  End If
  objDR.Close()
  Return (Seq)
 End Function
 ''' <summary>
 ''' Returns "lastname, firstname" for the applicant, or "" when there is no match. The stored
 ''' number is right-trimmed, but the argument is compared as passed. When both names are empty, the
 ''' result is ", ".
 ''' </summary>
 Public Shared Function FindApplicantName(ByVal WhichApplnum As String, ByRef con As SqlConnection) As String
  Dim FoundItem As String = ""
  Dim objCmd As SqlCommand
  Dim objDR As SqlDataReader
  objCmd = New SqlCommand("select lastname,firstname from applicant where rtrim(applnum)=@applnum", con)
  objCmd.Parameters.AddWithValue("@applnum", WhichApplnum)
  objDR = objCmd.ExecuteReader()
  If objDR.HasRows Then
   objDR.Read()
   FoundItem = FN(objDR, "lastname") & ", " & FN(objDR, "firstname")
  End If
  objDR.Close()
  Return (FoundItem)
 End Function
 ''' <summary>
 ''' Returns the applicant's preferred email, on its own connection, by the same "W" rule as the
 ''' EMAIL case of FindAppField.
 ''' </summary>
 Public Shared Function FindApplicantEmail(ByVal WhichApplnum As String, ByVal ConString As String) As String
  Dim FoundItem As String = ""
  Dim objCmd As SqlCommand
  Dim objDR As SqlDataReader
  Dim objCon As New SqlConnection(ConString)
  objCon.Open()
  objCmd = New SqlCommand("select email,workemail,primaryemail from applicant where rtrim(applnum)=@applnum", objCon)
  objCmd.Parameters.AddWithValue("@applnum", WhichApplnum)
  objDR = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
  If objDR.HasRows Then
   objDR.Read()
   If TU(FN(objDR, "primaryemail")) = "W" Then
    FoundItem = FN(objDR, "workemail")
   Else
    FoundItem = FN(objDR, "email")
   End If
  End If
  objDR.Close()
  Return (FoundItem)
 End Function
 ''' <summary>
 ''' Reads one column from the first row of setup, on a new connection. The default is "25" for
 ''' SMTPPORT and "" for every other field, and the SMTPPASSWORD, SMTPPORT and CRLINK fields get the
 ''' special handling below.
 ''' </summary>
 Public Shared Function FindSetup(ByVal WhichField As String, ByVal ConString As String) As String
  Dim FoundItem As String
  If TU(WhichField) = "SMTPPORT" Then   'set the smtp port to the common 25 as a default
   FoundItem = "25"
  Else
   FoundItem = ""
  End If
  Dim objCmd As SqlCommand
  Dim objDR As SqlDataReader
  Dim objCon As New SqlConnection(ConString)
  objCmd = New SqlCommand("select " & WhichField & " as F1 from setup", objCon)
  objCon.Open()
  objDR = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
  If objDR.HasRows Then
   objDR.Read()
   ' A null column keeps the default set above, so a null SMTPPORT still reads "25".
   If objDR.IsDBNull(0) = True Then    'allow nulls back some what
   Else
    ' The stored password is passed to DecryptString with a key read from the local machine
    ' registry. Any of these leaves "": a missing registry key, a key whose trimmed length is not
    ' 24, an empty stored value, or any exception.
    If TU(WhichField) = "SMTPPASSWORD" Then
     Dim regKey As Microsoft.Win32.RegistryKey
     Dim key As String
     Try
      regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\CydeVo\Cyber Recruiter", False)
      If regKey Is Nothing Then
      Else
       key = regKey.GetValue("CSKey")
       regKey.Close()
       If Len(Trim(key)) = 24 Then
        If Len(Trim(FN(objDR, "f1"))) > 0 Then
         Try
          FoundItem = DecryptString(FN(objDR, "f1"), key)
         Catch ex As Exception
         End Try
        Else
         FoundItem = ""
        End If
       End If
      End If
     Catch ex As Exception
     End Try
    ElseIf TU(WhichField) = "SMTPPORT" Then
     ' Only a non-blank, numeric, non-zero value replaces the default. For example, "587" is
     ' returned as is, while "0", "" or "abc" all give "25".
     If Len(Trim(FN(objDR, "f1"))) > 0 And IsNumeric(FN(objDR, "f1")) Then
      If CInt(FN(objDR, "f1")) = 0 Then
      Else
       FoundItem = FN(objDR, "f1")
      End If
     End If
    ElseIf TU(WhichField) = "CRLINK" Then
     ' Same trailing-slash rule as GetCRLink, so "abc" becomes "abc/" and an empty value becomes
     ' "/".
     Dim CRLink As String = FN(objDR, "f1")
     If Right(Trim(CRLink), 1) <> "/" Then   'append trailing "/" if it is not entered in the setup record.
      CRLink = CRLink & "/"
     End If
     FoundItem = CRLink
    Else
     FoundItem = FN(objDR, "f1")
    End If

   End If
  End If
  objDR.Close()
  Return (FoundItem)
 End Function
 ''' <summary>
 ''' Reads one setup column and returns the trimmed default when there is no row or the value is
 ''' blank. A non-blank value is returned untrimmed. For example, with xDefault " 10 " and an empty
 ''' column, the result is "10".
 ''' </summary>
 Public Shared Function FindSetup(ByVal WhichField As String, ByVal ConString As String, ByVal xDefault As String) As String
  Dim FoundItem As String = Trim(xDefault)
  Dim objCmd As SqlCommand
  Dim objDR As SqlDataReader
  Dim objCon As New SqlConnection(ConString)
  objCmd = New SqlCommand("select " & WhichField & " as F1 from setup", objCon)
  objCon.Open()
  objDR = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
  If objDR.HasRows Then
   objDR.Read()
   If Len(Trim(FN(objDR, "f1"))) <= 0 Then
    FoundItem = Trim(xDefault)
   Else
    FoundItem = FN(objDR, "f1")
   End If
  Else
   FoundItem = Trim(xDefault)
  End If
  objDR.Close()
  Return (FoundItem)
 End Function
 ''' <summary>
 ''' Reads one column from the first row of any table. A template of "DEFAULT" or a blank template
 ''' reads without a filter. Any other template selects the row whose right-trimmed, upper-cased
 ''' templatename matches. Returns "" when no row is found.
 ''' </summary>
 Public Shared Function FindSetupField(ByVal WhichField As String, ByVal WhichTable As String, ByVal ConString As String, ByVal WhichTemplate As String) As String
  Dim FoundItem As String = ""
  Dim objCmd As SqlCommand
  Dim objDR As SqlDataReader
  Dim objCon As New SqlConnection(ConString)
  If TU(WhichTemplate) = "DEFAULT" Then
   objCmd = New SqlCommand("select " & WhichField & " as F1 from " & WhichTable, objCon)
  Else
   If Len(Trim(WhichTemplate)) > 0 Then
    objCmd = New SqlCommand("select " & WhichField & " as F1 from " & WhichTable & " where rtrim(upper(templatename))=@templatename", objCon)
    objCmd.Parameters.AddWithValue("@templatename", TU(WhichTemplate))
   Else
    objCmd = New SqlCommand("select " & WhichField & " as F1 from " & WhichTable, objCon)
   End If
  End If
  objCon.Open()
  objDR = objCmd.ExecuteReader(CommandBehavior.CloseConnection)
  If objDR.HasRows Then
   objDR.Read()
   FoundItem = FN(objDR, "f1")
  End If
  objDR.Close()
  Return (FoundItem)
 End Function
End Class
