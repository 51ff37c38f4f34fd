Imports System.Data.SqlClient

' Setup and configuration values.
Public Class SetupLookupTests
    <Fact>
    Public Sub Setup_values_come_from_the_first_row()
        Dim cs = NewDatabase()
        ' Two setup rows show that only the first is read. Its link has no trailing slash, and one
        ' is added on return.
        Exec(cs, "insert setup(crlink,companyname,fromemail) values('http://jobs.example','Acme','')")
        Exec(cs, "insert setup(crlink,companyname) values('http://other.example/','Other')")
        Exec(cs, "insert setupsystem(reqprintpage) values('ReqPrint.aspx')")
        Exec(cs, "insert setupvisioncustom(visionname,crfield) values('EMPID','applnum')")
        Exec(cs, "insert setupselfservice(contactinfo,contactinfoemp) values('Y','N')")
        Exec(cs, "insert setupcreatereqform(template,reqautonumberscheme) values('Std','R-#')")
        Assert.Equal("http://jobs.example/", AllCRFunctions.FindSetup("crlink", cs))
        Assert.Equal("http://jobs.example/", AllCRFunctions.GetCRLink(cs))
        Assert.Equal("Acme", AllCRFunctions.FindSetup("companyname", cs, "x"))
        ' A blank stored value falls back to the default, which is returned trimmed.
        Assert.Equal("dflt@x", AllCRFunctions.FindSetup("fromemail", cs, " dflt@x "))
        ' The empty template argument applies no template, and the last argument is the default.
        Assert.Equal("dflt@x", AllCRFunctions.FindSetupField("fromemail", "setup", cs, "", "dflt@x"))
        Assert.Equal("ReqPrint.aspx", AllCRFunctions.FindSetupField("reqprintpage", "setupsystem", cs, ""))
        ' The vision name is matched regardless of case.
        Assert.Equal("applnum", AllCRFunctions.FindCRVisionField("empid", cs))
        ' A stored value wins over the default.
        Assert.Equal("N", AllCRFunctions.FindSetupSelfService("contactinfo", cs, "Y"))
        ' availskills was never set, and the test expects the fourth argument here rather than the
        ' third.
        Assert.Equal("D", AllCRFunctions.FindSetupSelfService("availskills", cs, "N", "D"))
        Using c = Open(cs)
            Assert.Equal("http://jobs.example/", AllCRFunctions.GetCRLinkCon(c))
            Assert.Equal("Acme", AllCRFunctions.FindSetupField("companyname", "setup", c))
            ' The template name selects which create-req-form row is read.
            Assert.Equal("R-#", AllCRFunctions.FindSetupCreateReqFormField("Std", "reqautonumberscheme", c))
            Dim ds = AllCRFunctions.SetupCacheCon(c)
            ' The cache returns 28 tables named after the setup tables, and a table with no rows
            ' is still present.
            Assert.Equal(28, ds.Tables.Count)
            Assert.Equal("Acme", ds.Tables("Setup").Rows(0)("companyname"))
            Assert.Equal(0, ds.Tables("SetupAbra").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Smtp_port_defaults_to_25_and_password_is_decrypted_with_CSKey()
        SetCSKey(CSKey)
        Dim cs = NewDatabase()
        Exec(cs, "insert setup(smtpport,smtppassword) values('0',@p0)", AllCRFunctions.EncryptString("mailpw", CSKey))
        ' A stored port of 0 is reported as 25.
        Assert.Equal("25", AllCRFunctions.FindSetup("smtpport", cs))
        ' The password is stored encrypted under CSKey, which is set just before, and it comes
        ' back as plain text.
        Assert.Equal("mailpw", AllCRFunctions.FindSetup("smtppassword", cs))
        Using c = Open(cs)
            Assert.Equal("25", AllCRFunctions.FindSetupField("smtpport", "setup", c))
            Assert.Equal("mailpw", AllCRFunctions.FindSetupField("smtppassword", "setup", c))
            ' A password encrypted under a different key yields an empty string, not an exception
            ' or garbled text.
            Exec(cs, "update setup set smtpport='587', smtppassword=@p0", AllCRFunctions.EncryptString("mailpw", "another-key-0123456789ab"))
            Assert.Equal("587", AllCRFunctions.FindSetupField("smtpport", "setup", c))
            Assert.Equal("", AllCRFunctions.FindSetupField("smtppassword", "setup", c))
            Assert.Equal("", AllCRFunctions.FindSetup("smtppassword", cs))
        End Using
    End Sub

    <Fact>
    Public Sub Template_picks_the_row_and_a_failed_read_adds_InstallCode_and_retries_unfiltered()
        Dim cs = NewDatabase()
        Exec(cs, "insert setupselfservice2(templatename) values('Other')")
        Exec(cs, "insert setupselfservice2(templatename) values('STD ')")
        Exec(cs, "insert setup(companyname) values('Acme')")
        ' Dropping installcode from setupsystem sets up the failing read. The later check that
        ' installcode reads as Nothing shows the column exists again.
        Exec(cs, "alter table setupsystem drop column installcode")
        ' The template name is matched ignoring case and surrounding spaces, and the stored
        ' trailing space is trimmed from the result.
        Assert.Equal("STD", AllCRFunctions.FindSetupField("templatename", "setupselfservice2", cs, "std"))
        ' An unmatched template name falls back to the first row.
        Assert.Equal("Other", AllCRFunctions.FindSetupField("templatename", "setupselfservice2", cs, "Default"))
        Using c = Open(cs)
            Assert.Equal("STD", AllCRFunctions.FindSetupField("templatename", "setupselfservice2", c, " std"))
            ' The template argument has no effect when reading the setup table.
            Assert.Equal("Acme", AllCRFunctions.FindSetupField("companyname", "setup", c, "std"))
            Assert.Null(Exec(cs, "select installcode from setupsystem"))
            ' An unknown column raises SqlException instead of returning a default.
            Assert.Throws(Of SqlException)(Function() AllCRFunctions.FindSetupField("nosuchcolumn", "setup", c))
        End Using
    End Sub
End Class
