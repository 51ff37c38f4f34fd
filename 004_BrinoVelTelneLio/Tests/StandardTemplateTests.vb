' Standard correspondence templates.
Public Class StandardTemplateTests
    <Fact>
    Public Sub Template_subject_text_and_attachments_are_read()
        Dim cs = NewDatabase()
        ' The REJECT row fills all four columns, while the BLANK row has a one-space subject, an
        ' empty text and no attachments column, so the empty cases get exercised.
        Exec(cs, "insert standardcorrtemplates(emailtype,emailsubject,emailtext,attachments) values('REJECT','Thanks','Dear {AppFirstName}','a.pdf;b.pdf')")
        Exec(cs, "insert standardcorrtemplates(emailtype,emailsubject,emailtext) values('BLANK',' ','')")
        ' The key " reject" has a leading space and is lower case, so the lookup must ignore case
        ' and outer spaces.
        Assert.Equal("a.pdf;b.pdf", AllCRFunctions.FindStandardTemplateAttachments(" reject", cs))
        Assert.Equal("", AllCRFunctions.FindStandardTemplateAttachments("BLANK", cs))
        Using c = Open(cs)
            ' The subject and text readers take an open connection rather than a connection
            ' string; a one-space subject and an unknown type both give an empty string.
            Assert.Equal("Thanks", AllCRFunctions.FindStandardTemplateSubject("reject", c))
            Assert.Equal("Dear {AppFirstName}", AllCRFunctions.FindStandardTemplateText("Reject", c))
            Assert.Equal("", AllCRFunctions.FindStandardTemplateSubject("BLANK", c))
            Assert.Equal("", AllCRFunctions.FindStandardTemplateSubject("MISSING", c))
            Assert.Equal("", AllCRFunctions.FindStandardTemplateText("MISSING", c))
        End Using
    End Sub
End Class
