' Reads single configuration values and user details from the database's setup, login, security
' and correspondence-template tables, and adds list-control helpers and a resume word highlighter.
' The lookups select one column, read only the first row through FN, and return an empty string or
' a caller's default when nothing comes back. Overloads taking a SqlConnection expect it to be
' already open and leave it open, closing each reader so the connection can run the next command.
' Overloads taking a connection string open their own connection and let
' CommandBehavior.CloseConnection shut it when the reader closes.
Imports Microsoft.Win32
Imports System.Data
Imports System.Data.SqlClient
Imports System
Imports System.Web.Mail
Imports TSHAK.Components
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.IO.File
Imports Telerik.Web.UI
Partial Public Class AllCRFunctions

   ''' <summary>The first row's value of the column, with no template filter.</summary>
   Public Shared Function FindSetupField(ByVal WhichField As String, ByVal WhichTable As String, ByRef con As System.Data.SqlClient.SqlConnection) As String
      ' An empty template takes the unfiltered branch of the four-argument overload, so this call
      ' still gets its InstallCode fallback and its SMTP special cases.
      Return FindSetupField(WhichField, WhichTable, con, "")
   End Function

   ''' <summary>
   ''' The key for SecureQueryString links: the bytes of setupsystem.InstallCode (the column the
   ''' FindSetupField fallback adds when it is missing).
   ''' </summary>
   Public Shared Function FindQKey(ByRef con As System.Data.SqlClient.SqlConnection) As Byte()
      Return System.Text.Encoding.UTF8.GetBytes(FindSetupField("installcode", "setupsystem", con))
   End Function

   ''' <summary>Sets the column to the value in every row of the table (a setup table has one).</summary>
   Public Shared Sub UpdateTableField(ByVal WhichTable As String, ByVal WhichField As String, ByVal WhichValue As String, ByRef con As System.Data.SqlClient.SqlConnection)
      ' There is no where clause, so every row gets the value. Table and column names are spliced
      ' into the SQL text, while the value goes in as a parameter.
      Dim cmd As New SqlClient.SqlCommand("update " & WhichTable & " set " & WhichField & "=@value", con)
      cmd.Parameters.AddWithValue("@value", WhichValue)
      cmd.ExecuteNonQuery()
   End Sub

   ''' <summary>
   ''' Core setup lookup on the caller's open connection. It returns the first row's WhichField
   ''' value as a string, and treats SMTPPASSWORD and SMTPPORT specially.
   ''' </summary>
   Public Shared Function FindSetupField(ByVal WhichField As String, ByVal WhichTable As String, ByRef con As System.Data.SqlClient.SqlConnection, ByVal WhichTemplate As String) As String
      Dim resultstring As String = ""
      Dim cmd As SqlClient.SqlCommand
      ' A template of DEFAULT (as returned by TU) and a blank template both read the table
      ' unfiltered. Any other template keeps only rows whose trimmed, upper-cased templatename
      ' equals the TU form of the argument.
      If TU(WhichTemplate) = "DEFAULT" Then
         cmd = New SqlClient.SqlCommand("select " & WhichField & " as F1 from " & WhichTable, con)
      Else
         If Len(Trim(WhichTemplate)) > 0 Then
            cmd = New SqlClient.SqlCommand("select " & WhichField & " as F1 from " & WhichTable & " where rtrim(upper(templatename))=@template", con)
            cmd.Parameters.AddWithValue("@template", TU(WhichTemplate))
         Else
            cmd = New SqlClient.SqlCommand("select " & WhichField & " as F1 from " & WhichTable, con)
         End If
      End If
      Dim dr As SqlClient.SqlDataReader
      Dim NoField As Boolean = False
      ' A failing select is taken to mean a missing column. NoField then triggers an attempt to
      ' add InstallCode to setupsystem, whatever field or table was asked for.
      Try
         dr = cmd.ExecuteReader()
      Catch ex As Exception
         NoField = True
      End Try
      If NoField = True Then
         Try
            ' Errors from the ALTER are ignored, for example when the column already exists.
            Dim cmd2 = New SqlClient.SqlCommand("ALTER TABLE setupsystem ADD InstallCode text", con)
            cmd2.ExecuteNonQuery()
         Catch ex As Exception

         End Try
         ' The retry drops any template filter and has no Try around it, so a second failure
         ' reaches the caller.
         cmd = New SqlClient.SqlCommand("select " & WhichField & " as F1 from " & WhichTable, con)
         dr = cmd.ExecuteReader()
      End If
      ' Only the first row is read. With no rows the result stays an empty string.
      If dr.HasRows Then
         dr.Read()
         If TU(WhichField) = "SMTPPASSWORD" Then
            Try
               Dim Key As RegistryKey
               Dim CSvalue As String
               ' The key is opened read-only. Any failure here is swallowed by the outer Try.
               Key = Registry.LocalMachine.OpenSubKey("SOFTWARE\CydeVo\Cyber Recruiter", False)
               ' Without the registry key the password comes back empty.
               If Key Is Nothing Then
                  Exit Try
               End If
               CSvalue = CStr(Key.GetValue("CSKey"))
               Key.Close()
               ' The registry value must trim to exactly 24 characters. If it does not, or if
               ' DecryptString throws, the result stays empty, so callers cannot tell a missing
               ' key from a blank password.
               If Len(Trim(CSvalue)) = 24 Then
                  If Len(Trim(FN(dr, "f1"))) > 0 Then
                     Try
                        resultstring = DecryptString(FN(dr, "f1"), CSvalue)
                     Catch ex As Exception
                     End Try
                  Else
                     resultstring = ""
                  End If
               End If
            Catch ex As Exception

            End Try
         ElseIf TU(WhichField) = "SMTPPORT" Then
            ' Blank, non-numeric or zero ports fall back to 25, the standard SMTP port. For
            ' example, '0' gives '25', while '587' is returned unchanged.
            If Len(Trim(FN(dr, "f1"))) > 0 And IsNumeric(FN(dr, "f1")) Then
               If CInt(FN(dr, "f1")) = 0 Then
                  resultstring = "25"
               Else
                  resultstring = FN(dr, "f1")
               End If
            Else
               resultstring = "25"
            End If
         Else
            resultstring = FN(dr, "f1")
         End If

      End If
      ' Closing the reader frees the caller's shared connection for its next command.
      dr.Close()
      Return resultstring
   End Function


   ''' <summary>
   ''' Opens its own connection from ConString and applies the same template rules. It returns
   ''' xDefault when there is no row or the first value is blank, and has none of the InstallCode or
   ''' SMTP handling.
   ''' </summary>
   Public Shared Function FindSetupField(ByVal WhichField As String, ByVal WhichTable As String, ByVal ConString As String, ByVal WhichTemplate As String, ByVal xDefault As String) As String
      Dim resultstring As String
      resultstring = xDefault
      Dim con As New SqlClient.SqlConnection(ConString)
      Dim cmd As SqlClient.SqlCommand
      If TU(WhichTemplate) = "DEFAULT" Then
         cmd = New SqlClient.SqlCommand("select " & WhichField & " as F1 from " & WhichTable, con)
      Else
         If Len(Trim(WhichTemplate)) > 0 Then
            cmd = New SqlClient.SqlCommand("select " & WhichField & " as F1 from " & WhichTable & " where rtrim(upper(templatename))=@template", con)
            cmd.Parameters.AddWithValue("@template", TU(WhichTemplate))
         Else
            cmd = New SqlClient.SqlCommand("select " & WhichField & " as F1 from " & WhichTable, con)
         End If
      End If

      con.Open()
      Dim dr As SqlClient.SqlDataReader
      ' CloseConnection ties the connection to the reader, so dr.Close() below also closes con.
      dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
      If dr.HasRows Then
         dr.Read()
         If Len(Trim(FN(dr, "f1"))) > 0 Then
            resultstring = FN(dr, "f1")
         End If
      End If
      dr.Close()
      Return resultstring
   End Function

   ''' <summary>
   ''' Appends emp to the column name only when IsEmployee is exactly 'Y' (case-sensitive), so field
   ''' X is read as Xemp for employees. It returns an empty string when setupselfservice has no
   ''' rows.
   ''' </summary>
   Public Shared Function FindSetupSelfService(ByVal WhichField As String, ByVal ConString As String, ByVal IsEmployee As String) As String
      Dim newfield As String
      Dim resultstring As String
      newfield = Trim(WhichField)
      If IsEmployee = "Y" Then newfield &= "emp"
      Dim con As New SqlClient.SqlConnection(ConString)
      con.Open()
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select " & newfield & " as duh from setupselfservice", con)
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
      If dr.HasRows Then
         dr.Read()
         resultstring = FN(dr, "duh")
      Else
         resultstring = ""
      End If
      dr.Close()
      Return resultstring
   End Function
   ''' <summary>
   ''' Same lookup as above, but a missing row or a blank value yields xDefault.
   ''' </summary>
   Public Shared Function FindSetupSelfService(ByVal WhichField As String, ByVal ConString As String, ByVal IsEmployee As String, ByVal xDefault As String) As String
      Dim newfield As String
      Dim resultstring As String
      newfield = Trim(WhichField)
      If IsEmployee = "Y" Then newfield &= "emp"
      Dim con As New SqlClient.SqlConnection(ConString)
      con.Open()
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select " & newfield & " as duh from setupselfservice", con)
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
      If dr.HasRows Then
         dr.Read()
         If Len(Trim(FN(dr, "duh"))) <= 0 Then
            resultstring = xDefault
         Else
            resultstring = FN(dr, "duh")
         End If
      Else
         resultstring = xDefault
      End If
      dr.Close()
      Return resultstring
   End Function
   ''' <summary>
   ''' Joins the user's login row to its logingroup row by group name and returns the requested
   ''' group column. The user id is compared against the trimmed, upper-cased userid column.
   ''' </summary>
   Public Shared Function FindSecurity(ByVal WhichField As String, ByVal WhichUser As String, ByRef con As System.Data.SqlClient.SqlConnection) As String
      Dim resultstring As String = ""
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select l.userid,l.logingroup,g." & WhichField & " as F1 from login l, logingroup g where l.logingroup=g.groupname and rtrim(upper(l.userid))=@userid", con)
      cmd.Parameters.AddWithValue("@userid", TU(WhichUser))
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader()
      If dr.HasRows Then
         dr.Read()
         If dr.IsDBNull(0) Then
            resultstring = ""
         Else
            resultstring = FN(dr, "f1")
         End If
      End If
      dr.Close()
      Return resultstring
   End Function
   ''' <summary>
   ''' Reads one column of the user's login row, opening and closing its own connection. FUFCon
   ''' below runs the same query on an open connection that the caller owns.
   ''' </summary>
   Public Shared Function FUF(ByVal WhichField As String, ByVal WhichUser As String, ByVal ConString As String) As String
      Dim resultstring As String = ""
      Dim con As New SqlClient.SqlConnection(ConString)
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select " & Trim(WhichField) & " as F1 from login where rtrim(upper(userid))=@userid", con)
      cmd.Parameters.AddWithValue("@userid", TU(WhichUser))
      con.Open()
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
      If dr.HasRows Then
         dr.Read()
         If dr.IsDBNull(0) Then
            resultstring = ""
         Else
            resultstring = FN(dr, "f1")
         End If
      End If
      dr.Close()
      Return resultstring
   End Function
   Public Shared Function FUFCon(ByVal WhichField As String, ByVal WhichUser As String, ByRef con As System.Data.SqlClient.SqlConnection) As String
      Dim resultstring As String = ""
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select " & Trim(WhichField) & " as F1 from login where rtrim(upper(userid))=@userid", con)
      cmd.Parameters.AddWithValue("@userid", TU(WhichUser))
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader()
      If dr.HasRows Then
         dr.Read()
         If dr.IsDBNull(0) Then
            resultstring = ""
         Else
            resultstring = FN(dr, "f1")
         End If
      End If
      dr.Close()
      Return resultstring
   End Function
   ''' <summary>
   ''' Returns the email column as stored. FindUserFromEmail below cuts it at the first ';' instead.
   ''' </summary>
   Public Shared Function FindUserEmail(ByVal WhichUser As String, ByRef con As System.Data.SqlClient.SqlConnection) As String
      Dim resultstring As String = ""
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select email from login where rtrim(upper(userid))=@userid", con)
      cmd.Parameters.AddWithValue("@userid", TU(WhichUser))
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader()
      If dr.HasRows Then
         dr.Read()
         If Len(Trim(FN(dr, "email"))) > 0 Then
            resultstring = FN(dr, "email")
         End If
      End If
      dr.Close()
      Return resultstring
   End Function

   Public Shared Function FindUserFromEmail(ByVal WhichUser As String, ByRef con As System.Data.SqlClient.SqlConnection) As String
      Dim resultstring As String = ""
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select email from login where rtrim(upper(userid))=@userid", con)
      cmd.Parameters.AddWithValue("@userid", TU(WhichUser))
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader()
      If dr.HasRows Then
         dr.Read()
         If Len(Trim(FN(dr, "email"))) > 0 Then
            ' When the stored email contains ';', only the trimmed text before the first one is
            ' returned, so 'first;second' gives 'first'.
            If InStr(Trim(FN(dr, "email")), ";") > 0 Then
               resultstring = Left(Trim(FN(dr, "email")), InStr(Trim(FN(dr, "email")), ";") - 1)
            Else
               resultstring = FN(dr, "email")
            End If
         End If
      End If
      dr.Close()
      Return resultstring
   End Function
   ''' <summary>
   ''' Matches against the whole trimmed, upper-cased email column, so a login storing several
   ''' addresses matches only if WhichEmail equals the full string.
   ''' </summary>
   Public Shared Function FindUserNameByEmail(ByVal WhichEmail As String, ByRef con As System.Data.SqlClient.SqlConnection) As String
      Dim resultstring As String = ""
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select username from login where rtrim(upper(email))=@email", con)
      cmd.Parameters.AddWithValue("@email", TU(WhichEmail))
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader()
      If dr.HasRows Then
         dr.Read()
         If Len(Trim(FN(dr, "username"))) > 0 Then
            resultstring = FN(dr, "username")
         End If
      End If
      dr.Close()
      Return resultstring
   End Function
   ''' <summary>
   ''' Returns 'Y' if any linksecurity row pairs this user with the link sequence, and 'N'
   ''' otherwise. The row itself is never read.
   ''' </summary>
   Public Shared Function LinkAvail(ByVal UserID As String, ByVal LinkSeq As String, ByVal ConString As String) As String
      Dim resultstring As String = "N"
      Dim con As New SqlClient.SqlConnection(ConString)
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select linkseq from linksecurity where rtrim(upper(userid))=@userid and linkseq=@linkseq", con)
      cmd.Parameters.AddWithValue("@userid", TU(UserID))
      cmd.Parameters.AddWithValue("@linkseq", LinkSeq)
      con.Open()
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
      If dr.HasRows Then
         resultstring = "Y"
      End If
      dr.Close()
      Return resultstring
   End Function
   ''' <summary>
   ''' Returns the resume as HTML, with line breaks turned into &lt;BR&gt; and every
   ''' case-insensitive occurrence of WhichWord wrapped in bold, colored font tags.
   ''' </summary>
   Public Shared Function FindWord(ByVal WhichResume As String, ByVal WhichWord As String, ByVal WhichColor As String)
      Dim resultstring As String
      Dim tempstring As String
      Dim startpoint, startpoint2 As Integer
      Dim fontcolor As String
      ' A blank resume returns the function's default value (Nothing) before any other work. A
      ' blank word returns the resume untouched.
      If Len(Trim(WhichResume)) <= 0 Then Exit Function
      If Len(Trim(WhichWord)) <= 0 Then
         FindWord = WhichResume
         Exit Function
      End If
      '---> look for the word
      startpoint = 1
      tempstring = ""
      Dim gotone As Integer
      gotone = 0
      ' Unknown color names fall back to black.
      Select Case Trim(UCase(WhichColor))
         Case "BLUE" : fontcolor = "#0000ff"
         Case "RED" : fontcolor = "#ff0000"
         Case "GREEN" : fontcolor = "#0FAD0F"
         Case "PURPLE" : fontcolor = "#D702D5"
         Case "ORANGE" : fontcolor = "#F1A501"
         Case "PINK" : fontcolor = "#F4AAAA"
         Case Else
            fontcolor = "#000000"
      End Select
      '----------> get rid of linefeeds
      FindWord = Trim(WhichResume)
      Dim templine As String
      templine = Trim(WhichResume)
      startpoint = 1
      tempstring = ""
      gotone = 0
      Dim searchword As String
      Dim wordlen As Integer
      Dim findstartpoint As Integer
      searchword = Trim(WhichWord)
      wordlen = Len(Trim(searchword))

      ' CRLF pairs become <BR> first, then lone CR and lone LF. The Trim after each break removes
      ' leading spaces from the following line.
      Do Until InStr(templine, vbCrLf) = 0
         findstartpoint = InStr(templine, vbCrLf)
         templine = Left(templine, findstartpoint - 1) & "<BR>" & Trim(Mid(templine, findstartpoint + 2, 100000))
      Loop
      Do Until InStr(templine, Chr(13)) = 0
         findstartpoint = InStr(templine, Chr(13))
         templine = Left(templine, findstartpoint - 1) & "<BR>" & Trim(Mid(templine, findstartpoint + 1, 100000))
      Loop
      Do Until InStr(templine, Chr(10)) = 0
         findstartpoint = InStr(templine, Chr(10))
         templine = Left(templine, findstartpoint - 1) & "<BR>" & Trim(Mid(templine, findstartpoint + 1, 100000))
      Loop
      ' Each pass turns three consecutive <BR> into one, so a run shrinks by two. Five breaks
      ' become three and then one, four become two, and a pair stays.
      Do Until InStr(templine, "<BR><BR><BR>") = 0
         findstartpoint = InStr(templine, "<BR><BR><BR>")
         templine = Left(templine, findstartpoint - 1) & "<BR>" & Trim(Mid(templine, findstartpoint + 12, 100000))
      Loop
      ' The search runs on upper-cased copies, so case is ignored. A word found as a substring
      ' inside a longer word matches too.
      If InStr(startpoint, UCase(templine), UCase(searchword)) = 0 Then
         tempstring = Trim(templine)
      Else
         '---> if the word is in the line
         Do Until InStr(startpoint, UCase(templine), UCase(searchword)) = 0
            ' Each match copies the text since the previous match, then the tagged word in its TU
            ' form rather than the resume's own casing. Trace for 'a cat sat' with 'cat': the
            ' match is at 3, giving 'a ' plus the tagged word; startpoint becomes 6, nothing more
            ' is found, and ' sat' is appended.
            If InStr(startpoint, UCase(templine), UCase(searchword)) > 0 Then
               If gotone = 0 Then
                  tempstring = Left(templine, InStr(startpoint, UCase(templine), TU(searchword)) - 1) & "<FONT FACE=Arial,Helvetica,sans-serif SIZE=2 COLOR=" & fontcolor & "><B>" & TU(searchword) & "</B></font>"
               Else
                  tempstring = tempstring & Mid(templine, startpoint, InStr(startpoint, UCase(templine), TU(searchword)) - startpoint) & "<FONT FACE=Arial,Helvetica,sans-serif SIZE=2 COLOR=" & fontcolor & "><B>" & TU(searchword) & "</B></font>"
               End If
               gotone = gotone + 1
            End If
            ' Jumping past the whole word stops the same match from being found again.
            startpoint = InStr(startpoint, UCase(templine), UCase(searchword)) + wordlen
         Loop
         tempstring = tempstring & Mid(templine, startpoint, 100000)
      End If
      FindWord = tempstring
   End Function
   ''' <summary>
   ''' True when the select returns any row. The named column is never read.
   ''' </summary>
   Public Shared Function TableHasRecord(ByVal WhichTable As String, ByVal WhichField As String, ByRef con As System.Data.SqlClient.SqlConnection) As Boolean
      Dim hasarecord As Boolean = True
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select " & WhichField & " from " & WhichTable, con)
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader()
      If dr.HasRows Then
         hasarecord = True
      Else
         hasarecord = False
      End If
      dr.Close()
      TableHasRecord = hasarecord
   End Function
   ''' <summary>
   ''' An aggregate returns one row even when no code matches the table. In that case the value
   ''' check, not HasRows, produces the 0 result.
   ''' </summary>
   Public Shared Function FindLongestCode(ByVal WhichTable As String, ByRef con As System.Data.SqlClient.SqlConnection) As Integer
      Dim resultstring As Integer = 0
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select max(len(descr)) as duh from codetables where wtable=@wtable", con)
      cmd.Parameters.AddWithValue("@wtable", TU(WhichTable))
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader()
      If dr.HasRows Then
         dr.Read()
         If Len(Trim(FN(dr, "duh"))) > 0 And IsNumeric(FN(dr, "duh")) Then
            resultstring = CInt(FN(dr, "duh"))
         Else
            resultstring = 0
         End If
      Else
         resultstring = 0
      End If
      dr.Close()
      FindLongestCode = resultstring
   End Function

   ''' <summary>
   ''' Subject of the standard correspondence template whose trimmed, upper-cased emailtype matches.
   ''' It is empty when there is no such template or the subject is blank.
   ''' </summary>
   Public Shared Function FindStandardTemplateSubject(ByVal WhichTemp As String, ByRef con As System.Data.SqlClient.SqlConnection) As String
      Dim resultstring As String = ""
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select emailsubject from standardcorrtemplates where rtrim(upper(emailtype))=@emailtype", con)
      cmd.Parameters.AddWithValue("@emailtype", TU(WhichTemp))
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader()
      If dr.HasRows Then
         dr.Read()
         If Len(Trim(FN(dr, "emailsubject"))) > 0 Then
            resultstring = FN(dr, "emailsubject")
         Else
            resultstring = ""
         End If
      End If
      dr.Close()
      Return resultstring
   End Function

   ''' <summary>
   ''' Same lookup as the subject, but returns the email body.
   ''' </summary>
   Public Shared Function FindStandardTemplateText(ByVal WhichTemp As String, ByRef con As System.Data.SqlClient.SqlConnection) As String
      Dim resultstring As String = ""
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select emailtext from standardcorrtemplates where rtrim(upper(emailtype))=@emailtype", con)
      cmd.Parameters.AddWithValue("@emailtype", TU(WhichTemp))
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader()
      If dr.HasRows Then
         dr.Read()
         If Len(Trim(FN(dr, "emailtext"))) > 0 Then
            resultstring = FN(dr, "emailtext")
         Else
            resultstring = ""
         End If
      End If
      dr.Close()
      Return resultstring
   End Function
   ''' <summary>
   ''' Opens its own connection and returns the attachments column, or an empty string.
   ''' </summary>
   Public Shared Function FindStandardTemplateAttachments(ByVal WhichTemp As String, ByVal ConString As String) As String
      Dim resultstring As String = ""
      Dim con As New SqlClient.SqlConnection(ConString)
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select attachments from standardcorrtemplates where rtrim(upper(emailtype))=@emailtype", con)
      cmd.Parameters.AddWithValue("@emailtype", TU(WhichTemp))
      con.Open()
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
      If dr.HasRows Then
         dr.Read()
         If Len(Trim(FN(dr, "Attachments"))) > 0 Then
            resultstring = FN(dr, "Attachments")
         Else
            resultstring = ""
         End If
      End If
      dr.Close()
      Return resultstring
   End Function
   ''' <summary>
   ''' Reads one column of the equestusers row for the given cruser. It is empty when there is no
   ''' row.
   ''' </summary>
   Public Shared Function FindeQuestUserField(ByVal WhichUser As String, ByVal WhichField As String, ByRef con As System.Data.SqlClient.SqlConnection) As String
      Dim resultstring As String = ""
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select " & WhichField & " as duh from equestusers where rtrim(upper(cruser))=@cruser", con)
      cmd.Parameters.AddWithValue("@cruser", TU(WhichUser))
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader()
      If dr.HasRows Then
         dr.Read()
         resultstring = FN(dr, "duh")
      End If
      dr.Close()
      Return resultstring
   End Function
   ''' <summary>
   ''' Extracts the database name from a connection string. It finds DATABASE in the TU form of the
   ''' string, then takes the text between the next '=' and the next ';'. For
   ''' 'Server=s;Database=Db1;Trusted_Connection=yes' it returns 'Db1'.
   ''' </summary>
   Public Shared Function FindDBase(ByVal ConString As String) As String
      ' Under On Error Resume Next, a string without DATABASE makes the InStr calls fail with
      ' start position 0. That leaves incl and scol at 0, so the result is Nothing.
      On Error Resume Next
      Dim tempstring As String
      Dim findat, incl, scol As Integer
      tempstring = ConString
      findat = InStr(TU(tempstring), "DATABASE")
      incl = InStr(findat, tempstring, "=", 1)
      scol = InStr(findat, tempstring, ";", 1)
      ' A Database entry at the end of the string with no trailing ';' also returns Nothing.
      If (incl > 0) And (scol > 0) And (scol > incl) Then
         FindDBase = Mid(tempstring, incl + 1, scol - incl - 1)
      End If
   End Function

   ''' <summary>
   ''' The template is matched exactly as passed, without the rtrim and upper handling the other
   ''' lookups apply.
   ''' </summary>
   Public Shared Function FindSetupCreateReqFormField(ByVal WhichTemplate As String, ByVal WhichField As String, ByRef con As System.Data.SqlClient.SqlConnection) As String
      Dim resultstring As String = ""
      Dim cmd As SqlClient.SqlCommand
      cmd = New SqlClient.SqlCommand("select " & WhichField & " as duh from setupcreatereqform where template=@template", con)
      cmd.Parameters.AddWithValue("@template", WhichTemplate)
      Dim dr As SqlClient.SqlDataReader
      dr = cmd.ExecuteReader()
      If dr.HasRows Then
         dr.Read()
         resultstring = FN(dr, "duh")
      End If
      dr.Close()
      Return resultstring
   End Function
   ''' <summary>
   ''' Adds an item whose value and display text are set separately. AddItemtoCombo below does the
   ''' same for a DropDownList.
   ''' </summary>
   Public Shared Sub AddItemtoList(ByVal WhichList As ListBox, ByVal ItemValue As String, ByVal ItemText As String)
      Dim tempitem As ListItem
      tempitem = New ListItem
      tempitem.Value = ItemValue
      tempitem.Text = ItemText
      WhichList.Items.Add(tempitem)
   End Sub
   Public Shared Sub AddItemtoCombo(ByVal WhichCombo As DropDownList, ByVal ItemValue As String, ByVal ItemText As String)
      Dim tempitem As ListItem
      tempitem = New ListItem
      tempitem.Value = ItemValue
      tempitem.Text = ItemText
      WhichCombo.Items.Add(tempitem)
   End Sub
   ''' <summary>
   ''' Overload for the Telerik RadComboBox, which needs its own RadComboBoxItem type.
   ''' </summary>
   Public Shared Sub AddItemtoCombo(ByVal WhichCombo As RadComboBox, ByVal ItemValue As String, ByVal ItemText As String)
      Dim tempitem As RadComboBoxItem
      tempitem = New RadComboBoxItem
      tempitem.Value = ItemValue
      tempitem.Text = ItemText
      WhichCombo.Items.Add(tempitem)
   End Sub


End Class
