Imports System.IO

' Error and e-mail logs, text files, exception text.
Public Class LogTests
    Private Shared Function Logged(ByVal cs As String, ByVal table As String, ByVal userid As String) As Integer
        Return CInt(Exec(cs, "select count(*) from " & table & " where userid=@p0", userid))
    End Function

    <Fact>
    Public Sub Errors_and_sent_mail_are_logged()
        Dim cs = NewDatabase()
        ' These six writes check that the connection-string and open-connection overloads both
        ' log. User ids go in lower case, but the queries below find them in upper case.
        AllCRFunctions.WriteLog(New Exception("disk full"), "jsmith", cs)
        AllCRFunctions.WriteLog("it's a note", "jsmith", cs)
        AllCRFunctions.WriteEmailLog("Hi", "Body's text", "jsmith", cs, "to@example.com")
        Using c = Open(cs)
            AllCRFunctions.WriteLogCon(New Exception("outer", New Exception("inner")), "bob", c)
            AllCRFunctions.WriteLogCon("con note", "bob", c)
            AllCRFunctions.WriteEmailLog("Hi again", "Body", "bob", c, "to@example.com")
        End Using
        ' A logged exception is expected as its full text, starting with the type name, and dated
        ' today.
        Assert.Equal(Today, Exec(cs, "select errordate from errorlog where errormessage like 'System.Exception: disk full%'"))
        Assert.Equal("it's a note", Exec(cs, "select errormessage from errorlog where userid='JSMITH' and errormessage like 'it%'"))
        ' The inner exception's message must appear in the stored text of the outer one.
        Assert.Contains("inner", Exec(cs, "select errormessage from errorlog where userid='BOB' and errormessage like 'System%'").ToString())
        ' BOB's two rows are the nested exception and the note, both written over the open
        ' connection.
        Assert.Equal(2, Logged(cs, "errorlog", "BOB"))
        Assert.Equal("Body's text", Exec(cs, "select emailmessage from emaillog where userid='JSMITH' and sentto='to@example.com'"))
        ' One emaillog row is expected from each of the two WriteEmailLog overloads.
        Assert.Equal(2, CInt(Exec(cs, "select count(*) from emaillog")))
    End Sub

    <Fact>
    Public Sub Skipped_messages_and_database_errors_write_nothing()
        Dim cs = NewDatabase()
        ' Notes containing get_aspx_ver, and exceptions about existing objects or duplicate column
        ' names, are expected to be skipped, so ANN ends with no errorlog rows.
        AllCRFunctions.WriteLog("x get_aspx_ver y", "ann", cs)
        AllCRFunctions.WriteLog(New Exception("There is already an object named 'x'"), "ann", cs)
        Using c = Open(cs)
            AllCRFunctions.WriteLogCon(New Exception("Column names in each table must be unique"), "ann", c)
            AllCRFunctions.WriteLogCon("get_aspx_ver", "ann", c)
        End Using
        Assert.Equal(0, Logged(cs, "errorlog", "ANN"))
        ' With emaillog gone, the failed mail log is expected to land in errorlog, naming the
        ' missing table.
        Exec(cs, "drop table emaillog")
        AllCRFunctions.WriteEmailLog("Hi", "Body", "ann", cs, "to@example.com")
        Assert.Contains("emaillog", Exec(cs, "select errormessage from errorlog where userid='ANN'").ToString())
        ' From here neither log table exists, so the remaining calls only have to return without
        ' throwing.
        Exec(cs, "drop table errorlog")
        AllCRFunctions.WriteLog("lost", "ann", cs)
        Using c = Open(cs)
            AllCRFunctions.WriteEmailLog("Hi", "Body", "ann", c, "to@example.com")
            AllCRFunctions.WriteLogCon("lost", "ann", c)
        End Using
    End Sub

    <Fact>
    Public Sub WriteFile_and_FixEx_give_the_text()
        Dim f = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
        AllCRFunctions.WriteFile(f, "hello file")
        ' WriteFile is expected to end the text with a newline.
        Assert.Equal("hello file" & Environment.NewLine, File.ReadAllText(f))
        File.Delete(f)
        Dim text = AllCRFunctions.FixEx(New Exception("outer" & vbCrLf & "line", New ArgumentException("inner")))
        ' The expected text is the inner exception's type and message, then the outer message with
        ' vbCrLf turned into <BR>, then the inner message, all joined by <BR>.
        Assert.Equal("System.ArgumentException: inner<BR>outer<BR>line<BR>inner", text)
    End Sub
End Class
