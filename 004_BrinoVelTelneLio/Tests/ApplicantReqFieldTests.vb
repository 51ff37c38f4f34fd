' One applicant or requisition field.
Public Class ApplicantReqFieldTests
    ''' <summary>
    ''' Applicant 101 has primaryemail 'w' and 102 has 'H'. Requisition R100 has an empty closedate.
    ''' Two appreq rows are inserted with 102 first, so the tests read appreq key 2 as applicant 101
    ''' on R100.
    ''' </summary>
    Private Shared Function AppReqDatabase() As String
        Dim cs = NewDatabase()
        Exec(cs, "insert applicant(applnum,firstname,lastname,email,workemail,primaryemail) values(101,'Ann','Lee','ann@home.example','ann@work.example','w')")
        Exec(cs, "insert applicant(applnum,firstname,lastname,email,workemail,primaryemail) values(102,'Bo','Kim','bo@home.example','bo@work.example','H')")
        Exec(cs, "insert requisition(code,descr,opendate,closedate) values('R100','Engineer','03/01/2024','')")
        Exec(cs, "insert appreq(applnum,reqcode) values(102,'R999')")
        Exec(cs, "insert appreq(applnum,reqcode) values(101,'R100')")
        Return cs
    End Function

    <Fact>
    Public Sub Applicant_and_requisition_fields_are_read()
        Dim cs = AppReqDatabase()
        ' FF returns one field of the row with the given key; key "2" gives R100.
        Assert.Equal("R100", AllCRFunctions.FF("2", "reqcode", "appreq", cs))
        ' Requisition codes match regardless of case here. In FindReqFieldCon they also match
        ' regardless of surrounding spaces.
        Assert.Equal("Engineer", AllCRFunctions.FindReqField("r100", "descr", cs))
        Assert.Equal("Lee", AllCRFunctions.FindAppField("101", "lastname", cs))
        Using c = Open(cs)
            Assert.Equal("101", AllCRFunctions.FFCon("2", "applnum", "appreq", c))
            Assert.Equal("Engineer", AllCRFunctions.FindReqFieldCon(" R100 ", "descr", c))
            Assert.Equal("Bo", AllCRFunctions.FindAppFieldCon("102", "firstname", c))
            ' The appreq key for applicant 101 on R100 is "2", with the code matched regardless of
            ' case.
            Assert.Equal("2", AllCRFunctions.FindAppReqSeqCon("101", "r100", c))
            Assert.Equal("Lee, Ann", AllCRFunctions.FindApplicantName("101", c))
        End Using
    End Sub

    <Fact>
    Public Sub Email_follows_primaryemail_and_missing_rows_give_empty()
        Dim cs = AppReqDatabase()
        ' Asking for the email field returns workemail when primaryemail is 'w', and lowercase is
        ' accepted. Otherwise it returns email. The field name matches in any case.
        Assert.Equal("ann@work.example", AllCRFunctions.FindAppField("101", "Email", cs))
        Assert.Equal("bo@home.example", AllCRFunctions.FindAppField("102", "email", cs))
        Assert.Equal("ann@work.example", AllCRFunctions.FindApplicantEmail("101", cs))
        Assert.Equal("bo@home.example", AllCRFunctions.FindApplicantEmail("102", cs))
        ' A missing applicant, a blank key or an unknown requisition gives "" rather than an
        ' error.
        Assert.Equal("", AllCRFunctions.FindAppField("999", "email", cs))
        Assert.Equal("", AllCRFunctions.FF(" ", "reqcode", "appreq", cs))
        Assert.Equal("", AllCRFunctions.FindReqField("NONE", "descr", cs))
        Using c = Open(cs)
            Assert.Equal("ann@work.example", AllCRFunctions.FindAppFieldCon("101", "EMAIL", c))
            ' R999 belongs to applicant 102, so 101 has no key on it.
            Assert.Equal("", AllCRFunctions.FindAppReqSeqCon("101", "R999", c))
            Assert.Equal("", AllCRFunctions.FindApplicantName("999", c))
        End Using
    End Sub

    <Fact>
    Public Sub Dates_read_as_text_and_empty_dates_as_blank()
        Dim cs = AppReqDatabase()
        ' The stored '03/01/2024' comes back without leading zeros. An empty date and a date never
        ' set both give "".
        Assert.Equal("3/1/2024", AllCRFunctions.FindReqField("R100", "opendate", cs))
        Assert.Equal("", AllCRFunctions.FindReqField("R100", "closedate", cs))
        Assert.Equal("", AllCRFunctions.FindReqField("R100", "postdate", cs))
    End Sub

    <Fact>
    Public Sub FindReqNote_gives_the_latest_note_of_the_type()
        Dim cs = AppReqDatabase()
        Exec(cs, "insert reqnote(code,notetype,notedate,note) values('R100','JD','12/01/2023','old note')")
        Exec(cs, "insert reqnote(code,notetype,notedate,note) values('R100','JD','03/01/2024','new note')")
        Exec(cs, "insert reqnote(code,notetype,notedate,note) values('R100','MEMO','05/01/2024','memo')")
        Exec(cs, "insert reqnote(code,notetype,notedate,note) values('R101','JD','06/01/2024','other req')")
        ' Of R100's two JD notes the later notedate wins, 03/01/2024 over 12/01/2023. The later
        ' MEMO note is skipped by type and the R101 note by code. Both code and type match in any
        ' case.
        Assert.Equal("new note", AllCRFunctions.FindReqNote("r100", "jd", cs))
        Assert.Equal("", AllCRFunctions.FindReqNote("R100", "EEO", cs))
    End Sub
End Class
