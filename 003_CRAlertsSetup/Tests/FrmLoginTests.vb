Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports CRAlertsSetup

' The form's own handlers on a created form; every message box they show is read and closed
' by a timer on the form's thread. One class: the tests share the registry key.
Public Class FrmLoginTests
    ''' <summary>
    ''' The key lives under HKLM and is shared by every test here; WithKey restores it afterwards.
    ''' </summary>
    Const KeyPath = "SOFTWARE\CydeVo\CRAlerts"
    ''' <summary>
    ''' Connects to the local SQL Server over TCP on TestEnv's port.
    ''' </summary>
    Shared ReadOnly Server As String = "127.0.0.1," & TestEnv.SqlPort
    ''' <summary>
    ''' Control names in the same order as Run's "|"-separated values.
    ''' </summary>
    Shared ReadOnly Fields() As String = {"txtUserID", "txtPassword", "txtSQLServer", "txtDatabase", "txtSuccess", "txtFailure"}

    ' Sets the fields (user|pwd|server|database|success|failure), calls the handler, returns "caption: text" of each box shown.
    Private Shared Function Run(ByVal handler As String, ByVal values As String) As List(Of String)
        ' shown is filled by the timer on the form's thread; err carries any exception back to the
        ' test thread.
        Dim shown As New List(Of String), err As Exception = Nothing
        ' A message box blocks its caller, so the form runs on its own thread. The box's modal
        ' loop still fires this thread's timer, which reads and closes it.
        Dim t As New Thread(Sub()
                                Try
                                    Using f As New frmLogin, tm As New Windows.Forms.Timer With {.Interval = 50}
                                        Dim v = values.Split("|"c)
                                        ' values must have six "|" parts; fewer raise an index
                                        ' error, which is passed back through err.
                                        For i = 0 To 5 : f.Controls(Fields(i)).Text = v(i) : Next
                                        AddHandler tm.Tick, Sub()
                                                                ' ToList copies OpenForms first, because closing a
                                                                ' box changes that collection while it is being
                                                                ' walked.
                                                                For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                                                    ' Only forms with a private msgbox_text field are
                                                                    ' recorded and closed, so the login form itself
                                                                    ' stays open.
                                                                    Dim text = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                                                    If text IsNot Nothing Then shown.Add(box.Text & ": " & text.GetValue(box)) : box.Close()
                                                                Next
                                                            End Sub
                                        tm.Start()
                                        ' The handler runs synchronously here and returns only
                                        ' after each box it showed has been closed by the timer.
                                        Call Invoke(f, handler)
                                    End Using
                                Catch ex As Exception
                                    err = ex
                                End Try
                            End Sub)
        ' Windows Forms needs a single-threaded apartment.
        t.SetApartmentState(ApartmentState.STA)
        t.Start() : t.Join()
        ' Rethrowing on the test thread lets a failure inside the form fail the test.
        If err IsNot Nothing Then Throw err
        Return shown
    End Function

    Private Shared Function Invoke(ByVal f As frmLogin, ByVal method As String, ParamArray args() As Object) As Object
        ' With no arguments given, the method is called as an event handler with (form,
        ' EventArgs.Empty).
        If args.Length = 0 Then args = {f, EventArgs.Empty}
        ' Finds the non-public instance method by name and calls it on the form.
        Return GetType(frmLogin).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, args)
    End Function

    Private Shared Function DbName(ByVal con As String) As String
        ' The database name is the Initial Catalog of the connection string.
        Return New SqlConnectionStringBuilder(con).InitialCatalog
    End Function

    ' Runs act with the settings key as it was before, put back afterwards.
    Private Shared Sub WithKey(ByVal act As Action)
        Dim saved As New Dictionary(Of String, Object)
        Using k = Registry.LocalMachine.OpenSubKey(KeyPath)
            If k IsNot Nothing Then
                ' Copies every value so it can be written back after act has changed or deleted
                ' the key.
                For Each n In k.GetValueNames() : saved(n) = k.GetValue(n) : Next
            End If
        End Using
        Try
            act()
        Finally
            ' False: no error when act left no key.
            Registry.LocalMachine.DeleteSubKeyTree(KeyPath, False)
            ' Only a key that had values is recreated; one that was missing or empty stays
            ' deleted.
            If saved.Count > 0 Then
                Using k = Registry.LocalMachine.CreateSubKey(KeyPath)
                    For Each p In saved : k.SetValue(p.Key, p.Value) : Next
                End Using
            End If
        End Try
    End Sub

    <Fact>
    Public Sub Load_creates_the_key_empty_then_shows_the_saved_values()
        WithKey(Sub()
                    ' Removes the key so Load has to create it.
                    Registry.LocalMachine.DeleteSubKeyTree(KeyPath, False)
                    Using f As New frmLogin
                        Invoke(f, "frmLogin_Load")
                    End Using
                    Using k = Registry.LocalMachine.OpenSubKey(KeyPath, True)
                        ' Load created all six values as empty strings.
                        Assert.Equal({"", "", "", "", "", ""}, {"UserID", "Server", "Database", "Pwd", "Success", "Failure"}.Select(Function(n) CStr(k.GetValue(n))).ToArray())
                        k.SetValue("UserID", "u1") : k.SetValue("Pwd", "p1") : k.SetValue("Server", "s1")
                        ' The database value is a comma list, and it is shown as stored.
                        k.SetValue("Database", "d1, d2") : k.SetValue("Success", "ok@x.com") : k.SetValue("Failure", "bad@x.com")
                    End Using
                    Using f As New frmLogin
                        Invoke(f, "frmLogin_Load")
                        ' Fields is in form order, not registry order: the form shows Pwd second,
                        ' while the registry list puts Server second.
                        Assert.Equal({"u1", "p1", "s1", "d1, d2", "ok@x.com", "bad@x.com"}, Fields.Select(Function(n) f.Controls(n).Text).ToArray())
                    End Using
                End Sub)
    End Sub

    <Fact>
    Public Sub OK_refuses_each_empty_field_then_saves_and_shows_the_failed_database()
        ' A field of only a space counts as empty, and each check stops at the first empty field.
        ' The success and failure addresses may be empty.
        Assert.Equal({"User ID: You must enter a User ID."}, Run("Button1_Click", " |p|s|d||"))
        Assert.Equal({"Password: You must enter a password."}, Run("Button1_Click", "u| |s|d||"))
        Assert.Equal({"SQL Server: You must enter an SQL Server."}, Run("Button1_Click", "u|p| |d||"))
        Assert.Equal({"Database: You must enter a Database Name."}, Run("Button1_Click", "u|p|s| ||"))
        ' A real database is paired with "nosuch" so exactly one connection fails.
        Dim db = DbName(TestEnv.NewDatabase())
        WithKey(Sub()
                    ' Creates the key empty for the handler to write into.
                    Registry.LocalMachine.CreateSubKey(KeyPath).Close()
                    ' Only the failing database is reported, followed by CrLf. The values below
                    ' show that everything was saved anyway.
                    Assert.Equal({"Error: Error connecting to DB: nosuch" & vbCrLf}, Run("Button1_Click", "sa|pw|" & Server & "|" & db & ", nosuch|ok@x.com|bad@x.com"))
                    Using k = Registry.LocalMachine.OpenSubKey(KeyPath)
                        Assert.Equal({"sa", "pw", Server, db & ", nosuch", "ok@x.com", "bad@x.com"}, {"UserID", "Pwd", "Server", "Database", "Success", "Failure"}.Select(Function(n) CStr(k.GetValue(n))).ToArray())
                    End Using
                End Sub)
    End Sub

    <Fact>
    Public Sub Test_reports_success_or_lists_the_databases_that_failed()
        Dim a = DbName(TestEnv.NewDatabase()), b = DbName(TestEnv.NewDatabase())
        ' This message says "a SQL Server", whereas OK's says "an SQL Server".
        Assert.Equal({"SQL Server: You must enter a SQL Server."}, Run("cmdTest_Click", "u|p||d||"))
        ' The success address may be empty, and both databases connect.
        Assert.Equal({"Success: All database connections succeeded"}, Run("cmdTest_Click", "sa|pw|" & Server & "|" & a & "," & b & "||"))
        ' the comma list: each entry trimmed, the last one (no comma after it) tested too, only the missing one reported
        Assert.Equal({"Error: Error connecting to DB: nosuch" & vbCrLf}, Run("cmdTest_Click", "sa|pw|" & Server & "|, " & a & " ,, " & b & " , nosuch ||"))
    End Sub

    <Fact>
    Public Sub Test_email_sends_with_the_first_databases_setup_or_shows_the_error()
        ' Only the first database in the list (db) exists; "nosuch" follows it.
        Dim con = TestEnv.NewDatabase(), db = DbName(con)
        Dim addr = "alerts-" & Guid.NewGuid().ToString("N") & "@example.com"
        ' Points that database's mail setup at the test mail server, with this From address.
        TestEnv.UseTestMail(con, "from@example.com")
        ' The failure address, the last field, is left empty here and appended in later calls.
        Dim fields = "sa|pw|" & Server & "|" & db & ", nosuch||"
        ' With no failure address, the handler asks for one instead of sending.
        Assert.Equal({"Email Address: Please enter an email address for 'Email Failure Log To'"}, Run("btnTestEmail_Click", fields))
        ' The mail is sent using the first database's setup; the missing second database is not
        ' reported.
        Assert.Equal({"Test Message: Message Sent"}, Run("btnTestEmail_Click", fields & addr))
        Dim mail = TestEnv.MailTo(addr)
        Assert.Single(mail)
        Assert.Contains("From: from@example.com", mail(0))
        Assert.Contains("Alerts Test Email", mail(0))
        ' smtpssl Y: the plain SMTP server refuses the secure connection and the error is shown
        TestEnv.Exec(con, "update setup set smtpssl='y'")
        ' With smtpssl set, the send fails and the exception text is shown in an Error box.
        Dim shown = Run("btnTestEmail_Click", fields & addr)
        Assert.StartsWith("Error: System.Net.Mail.SmtpException", shown.Single())
        ' The failed send added no message: the count stays at one.
        Assert.Single(TestEnv.MailTo(addr))
    End Sub

    <Fact>
    Public Sub Setup_fields_decrypt_the_smtp_password_with_CSKey_and_default_the_port()
        Dim cs = TestEnv.NewDatabase()
        ' FindSetupField decrypts with CSKey, so it has to be set first.
        TestEnv.SetCSKey(TestEnv.CSKey)
        ' The stored port is 0 and the password is encrypted with the same key.
        TestEnv.Exec(cs, "insert setup(smtpport,smtppassword) values(0,@p0)", BrinoVel.TelneLio.AllCRFunctions.EncryptString("mail-pw", TestEnv.CSKey))
        Using f As New frmLogin, con = TestEnv.Open(cs)
            ' Arguments are the field, the table and an open connection; the password comes back
            ' decrypted.
            Assert.Equal("mail-pw", Invoke(f, "FindSetupField", "smtppassword", "setup", con))
            ' A stored port of 0 is returned as "25".
            Assert.Equal("25", Invoke(f, "FindSetupField", "smtpport", "setup", con))
        End Using
    End Sub
End Class
