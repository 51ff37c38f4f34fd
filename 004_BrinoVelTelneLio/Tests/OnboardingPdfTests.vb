Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports BrinoVelTelneLio.Tests.OnboardingTests

' Onboarding PDF forms filled, signed, flattened and stored (OnboardingFunctions.vb through Persits.PDF).
Public Class OnboardingPdfTests
    ''' <summary>
    ''' This is the TrueType file ApproveSignForm loads to draw signatures; the tests that pass it
    ''' expect it to load.
    ''' </summary>
    Private Const SignatureFont As String = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf" ' Debian fonts-dejavu-core (fontconfig-config pulls it in)

    ''' <summary>A one-page AcroForm: a text field per name and, when given, a radio group with the choices Male and Female.</summary>
    Friend Shared Function MakeForm(ByVal names As String(), Optional ByVal radio As String = "") As Byte()
        ' Fields are stacked 30 points apart from y=700 downward, each 270 wide and 20 high, and
        ' the radio group sits below the last field.
        Using ms As New MemoryStream()
            Dim doc As New Document(PageSize.Letter)
            Dim w = PdfWriter.GetInstance(doc, ms)
            doc.Open()
            doc.Add(New Paragraph("Onboarding form"))
            Dim y = 700
            For Each n In names
                w.AddAnnotation(New TextField(w, New Rectangle(180, y, 450, y + 20), n).GetTextField())
                y -= 30
            Next
            If radio <> "" Then
                ' The group itself has a zero-size rectangle. Only its two kids are visible:
                ' 15-point squares at x=180 and x=260 with the export values Male and Female.
                Dim group = New RadioCheckField(w, New Rectangle(0, 0, 0, 0), radio, "").GetRadioGroup(False, False)
                group.AddKid(New RadioCheckField(w, New Rectangle(180, y, 195, y + 15), Nothing, "Male").RadioField)
                group.AddKid(New RadioCheckField(w, New Rectangle(260, y, 275, y + 15), Nothing, "Female").RadioField)
                w.AddAnnotation(group)
            End If
            ' Closing the document writes the rest of the PDF into ms, so ToArray must come after
            ' Close.
            doc.Close()
            Return ms.ToArray()
        End Using
    End Function

    Private Shared Function Values(ByVal f As AcroFields, ParamArray names() As String) As String
        ' Values are joined with |, so an empty field shows as nothing between bars, like the
        ' trailing bar for an unsigned Signature.
        Return String.Join("|", names.Select(Function(n) f.GetField(n)))
    End Function

    Private Shared Function IsReadOnly(ByVal f As AcroFields, ByVal name As String) As Boolean
        ' Reads the field flags (Ff) from the merged dictionary of the first widget. Bit 1 is the
        ' PDF ReadOnly flag.
        Dim n = f.GetFieldItem(name).GetMerged(0).GetAsNumber(PdfName.Ff)
        ' A missing Ff entry means no flags are set, so the field counts as editable.
        Return n IsNot Nothing AndAlso (n.IntValue And 1) = 1
    End Function

    ''' <summary>Page 1's content and the content of the form XObjects it shows (where flattened fields go).</summary>
    Private Shared Function PageText(ByVal r As PdfReader) As String
        ' Code page 28591 maps every byte to one character, so content operators such as Tm can be
        ' found with Contains.
        Dim text = System.Text.Encoding.GetEncoding(28591).GetString(r.GetPageContent(1))
        ' Flattened fields are drawn in form XObjects named in the page resources, so their
        ' streams are appended as well.
        Dim xobjects = r.GetPageN(1).GetAsDict(PdfName.Resources).GetAsDict(PdfName.Xobject)
        For Each k In xobjects.Keys
            text &= System.Text.Encoding.GetEncoding(28591).GetString(PdfReader.GetStreamBytes(CType(PdfReader.GetPdfObject(xobjects.Get(k)), PrStream)))
        Next
        Return text
    End Function

    <Fact>
    Public Sub CreateOnboardingForm_fills_answers_and_automatic_fields_and_stores_the_copy()
        Dim con = NewDatabase()
        ' companyname feeds {CompanyName}. primaryphone C selects the cell phone, and gender F is
        ' expected to pick the Female radio choice.
        Exec(con, "insert setup(companyname) values('Acme Corp')")
        Dim app = NewRow(con, "insert applicant(firstname,middlename,lastname,homestate,primaryphone,cellphone,homephone,ssn,gender) values('Ann','Beth','Smith','TX','C','5125550100','5125550199','123-45-6789','F')")
        ' The TEXT question's id is where the answer Green is stored; the STANDARD Gender question
        ' is filled from the applicant row.
        Dim q = Question(con, "FavoriteColor", "TEXT")
        Question(con, "Gender", "STANDARD")
        Using c = Open(con)
            OnboardingFunctions.UpdateOnboardingAnswersTable(q, app, "Green", "hr1", c)
            ' The template has one field per automatic value plus the question, an unfilled
            ' Signature field and the Gender radio group.
            OnboardingFunctions.InsertOnboardingFormsTable("New hire", "NEWHIRE.PDF", "hr1", "", MakeForm({"CompanyName", "FirstLast", "LastFirst", "MiddleInitial", "StateAbv", "PrimaryPhoneNum", "SSNNoDash", "FavoriteColor", "Signature"}, "Gender"), c)
        End Using
        ' Running creation twice still leaves one appforms row, so a second run replaces the
        ' stored copy.
        Assert.True(OnboardingFunctions.CreateOnboardingForm("hr1", "NEWHIRE.PDF", 1, app, con, False))
        Assert.True(OnboardingFunctions.CreateOnboardingForm("hr1", "NEWHIRE.PDF", 1, app, con, False))
        Assert.Equal(1, CInt(Exec(con, "select count(*) from appforms where applnum=@p0 and formtype='ONBOARDING' and formname='NEWHIRE.PDF' and filetype='PDF'", app)))
        Dim f = New PdfReader(CType(Exec(con, "select form from appforms"), Byte())).AcroFields
        ' Expected derivations: middle initial from the middle name, formatted cell phone, SSN
        ' without dashes, and Signature left empty.
        Assert.Equal("Acme Corp|Ann Smith|Smith, Ann|B|TX|(512) 555-0100|123456789|Green|Female|",
                     Values(f, "CompanyName", "FirstLast", "LastFirst", "MiddleInitial", "StateAbv", "PrimaryPhoneNum", "SSNNoDash", "FavoriteColor", "Gender", "Signature"))
        ' Every filled field, the radio group included, is locked, and Signature stays editable
        ' for a later signing.
        Assert.True(IsReadOnly(f, "FirstLast") And IsReadOnly(f, "FavoriteColor") And IsReadOnly(f, "Gender"))
        Assert.False(IsReadOnly(f, "Signature"))
        Assert.Equal("Form NEWHIRE.PDF was created by Ann Smith.", Exec(con, "select top 1 prettyhistory from apphistory"))
        ' without its template the stored copy stays and no history is written
        Exec(con, "delete from onboardingforms")
        ' Without the template the call fails, the one stored copy remains, and apphistory keeps
        ' only the two rows from the earlier creations.
        Assert.False(OnboardingFunctions.CreateOnboardingForm("hr1", "NEWHIRE.PDF", 1, app, con, False))
        Assert.Equal(1, CInt(Exec(con, "select count(*) from appforms")))
        Assert.Equal(2, CInt(Exec(con, "select count(*) from apphistory")))
    End Sub

    <Fact>
    Public Sub PopulateOnboardingForm_needs_questions_a_stored_form_and_fields()
        Dim con = NewDatabase()
        ' primaryphone W picks workphone. Its seven digits are expected as 555-0100, with no area
        ' code.
        Dim app = NewRow(con, "insert applicant(lastname,primaryphone,workphone,homephone) values('Smith','W','5550100','5125550199')")
        Dim pdf As Byte() = Nothing
        ' The first call fails for lack of questions. After a question is added, the second fails
        ' because A.PDF is not stored yet.
        Assert.False(OnboardingFunctions.PopulateOnboardingForm("hr1", "A.PDF", 1, app, pdf, con, False))
        Question(con, "FavoriteColor", "TEXT")
        Assert.False(OnboardingFunctions.PopulateOnboardingForm("hr1", "A.PDF", 1, app, pdf, con, False))
        Using c = Open(con)
            OnboardingFunctions.InsertOnboardingFormsTable("Blank", "BLANK.PDF", "hr1", "", MakeForm({}), c)
            OnboardingFunctions.InsertOnboardingFormsTable("A", "A.PDF", "hr1", "", MakeForm({"LastFirst", "MiddleInitial", "PrimaryPhoneNum", "FavoriteColor"}), c)
        End Using
        ' A form with no fields fails too and leaves pdf as Nothing. Each of the three failures
        ' adds one errorlog row.
        Assert.False(OnboardingFunctions.PopulateOnboardingForm("hr1", "BLANK.PDF", 1, app, pdf, con, False))
        Assert.Null(pdf)
        Assert.Equal(3, CInt(Exec(con, "select count(*) from errorlog where errormessage like 'No onboarding questions%' or errormessage like 'Form was not found%A.PDF' or errormessage like 'No fields found on formBLANK.PDF'")))
        ' No first or middle name, primary phone W: the work phone; no answer: empty.
        Assert.True(OnboardingFunctions.PopulateOnboardingForm("hr1", "A.PDF", 1, app, pdf, con, False))
        ' With no first or middle name, LastFirst is just the last name and MiddleInitial is
        ' empty, and the unanswered question stays blank.
        Assert.Equal("Smith||555-0100|", Values(New PdfReader(pdf).AcroFields, "LastFirst", "MiddleInitial", "PrimaryPhoneNum", "FavoriteColor"))
    End Sub

    <Fact>
    Public Sub View_forms_keep_the_approved_copy_and_are_counted_and_removed()
        Dim con = NewDatabase()
        Dim seq1, seq2, seq3, total, approved As Integer
        Using c = Open(con)
            ' Adding a form that is not approved replaces the earlier copy under a new seq, so
            ' seq1 finds nothing afterwards.
            Assert.True(OnboardingFunctions.AddFormToViewFormsTable("hr1", "7", "W4.PDF", 1, New Byte() {1}, seq1, c))
            Assert.True(OnboardingFunctions.AddFormToViewFormsTable("hr1", "7", "W4.PDF", 1, New Byte() {2}, seq2, c))
            Assert.NotEqual(seq1, seq2)
            Assert.Null(OnboardingFunctions.FindAppOnboardingViewFormBySeq(seq1, c))
            ' GetOnboardingApproved reads through the connection string, while the other calls
            ' share the open connection c.
            Assert.Equal("N", OnboardingFunctions.GetOnboardingApproved(seq2, con))
            OnboardingFunctions.SetOnboardingViewFormApproved(seq2, c)
            Assert.Equal("Y", OnboardingFunctions.GetOnboardingApproved(seq2, con))
            ' An approved copy stays: its seq comes back and the new bytes are dropped.
            Assert.True(OnboardingFunctions.AddFormToViewFormsTable("hr1", "7", "W4.PDF", 1, New Byte() {3}, seq3, c))
            Assert.Equal(seq2, seq3)
            Assert.Equal(New Byte() {2}, OnboardingFunctions.FindAppOnboardingViewForm("7", "W4.PDF", c))
            ' I9 is added unapproved, so the counts are 2 forms with 1 approved.
            OnboardingFunctions.AddFormToViewFormsTable("hr1", "7", "I9.PDF", 2, New Byte() {4}, seq3, c)
            OnboardingFunctions.GetNumOfApprovedOnboardingForms("7", con, total, approved)
            Assert.Equal("2 1", total & " " & approved)

            ' Removing by form name deletes W4 even though its copy was approved.
            Assert.True(OnboardingFunctions.RemoveFormFromViewFormsTable("hr1", "7", "W4.PDF", c))
            Assert.Null(OnboardingFunctions.FindAppOnboardingViewForm("7", "W4.PDF", c))
            Assert.Equal(New Byte() {4}, OnboardingFunctions.FindAppOnboardingViewFormBySeq(seq3, c))
            Assert.True(OnboardingFunctions.RemoveApplicantFromViewFormsTable("hr1", "7", c, False))
            Assert.Equal("N", OnboardingFunctions.GetOnboardingApproved(seq3, con))
            Assert.Equal("Y", OnboardingFunctions.GetOnboardingApproved(seq2, con))
            ' After the default call the applicant has no view forms. total becomes 0, and
            ' approved keeps its preset 9 instead of being reset.
            Assert.True(OnboardingFunctions.RemoveApplicantFromViewFormsTable("hr1", "7", c))
            approved = 9
            OnboardingFunctions.GetNumOfApprovedOnboardingForms("7", con, total, approved)
            Assert.Equal("0 9", total & " " & approved)
        End Using
    End Sub

    <Fact>
    Public Sub ApproveSignForm_signs_or_approves_then_locks_every_field()
        Dim con = NewDatabase()
        ' Witness has no matching field on this form, and signing still succeeds.
        Dim sign As New Dictionary(Of String, String) From {{"Signature", "Ann Smith"}, {"SignatureDate", "01/02/2025"}, {"Witness", "Bob"}}
        Dim form = MakeForm({"FirstLast", "Signature", "SignatureDate"})
        Dim action = ""
        ' A Signature field makes this a signing: action is FORMSIGNED and every field, FirstLast
        ' included, ends read-only.
        Assert.True(OnboardingFunctions.ApproveSignForm(sign, form, "hr1", "Ann Smith", con, action, SignatureFont))
        Assert.Equal("FORMSIGNED", action)
        Dim f = New PdfReader(form).AcroFields
        Assert.Equal("Ann Smith|01/02/2025", Values(f, "Signature", "SignatureDate"))
        Assert.True(IsReadOnly(f, "FirstLast") And IsReadOnly(f, "Signature") And IsReadOnly(f, "SignatureDate"))

        ' No signature field: the ApprovedText line; a font that won't load falls back to Helvetica-Bold.
        form = MakeForm({"ApprovedText"})
        Assert.True(OnboardingFunctions.ApproveSignForm(sign, form, "hr1", "Ann Smith", con, action, "/nonexistent.ttf"))
        Assert.Equal("FORMAPPROVED", action)
        ' ApprovedText gets the approver's name and today's short date.
        Assert.Equal("Approved by Ann Smith on " & Today.ToShortDateString, New PdfReader(form).AcroFields.GetField("ApprovedText"))
        ' The font that failed to load is logged once in errorlog.
        Assert.Equal(1, CInt(Exec(con, "select count(*) from errorlog where errormessage like 'Error loading signature font%'")))

        ' A form with neither Signature nor ApprovedText, a form with no fields, and bytes that
        ' are not a PDF all give FORMNOTAPPROVED, and form still points at the array passed in.
        For Each bad In {MakeForm({"FirstLast"}), MakeForm({}), New Byte() {1, 2, 3}}
            form = bad
            action = ""
            Assert.False(OnboardingFunctions.ApproveSignForm(sign, form, "hr1", "Ann Smith", con, action, SignatureFont))
            Assert.Equal("FORMNOTAPPROVED", action)
            Assert.Same(bad, form)
        Next
    End Sub

    <Fact>
    Public Sub Filled_form_gets_red_text_is_flattened_and_saved_to_a_file()
        ' Persits.PDF opens the iTextSharp-built form from memory and fills FirstLast using its
        ' Helvetica-Bold font.
        Dim doc = New Persits.PDF.PdfManager().OpenDocument(MakeForm({"FirstLast"}))
        doc.Form.FindField("FirstLast").SetFieldValue("Ann Smith", doc.Fonts("Helvetica-Bold"))
        ' The text is drawn at x=400, y=40, which the page content later shows as the text matrix
        ' 400 40 Tm.
        OnboardingFunctions.DrawTextOnPDF("APPROVED", doc, 400, 40)
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
        ' Flattening turns the fields into page content, so the reader then finds no AcroForm
        ' fields.
        OnboardingFunctions.SaveMemoryToPDFFile(OnboardingFunctions.FlattenMemoryFile(doc.SaveToMemory()), file)
        Dim r As New PdfReader(file)
        Assert.Equal(0, r.AcroFields.Fields.Count)
        Dim text = PageText(r)
        ' 1 0 0 rg sets a pure red fill for the drawn text.
        Assert.Contains("1 0 0 rg", text)
        Assert.Contains("400 40 Tm", text)
        Assert.Contains("APPROVED", text)
        Assert.Contains("Ann Smith", text)
        IO.File.Delete(file)
        ' A Nothing buffer writes no file, so the deleted path stays absent.
        OnboardingFunctions.SaveMemoryToPDFFile(Nothing, file)
        Assert.False(IO.File.Exists(file))
    End Sub
End Class
