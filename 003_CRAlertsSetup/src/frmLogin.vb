Imports System.IO
Imports System.Security.Cryptography
Imports System.Data.SqlClient
''' <summary>
''' Form that collects SQL Server login details, one or more database names and two alert email
''' addresses. It keeps them under a LocalMachine registry key, checks that each listed database can
''' be opened, and can send a test email using SMTP settings read from the database's setup table.
''' </summary>
Public Class frmLogin

    ''' <summary>
    ''' The End statement terminates the whole process rather than just hiding this form.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        End

    End Sub

    ''' <summary>
    ''' Closing the form by any route also ends the program, so nothing runs after this form is
    ''' dismissed.
    ''' </summary>
    Private Sub frmLogin_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        End

    End Sub

    ''' <summary>
    ''' On first run the registry key is created with every value blank and the text boxes stay
    ''' empty. On later runs the saved values are copied into the boxes. The save and test buttons
    ''' both depend on this key existing.
    ''' </summary>
    Private Sub frmLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The key is opened writable, so the process needs write rights to LocalMachine.
        Dim RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\CydeVo\CRAlerts", True)
        If RegKey Is Nothing Then
            RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\CydeVo\CRAlerts")
            RegKey.SetValue("UserID", "")
            RegKey.SetValue("Server", "")
            RegKey.SetValue("Database", "")
            RegKey.SetValue("Pwd", "")
            RegKey.SetValue("Success", "")
            RegKey.SetValue("Failure", "")
        Else
            ' GetValue returns Nothing for a missing value, which leaves the text box empty.
            txtUserID.Text = RegKey.GetValue("UserID")
            txtSQLServer.Text = RegKey.GetValue("Server")
            txtDatabase.Text = RegKey.GetValue("Database")
            txtSuccess.Text = RegKey.GetValue("Success")
            txtFailure.Text = RegKey.GetValue("Failure")
            txtPassword.Text = RegKey.GetValue("Pwd")

        End If

    End Sub
    ''' <summary>
    ''' Validates the four connection fields, writes every field to the registry and then tests the
    ''' databases. Settings are saved before the test, so a failed test still leaves them stored,
    ''' and the form stays open for correction. Only a fully successful test ends the program.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim connectstring = ""

        ' Trim makes whitespace-only input count as empty. The checks run in order, so only the
        ' first missing field is reported.
        If Len(Trim(txtUserID.Text)) = 0 Then
            MessageBox.Show("You must enter a User ID.", "User ID", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If
        If Len(Trim(txtPassword.Text)) = 0 Then
            MessageBox.Show("You must enter a password.", "Password", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If
        If Len(Trim(txtSQLServer.Text)) = 0 Then
            MessageBox.Show("You must enter an SQL Server.", "SQL Server", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If
        If Len(Trim(txtDatabase.Text)) = 0 Then
            MessageBox.Show("You must enter a Database Name.", "Database", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If

        ' Reopens the key that Load created or found; no Nothing check is made here.
        Dim RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\CydeVo\CRAlerts", True)
        RegKey.SetValue("Database", txtDatabase.Text)
        RegKey.SetValue("Server", txtSQLServer.Text)
        RegKey.SetValue("UserID", txtUserID.Text)
        If Len(Trim(txtPassword.Text)) > 0 Then
            RegKey.SetValue("Pwd", txtPassword.Text)
        End If

        ' The two email addresses are optional at this point and may be stored blank.
        RegKey.SetValue("Success", txtSuccess.Text)
        RegKey.SetValue("Failure", txtFailure.Text)
        RegKey.Close()

        Dim TestResults As String
        ' TestDatabases returns the exact text "ALLOK" on success, otherwise the accumulated error
        ' lines.
        TestResults = TestDatabases()
        If TestResults = "ALLOK" Then
            'Do nothing
        Else
            MessageBox.Show(TestResults, "Error", MessageBoxButtons.OK)
            Exit Sub
        End If

        End

    End Sub

    ''' <summary>
    ''' Runs the same validation and database test as the save button but writes nothing to the
    ''' registry.
    ''' </summary>
    Private Sub cmdTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTest.Click
        If Len(Trim(txtUserID.Text)) = 0 Then
            MessageBox.Show("You must enter a User ID.", "User ID", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If
        If Len(Trim(txtPassword.Text)) = 0 Then
            MessageBox.Show("You must enter a password.", "Password", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If
        If Len(Trim(txtSQLServer.Text)) = 0 Then
            MessageBox.Show("You must enter a SQL Server.", "SQL Server", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If
        If Len(Trim(txtDatabase.Text)) = 0 Then
            MessageBox.Show("You must enter a Database Name.", "Database", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If

        Dim TestResults As String
        TestResults = TestDatabases()
        If TestResults = "ALLOK" Then
            MessageBox.Show("All database connections succeeded", "Success", MessageBoxButtons.OK)
        Else
            MessageBox.Show(TestResults, "Error", MessageBoxButtons.OK)
        End If

    End Sub
    ''' <summary>
    ''' Treats the database box as a comma-separated list. BE wraps it in commas so every name sits
    ''' between two commas. Example: "db1, db2" becomes ",db1, db2,". The first pass takes the empty
    ''' text before the leading comma and skips it, the next passes take "db1" and then "db2", and
    ''' the remainder then becomes empty and the loop stops.
    ''' </summary>
    Private Function TestDatabases() As String
        Dim WhichDatabase As String
        Dim errormessage = ""

        WhichDatabase = BE(txtDatabase.Text, ",")
        Do While InStr(WhichDatabase, ",") <> 0
            Dim thisdb As String
            thisdb = Microsoft.VisualBasic.Left(WhichDatabase, InStr(WhichDatabase, ",") - 1)
            thisdb = thisdb.Trim

            If Len(Trim(thisdb)) > 0 Then
                Dim testcon As SqlConnection
                Dim testconnect As String = ""
                ' Each database is tried with the SQL login from the text boxes; only the database
                ' name changes between passes.
                testconnect = "Server=" & txtSQLServer.Text & ";UID=" & txtUserID.Text & ";PWD=" & txtPassword.Text & ";Database=" & thisdb & "; Pooling=true"
                testcon = New SqlConnection(testconnect)
                Try
                    ' The connection is opened and closed only to prove it is reachable. Any
                    ' exception adds one line naming the database, and its own message is
                    ' discarded.
                    testcon.Open()
                    testcon.Close()
                Catch ex As Exception
                    errormessage = errormessage & "Error connecting to DB: " & thisdb & vbCrLf
                End Try

            End If

            ' Mid with a very large length takes everything after the first comma, dropping the
            ' name just handled.
            WhichDatabase = Trim(Mid$(WhichDatabase, InStr(WhichDatabase, ",") + 1, 1000000))

        Loop

        ' Each failure line ends with vbCrLf, so the result can be shown directly in a message
        ' box.
        If Len(Trim(errormessage)) > 0 Then
            Return errormessage
        Else
            Return "ALLOK"
        End If


    End Function
    ''' <summary>
    ''' Returns the trimmed field with the trimmed separator added at the start and end when not
    ''' already there. Example: BE(" a,b ", ",") gives ",a,b," and BE("a,", ",") gives ",a,". An
    ''' empty field gives ",", which adds only one character because the leading comma also
    ''' satisfies the trailing check.
    ''' </summary>
    Private Function BE(ByVal WhichField As String, ByVal WhichChar As String) As String

        Dim TempField As String
        TempField = Trim(WhichField)
        If Len(Trim(WhichChar)) > 0 Then
            If Microsoft.VisualBasic.Left(TempField, 1) <> Trim(WhichChar) Then
                TempField = Trim(WhichChar) & TempField
            End If
            If Microsoft.VisualBasic.Right(TempField, 1) <> Trim(WhichChar) Then
                TempField = TempField & Trim(WhichChar)
            End If
        Else
            BE = WhichField
        End If

        ' This assignment runs in every case, so even with a blank separator the result is the
        ' trimmed field.
        BE = TempField

    End Function
    ''' <summary>
    ''' Sends a test message to the failure address using the SMTP settings stored in the first
    ''' listed database. The connection is opened here and passed down, because every setup lookup
    ''' runs on it.
    ''' </summary>
    Private Sub btnTestEmail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestEmail.Click
        Dim con As SqlConnection
        Dim connectstring As String = ""

        If Len(Trim(txtUserID.Text)) = 0 Then
            MessageBox.Show("You must enter a User ID.", "User ID", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If
        If Len(Trim(txtPassword.Text)) = 0 Then
            MessageBox.Show("You must enter a password.", "Password", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If
        If Len(Trim(txtSQLServer.Text)) = 0 Then
            MessageBox.Show("You must enter a SQL Server.", "SQL Server", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If
        If Len(Trim(txtDatabase.Text)) = 0 Then
            MessageBox.Show("You must enter a Database Name.", "Database", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If
        If Len(Trim(txtFailure.Text)) = 0 Then
            MessageBox.Show("Please enter an email address for 'Email Failure Log To'", "Email Address", MessageBoxButtons.OK)
            Exit Sub
        End If

        'Test the database connection
        If InStr(txtDatabase.Text, ",") > 0 Then
            ' With a list, only the text before the first comma is used; for example "db1, db2"
            ' connects to "db1".
            connectstring = "Server=" & txtSQLServer.Text & ";UID=" & txtUserID.Text & ";PWD=" & txtPassword.Text & ";Database=" & Trim(Microsoft.VisualBasic.Left(txtDatabase.Text, InStr(txtDatabase.Text, ",") - 1)) & ";Pooling=true"
        Else
            connectstring = "Server=" & txtSQLServer.Text & ";UID=" & txtUserID.Text & ";PWD=" & txtPassword.Text & ";Database=" & txtDatabase.Text & ";Pooling=true"
        End If

        con = New SqlConnection(connectstring)
        Try
            con.Open()
        Catch ex As Exception
            ' A connection failure stops here, so no setup lookup runs on an unopened connection.
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        Try
            ' The sender comes from the FromEmail setup column, and the subject text also serves
            ' as the body. With no BodyType given, the body is sent as HTML.
            SendCREmailCon(FindSetupField("FromEmail", "setup", con), txtFailure.Text, "Cyber Recruiter Alerts Test Email", "Cyber Recruiter Alerts Test Email", con, "CRALERTS", False, Nothing)
            con.Close()
            MessageBox.Show("Message Sent", "Test Message", MessageBoxButtons.OK)
        Catch ex As Exception
            ' Closing on failure returns the connection before the full exception text is shown.
            con.Close()
            MessageBox.Show(ex.ToString, "Error", MessageBoxButtons.OK)
        End Try

    End Sub
    ''' <summary>
    ''' Builds a one-recipient message whose body is a single alternate view, then configures the
    ''' SMTP client from setup-table values looked up on the open connection. Any exception, such as
    ''' a malformed address or a send failure, propagates to the caller.
    ''' </summary>
    Private Sub SendCREmailCon(ByVal FromAdd As String, ByVal ToAdd As String, ByVal ESubject As String, ByVal EText As String, ByRef con As SqlConnection, ByVal UserID As String, ByVal WriteEmailLog As Boolean, ByVal Attachments As Hashtable, Optional ByVal BodyType As String = "H")

        Dim Msg As New System.Net.Mail.MailMessage
        ' MailAddress throws FormatException for an invalid or empty address.
        Dim fromAddress As New System.Net.Mail.MailAddress(FromAdd)
        Msg.From = fromAddress

        Dim toAddress As New System.Net.Mail.MailAddress(ToAdd)
        Msg.To.Add(toAddress)

        Dim SmtpMail As New System.Net.Mail.SmtpClient

        Msg.Subject = ESubject

        ' Only "T" gives plain text; every other value, including the default "H", gives HTML.
        If BodyType = "T" Then
            Dim Message As System.Net.Mail.AlternateView = System.Net.Mail.AlternateView.CreateAlternateViewFromString((EText), Nothing, "text/plain")
            Msg.AlternateViews.Add(Message)
        Else
            Dim Message As System.Net.Mail.AlternateView = System.Net.Mail.AlternateView.CreateAlternateViewFromString((EText), Nothing, "text/html")
            Msg.AlternateViews.Add(Message)
        End If

        Dim PortDesc As String
        ' FindSetupField already turns a blank, non-numeric or zero port into "25". An empty
        ' result here only occurs when the setup table has no rows, which the else branch covers.
        PortDesc = FindSetupField("smtpport", "setup", con)
        SmtpMail.Host = FindSetupField("smtpserver", "setup", con)
        If Len(Trim(PortDesc)) > 0 Then
            SmtpMail.Port = CInt(PortDesc)
        Else
            SmtpMail.Port = CInt("25")
        End If
        ' TU trims and upper-cases the value, so "y" or " Y " also enables SSL.
        If TU(FindSetupField("smtpssl", "setup", con)) = "Y" Then
            SmtpMail.EnableSsl = True
        End If

        ' Credentials are set only when a user ID is stored; the password lookup returns the
        ' decrypted value or blank. Without a user ID the client keeps its default credential
        ' settings.
        If Len(Trim(FindSetupField("smtpuserid", "setup", con))) > 0 Then
            Dim SMTPUserInfo As New System.Net.NetworkCredential(FindSetupField("smtpuserid", "setup", con), FindSetupField("smtppassword", "setup", con))

            SmtpMail.UseDefaultCredentials = False
            SmtpMail.Credentials = SMTPUserInfo
            SmtpMail.Send(Msg)
        Else
            SmtpMail.Send(Msg)
        End If


    End Sub
    ''' <summary>
    ''' Selects one column from a table, reads only the first row and returns its text, or "" when
    ''' there are no rows. SMTPPASSWORD values are decrypted with a key from the registry, and
    ''' SMTPPORT values are normalised. If the first query fails, the code tries to add a column to
    ''' setupsystem and runs the query once more, this time without a Try.
    ''' </summary>
    Private Function FindSetupField(ByVal WhichField As String, ByVal WhichTable As String, ByRef con As SqlConnection) As String
        Dim rstemp As SqlDataReader
        Dim cmdtmp As SqlCommand
        Dim F1 = ""
        Dim MakeField As Boolean = False

        If TU(WhichTable) = "SETUPSYSTEM" And TU(WhichField) = "INSTALLCODE" Then
            MakeField = True
        End If

        Dim NoRecs As Boolean = False
        ' The alias F1 lets FN read every column by one name. GetOrdinal falls back to a
        ' case-insensitive match, so "f1" finds it.
        cmdtmp = New SqlCommand("select " & WhichField & " as F1 from " & WhichTable, con)
        Try
            rstemp = cmdtmp.ExecuteReader
        Catch ex As Exception
            NoRecs = True
        End Try

        If NoRecs Then
            'it barfed on the look up.
            Try
                ' Any error from this statement, for example when the column already exists, is
                ' ignored.
                Dim cmdtmp2 As New SqlCommand("ALTER TABLE setupsystem ADD InstallCode text", con)
                cmdtmp2.ExecuteNonQuery()
            Catch ex As Exception

            End Try
            cmdtmp = New SqlCommand("select " & WhichField & " as F1 from " & WhichTable, con)
            ' If this second attempt fails, the exception goes to the caller.
            rstemp = cmdtmp.ExecuteReader
        End If

        If rstemp.HasRows Then
            rstemp.Read()
            If TU(WhichField) = "SMTPPASSWORD" Then
                Try
                    Dim CSKeyCode As String = ""
                    ' The Wow6432Node path is tried first and the plain path second. If neither
                    ' exists, Exit Try leaves the result blank.
                    Dim RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\CydeVo\Cyber Recruiter", True)
                    If RegKey Is Nothing Then
                        Dim RegKey2 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\CydeVo\Cyber Recruiter", True)
                        If RegKey2 Is Nothing Then Exit Try
                        CSKeyCode = RegKey2.GetValue("CSKey")
                    Else
                        CSKeyCode = RegKey.GetValue("CSKey")
                    End If

                    ' The key is used only when its trimmed length is exactly 24. Otherwise, or
                    ' when decryption throws, the password comes back as "".
                    If Len(Trim(CSKeyCode)) = 24 Then
                        If Len(Trim(FN(rstemp, "f1"))) > 0 Then
                            Try
                                F1 = DecryptString(FN(rstemp, "f1"), CSKeyCode)
                            Catch ex As Exception
                            End Try

                        Else
                            F1 = ""
                        End If

                    End If

                Catch ex As Exception

                End Try
            ElseIf TU(WhichField) = "SMTPPORT" Then
                ' Example: "587" is returned as is, while "0", "", or "abc" all become "25".
                If Len(Trim(FN(rstemp, "f1"))) > 0 And IsNumeric(FN(rstemp, "f1")) Then
                    If CInt(FN(rstemp, "f1")) = 0 Then
                        F1 = "25"
                    Else
                        F1 = FN(rstemp, "f1")
                    End If
                Else
                    F1 = "25"
                End If
            Else
                F1 = FN(rstemp, "f1")
            End If
        End If
        ' The reader must be closed before another command runs on the same connection.
        ' SendCREmailCon makes several lookups in a row on one connection.
        rstemp.Close()
        FindSetupField = F1
    End Function
    ''' <summary>
    ''' Decodes Base64 ciphertext and decrypts it with TripleDES. The 24-byte key and 8-byte IV both
    ''' come from PasswordDeriveBytes over the passed key text and a one-byte salt array. Bad Base64
    ''' or a wrong key makes it throw, and FindSetupField catches that.
    ''' </summary>
    Public Shared Function DecryptString(ByVal strCipherText As String, ByVal strKey24 As String) As String
        Dim objDes As New TripleDESCryptoServiceProvider
        Dim ByteConvert As New System.Text.UnicodeEncoding
        Dim u_enc_ASCIIEncoding As New System.Text.ASCIIEncoding()
        Dim desKey() As Byte
        Dim desIV() As Byte
        Dim encrByte() As Byte
        Dim objPDB As PasswordDeriveBytes
        Dim UTF8Salt() As Byte
        Dim objCStream As CryptoStream
        Dim objSReader As StreamReader

        Dim objMStream As MemoryStream
        Dim objSWriter As StreamWriter
        Dim ms As MemoryStream

        encrByte = Convert.FromBase64String(strCipherText)
        ms = New MemoryStream
        objMStream = New MemoryStream(encrByte)
        ' ReDim with upper bound 0 gives a one-element byte array.
        ReDim UTF8Salt(0)

        objPDB = New PasswordDeriveBytes(strKey24, UTF8Salt)
        ' Successive GetBytes calls continue the same derived stream, so the IV is the eight bytes
        ' after the key. Swapping these two calls would change both values.
        desKey = objPDB.GetBytes(24)
        objDes.Key = desKey
        desIV = objPDB.GetBytes(8)
        objDes.IV = desIV

        objCStream = New CryptoStream(objMStream, objDes.CreateDecryptor(), CryptoStreamMode.Read)

        objSWriter = New StreamWriter(ms)
        objSReader = New StreamReader(objCStream)
        ' The decrypted text goes through a reader and writer into the memory buffer, and the
        ' buffer's bytes become the returned string.
        objSWriter.Write(objSReader.ReadToEnd)
        objSWriter.Flush()


        objCStream.Clear()
        objDes.Clear()
        Return ByteConvert.GetString(ms.ToArray)

    End Function
    ''' <summary>
    ''' Returns a column's value as trimmed text, giving "" for DBNull. It also blanks values whose
    ''' text matches the listed placeholder dates and midnight time. These matches depend on the
    ''' value's string form in the current culture, so they only catch US-style renderings.
    ''' </summary>
    Private Function FN(ByVal WhichRecord As System.Data.IDataRecord, ByVal WhichField As String) As String
        Dim TempField As String = ""

        If WhichRecord.IsDBNull(WhichRecord.GetOrdinal(WhichField)) Then
            TempField = ""
        Else
            TempField = Trim(WhichRecord(WhichField))
        End If

        If TempField = "1/1/1900" Or TempField = "01/01/1900" Then
            TempField = ""
        End If

        If TempField = "12/30/1899" Then
            TempField = ""
        End If
        If TempField = "12:00:00 AM" Then
            TempField = ""
        End If


        FN = TempField

    End Function
    ''' <summary>
    ''' Trimmed upper-case copy used for case-insensitive comparisons of field, table and flag
    ''' values.
    ''' </summary>
    Private Function TU(ByVal WhichString As String) As String

        Dim TempString As String
        TempString = Trim(UCase(WhichString))

        TU = TempString

    End Function

End Class
