Imports System.Data.SqlClient

' Onboarding answers, questions, steps and status (OnboardingFunctions.vb).
Public Class OnboardingTests
    Friend Shared Function NewRow(ByVal con As String, ByVal sql As String, ParamArray values() As Object) As Integer
        Return CInt(Exec(con, sql & "; select @@identity", values))
    End Function

    ''' <summary>
    ''' Gender defaults to an empty string, so applicants added without one store '' rather than
    ''' NULL. The "F" passed in the first test is what a STANDARD gender question later shows as
    ''' Female.
    ''' </summary>
    Friend Shared Function Applicant(ByVal con As String, ByVal first As String, ByVal last As String, Optional ByVal gender As String = "") As Integer
        Return NewRow(con, "insert applicant(firstname,lastname,gender) values(@p0,@p1,@p2)", first, last, gender)
    End Function

    ''' <summary>
    ''' The question type decides where FindOnboardingAnswer reads. TEXT answers come from
    ''' onboardinganswers, and STANDARD ones come from the applicant column named by fieldname.
    ''' </summary>
    Friend Shared Function Question(ByVal con As String, ByVal field As String, ByVal type As String) As Integer
        Return NewRow(con, "insert onboardingquestions(fieldname,questiontype) values(@p0,@p1)", field, type)
    End Function

    <Fact>
    Public Sub Answers_are_upserted_and_read_by_question_type()
        Dim con = NewDatabase()
        Dim app = Applicant(con, "Ann", "Smith", "F")
        Dim qText = Question(con, "FavoriteSport", "TEXT")
        Dim qStd = Question(con, "gender", "STANDARD")
        Using c = Open(con)
            Assert.False(OnboardingFunctions.OnboardingQuestionExists(qText, app, c))
            ' The first write inserts: OnboardingQuestionExists was False just before it and is
            ' True after it.
            OnboardingFunctions.UpdateOnboardingAnswersTable(qText, app, "Golf", "hr1", c)
            Assert.True(OnboardingFunctions.OnboardingQuestionExists(qText, app, c))
            ' A second write for the same question and applicant updates the row in place, so the
            ' count stays at 1 and changedby becomes the second user.
            OnboardingFunctions.UpdateOnboardingAnswersTable(qText, app, "Chess", "hr2", c)
        End Using
        Assert.Equal(1, CInt(Exec(con, "select count(*) from onboardinganswers")))
        Assert.Equal("hr2", Exec(con, "select changedby from onboardinganswers"))
        ' FindOnboardingAnswer takes the connection string, not the open connection, so it still
        ' works after the Using block has closed that connection.
        Assert.Equal("Chess", OnboardingFunctions.FindOnboardingAnswer(qText, app, con))
        ' STANDARD questions read the applicant column named by the question and show its text.
        Assert.Equal("Female", OnboardingFunctions.FindOnboardingAnswer(qStd, app, con))
        ' An applicant with no answer yields an empty string rather than Nothing.
        Assert.Equal("", OnboardingFunctions.FindOnboardingAnswer(qText, app + 1, con))
    End Sub

    <Fact>
    Public Sub Forms_are_replaced_by_filename_and_old_instructions_move_once()
        Dim con = NewDatabase()
        Using c = Open(con)
            Dim files As New Dictionary(Of String, Integer)
            ' With no forms stored, LoadOnboardingFilenames reports False.
            Assert.False(OnboardingFunctions.LoadOnboardingFilenames(files, c, ""))
            Assert.True(OnboardingFunctions.InsertOnboardingFormsTable("W-4", "W4.PDF", "hr1", "Fill in", New Byte() {1, 2, 3}, c))
            ' The lowercase name still finds the form stored as W4.PDF.
            Dim seq1 = OnboardingFunctions.FindOnboardingFormSeq("w4.pdf", c)
            ' Re-inserting the same filename gives a different seq. Every lookup by name
            ' afterwards returns the newer row and its bytes.
            Assert.True(OnboardingFunctions.InsertOnboardingFormsTable("W-4", "W4.PDF", "hr1", "Fill in", New Byte() {4, 5}, c))
            Dim seq2 = OnboardingFunctions.FindOnboardingFormSeq("W4.PDF", c)
            Assert.NotEqual(seq1, seq2)
            ' A filename with no form gives seq 0 here, and Nothing from
            ' FindOnboardingFormByFilename.
            Assert.Equal(0, OnboardingFunctions.FindOnboardingFormSeq("I9.PDF", c))
            Assert.Equal("W4.PDF", OnboardingFunctions.FindOnboardingFilenameBySeq(seq2, c))
            Assert.Equal(New Byte() {4, 5}, OnboardingFunctions.FindOnboardingFormBySeq(seq2, c))
            Assert.Equal(New Byte() {4, 5}, OnboardingFunctions.FindOnboardingFormByFilename("W4.PDF", c))
            Assert.Null(OnboardingFunctions.FindOnboardingFormByFilename("I9.PDF", c))
            ' Once a form exists, the load returns True and maps each filename to its current seq.
            Assert.True(OnboardingFunctions.LoadOnboardingFilenames(files, c, ""))
            Assert.Equal(seq2, files("W4.PDF"))

            ' Puts the text in the older instructions column and blanks forminstructions, the
            ' shape the next read has to cope with.
            Exec(con, "update onboardingforms set instructions='Old text', forminstructions=''")
            Assert.Equal("Old text", OnboardingFunctions.FindOnboardingFormInstructions(seq2, c))
            ' The read moved the text: instructions is now NULL (hence isnull), forminstructions
            ' holds the text, and changedby was set to SYSTEM. Later reads therefore use
            ' forminstructions.
            Assert.Equal("|Old text|SYSTEM", Exec(con, "select isnull(instructions,'') + '|' + forminstructions + '|' + changedby from onboardingforms"))
            Assert.True(OnboardingFunctions.UpdateOnboardingFormsInstructions(seq2, "hr2", "New text", c))
            Assert.Equal("New text", OnboardingFunctions.FindOnboardingFormInstructions(seq2, c))
        End Using
        ' a failed insert reports why
        Dim err = ""
        ' A new SqlConnection that was never opened makes the insert fail. The method then returns
        ' False and writes a message into the ByRef err argument.
        Assert.False(OnboardingFunctions.InsertOnboardingFormsTable("W-4", "W4.PDF", "hr1", "", New Byte() {1}, New SqlConnection(con), err))
        Assert.NotEqual("", err)
    End Sub

    <Fact>
    Public Sub Disclosure_text_and_its_approval()
        Dim con = NewDatabase()
        Dim app = Applicant(con, "Ann", "Smith")
        ' The update needs an existing setupselfservice row to change, and seeding 'old' provides
        ' one.
        Exec(con, "insert setupselfservice(onboardingdisclosure) values('old')")
        Using c = Open(con)
            Assert.True(OnboardingFunctions.UpdateOnboardingDisclosure("I agree to the terms.", c))
            Assert.Equal("I agree to the terms.", OnboardingFunctions.FindOnboardingDisclosure(c))
        End Using
        ' An existing applicant who has not approved reads as an empty string. An applicant number
        ' with no row reads as N.
        Assert.Equal("", OnboardingFunctions.GetOnboardingDiscApproved(app, con))
        Assert.Equal("N", OnboardingFunctions.GetOnboardingDiscApproved(app + 1, con))
        OnboardingFunctions.SetOnboardingDiscApproved(app, con)
        Assert.Equal("Y", OnboardingFunctions.GetOnboardingDiscApproved(app, con))
    End Sub

    <Fact>
    Public Sub Steps_are_added_completed_once_and_lead_to_the_next_page()
        Dim con = NewDatabase()
        Dim app = Applicant(con, "Ann", "Smith")
        Dim err = ""
        ' These six strings are ByRef outputs of GetOnboardingSelectedSteps and
        ' GetOnboardingCompletedSteps, filled in the order review, demo, internal e-mail,
        ' new-employee e-mail, HR, tasks.
        Dim review = "", demo = "", internalEmail = "", newEmp = "", hr = "", tasks = ""
        Using c = Open(con)
            ' Steps chosen: review, applicant tasks, internal e-mail and HR; the *completed values passed are ignored on ADD.
            Assert.True(OnboardingFunctions.UpdateAppOnboardingTable("ADD", app, "REQ1", "Hired", "Open", "Open", "Y", "Y", "N", "Y", "N", "Y",
                "Y", "Y", "Y", "Y", "Y", "Y", "4", c, err))
            ' UpdateAppOnboardingTable takes the choices in a different order: "Y Y N Y N Y"
            ' passed in comes back as "Y N Y N Y Y". The final "4" equals the number of chosen
            ' steps, which the status check below divides by.
            OnboardingFunctions.GetOnboardingSelectedSteps(app, "REQ1", review, demo, internalEmail, newEmp, hr, tasks, c)
            Assert.Equal("Y N Y N Y Y", String.Join(" ", review, demo, internalEmail, newEmp, hr, tasks))
            ' The URL carries REQ1 although req1 was passed, and the page name's case doesn't
            ' matter. The hire date appears in the query only when supplied.
            Assert.Equal("NHPReview.aspx?hiredate=01/02/2025&req=REQ1&applnum=" & app,
                         OnboardingFunctions.GetOnBoardingNextStepURL("NHPAddEditOnboarding", app, "req1", c, "01/02/2025"))

            ' Marking the same step twice returns True both times but counts it once.
            Assert.True(OnboardingFunctions.UpdateOnboardingStepsCompleted(c, app, "REQ1", "wizreview"))
            Assert.True(OnboardingFunctions.UpdateOnboardingStepsCompleted(c, app, "REQ1", "wizreview"))
            Assert.Equal(1, CInt(Exec(con, "select completedsteps from apponboarding")))
            Assert.Equal("NHPApplicantTasks.aspx?req=REQ1&applnum=" & app, OnboardingFunctions.GetOnBoardingNextStepURL("NHPADDEDITONBOARDING", app, "REQ1", con))
            OnboardingFunctions.UpdateOnboardingStepsCompleted(c, app, "REQ1", "wizapptasks")
            ' NHPREVIEW here and again two calls later gives different pages. So the next URL
            ' follows the first pending chosen step in the order review, applicant tasks, internal
            ' e-mail, HR, not the page passed.
            Assert.Equal("NHPInternalEmailEdit.aspx?req=REQ1&applnum=" & app, OnboardingFunctions.GetOnBoardingNextStepURL("NHPREVIEW", app, "REQ1", con))
            OnboardingFunctions.UpdateOnboardingStepsCompleted(c, app, "REQ1", "wizinternalemail")
            Assert.Equal("NHPHR.aspx?req=REQ1&applnum=" & app, OnboardingFunctions.GetOnBoardingNextStepURL("NHPAPPTASKS", app, "REQ1", con))
            OnboardingFunctions.UpdateOnboardingStepsCompleted(c, app, "REQ1", "wizhr")
            ' With no chosen step pending, the caller goes back to the applicant activity page on
            ' its onboarding tab.
            Assert.Equal("AppActivity.aspx?seltab=ON-BOARDING&applnum=" & app, OnboardingFunctions.GetOnBoardingNextStepURL("NHPREVIEW", app, "REQ1", con))
            Assert.Equal("Complete", OnboardingFunctions.CalculateOnboardingStatus(Exec(con, "select selectedsteps from apponboarding"), Exec(con, "select completedsteps from apponboarding")))
            OnboardingFunctions.GetOnboardingCompletedSteps(app, "REQ1", review, demo, internalEmail, newEmp, hr, tasks, c)
            Assert.Equal("Y N Y N Y Y", String.Join(" ", review, demo, internalEmail, newEmp, hr, tasks))

            ' Any other mode updates the choices and keeps the completed flags; demo is then pending.
            Assert.True(OnboardingFunctions.UpdateAppOnboardingTable("EDIT", app, "REQ1", "Hired", "Open", "Open", "Y", "Y", "Y", "Y", "N", "Y",
                "", "", "", "", "", "", "5", c, err))
            ' Demo is now chosen but not done, so it comes next.
            Assert.Equal("NHPDemo.aspx?req=REQ1&applnum=" & app, OnboardingFunctions.GetOnBoardingNextStepURL("NHPNEWEMPEMAIL", app, "REQ1", con))
            ' Five chosen and four done give 80%.
            Assert.Equal("80%", OnboardingFunctions.CalculateOnboardingStatus(Exec(con, "select selectedsteps from apponboarding"), Exec(con, "select completedsteps from apponboarding")))
            ' A requisition with no onboarding row, or a blank applicant, makes the update return
            ' False.
            Assert.False(OnboardingFunctions.UpdateOnboardingStepsCompleted(c, app, "REQ2", "wizdemo"))
            Assert.False(OnboardingFunctions.UpdateOnboardingStepsCompleted(c, "", "REQ1", "wizdemo"))
            ' A step is pending only while its completed flag is exactly N.
            Exec(con, "update apponboarding set wizdemocompleted=NULL")
            ' With the flag NULL, demo no longer counts as pending, so the activity page is
            ' returned.
            Assert.Equal("AppActivity.aspx?seltab=ON-BOARDING&applnum=" & app, OnboardingFunctions.GetOnBoardingNextStepURL("NHPDEMO", app, "REQ1", con))
            OnboardingFunctions.GetOnboardingSelectedSteps(app, "REQ9", review, demo, internalEmail, newEmp, hr, tasks, c)
            ' An unknown requisition sets every output to N, overwriting the values left by the
            ' earlier calls.
            Assert.Equal("N N N N N N", String.Join(" ", review, demo, internalEmail, newEmp, hr, tasks))
        End Using
    End Sub

    ''' <summary>
    ''' The first argument is the chosen-step count and the second is the completed count. Their
    ''' ratio is rounded to a whole percent.
    ''' </summary>
    <Fact>
    Public Sub Status_is_Complete_or_a_rounded_percentage()
        ' Zero chosen and zero done counts as Complete.
        Assert.Equal("Complete", OnboardingFunctions.CalculateOnboardingStatus("0", "0"))
        ' 2 of 3 is 66.7%, shown as 67%.
        Assert.Equal("67%", OnboardingFunctions.CalculateOnboardingStatus("3", "2"))
        ' 1 of 8 is 12.5%, and the midpoint goes to the even integer, 12.
        Assert.Equal("12%", OnboardingFunctions.CalculateOnboardingStatus("8", "1"))
        ' 199 of 200 is 99.5%, which rounds to the even 100 and so reports Complete.
        Assert.Equal("Complete", OnboardingFunctions.CalculateOnboardingStatus("200", "199"))
        Assert.Equal("150%", OnboardingFunctions.CalculateOnboardingStatus("2", "3"))
        Assert.Equal("0%", OnboardingFunctions.CalculateOnboardingStatus("0", "3"))
        ' The counts are parsed without a guard, so non-numeric text throws FormatException to the
        ' caller.
        Assert.Throws(Of FormatException)(Function() OnboardingFunctions.CalculateOnboardingStatus("x", "1"))
    End Sub

    <Fact>
    Public Sub Answers_convert_between_text_and_applicant_codes()
        Dim con = NewDatabase()
        ' ET rows serve ethnic and race answers, CY rows countries, and SC rows states.
        ' Conversions match on the description one way and on the code the other way.
        Exec(con, "insert codetables(code,descr,wtable) values('W','White','ET'),('US','United States','CY'),('TX','Texas','SC')")
        Dim toApp = Function(f As String, a As String) OnboardingFunctions.ConvertOnboardingAnswerToAppValue(f, a, con)
        ' Race converts through the same ET rows as ETHNIC, and the description match ignores
        ' case.
        Assert.Equal("W", toApp("Race", "white"))
        Assert.Equal("US", toApp("COUNTRY", "United States"))
        Assert.Equal("TX", toApp("homestate", "Texas"))
        ' A description with no code-table row is returned unchanged.
        Assert.Equal("Martian", toApp("ETHNIC", "Martian"))
        ' Gender uses a fixed word list that ignores case, and unknown words are kept as given.
        Assert.Equal("F", toApp("GENDER", "female"))
        Assert.Equal("robot", toApp("GENDER", "robot"))
        ' Fixed answers become single letters, e.g. No gives N, Info Withheld gives X and Widowed
        ' gives W.
        Assert.Equal("N", toApp("VIETNAMVET", "No"))
        Assert.Equal("X", toApp("DISVET", "Info Withheld"))
        Assert.Equal("W", toApp("MARITALSTATUS", "Widowed"))
        ' Fields without a conversion pass the answer through, but an empty field name yields an
        ' empty string.
        Assert.Equal("Ann", toApp("FIRSTNAME", "Ann"))
        Assert.Equal("", toApp("", "Ann"))
        Using c = Open(con)
            ' The reverse conversion takes an open connection, where the forward one took a
            ' connection string.
            Dim toAnswer = Function(f As String, a As String) OnboardingFunctions.ConvertAppValueToOnboardingAnswer(f, a, c)
            Assert.Equal("White", toAnswer("ethnic", "W"))
            ' RACE is not converted back: code W is returned as is, although the forward direction
            ' turned white into W.
            Assert.Equal("W", toAnswer("RACE", "W"))
            Assert.Equal("United States", toAnswer("COUNTRY", "US"))
            Assert.Equal("Texas", toAnswer("HOMESTATE", "tx"))
            ' Gender codes map back to words, and an unknown code such as Q is returned unchanged.
            Assert.Equal("Info Withheld", toAnswer("GENDER", "X"))
            Assert.Equal("Q", toAnswer("GENDER", "Q"))
            Assert.Equal("Yes", toAnswer("HISPANIC", "Y"))
            Assert.Equal("Other", toAnswer("MARITALSTATUS", "O"))
        End Using
    End Sub

    <Fact>
    Public Sub Answers_are_cut_to_length_and_SSN_and_dates_checked()
        ' The answer is passed ByRef and cut to the field's length, with the field name matched
        ' regardless of case. 120 characters shrink to 30 for first name, 20 for middle name, 100
        ' for e-mail and 25 for cell phone.
        Dim a = New String("x"c, 120)
        Assert.True(OnboardingFunctions.ValidOnboardingAnswer("firstname", a))
        Assert.Equal(30, a.Length)
        a = New String("x"c, 120)
        OnboardingFunctions.ValidOnboardingAnswer("MIDDLENAME", a)
        Assert.Equal(20, a.Length)
        a = New String("x"c, 120)
        OnboardingFunctions.ValidOnboardingAnswer("EMAIL", a)
        Assert.Equal(100, a.Length)
        a = New String("x"c, 120)
        OnboardingFunctions.ValidOnboardingAnswer("CELLPHONE", a)
        Assert.Equal(25, a.Length)
        ' SSN answers must be three, two and four digits joined by dashes, so one extra digit
        ' fails.
        Assert.False(OnboardingFunctions.ValidOnboardingAnswer("SSN", "123-45-67890"))
        Assert.True(OnboardingFunctions.ValidOnboardingAnswer("SSN", "123-45-6789"))
        Assert.True(OnboardingFunctions.ValidOnboardingAnswer("BIRTHDATE", "12/31/1999"))
        ' A blank birth date passes. An impossible date or a year-first format fails, so dates are
        ' read as month/day/year.
        Assert.True(OnboardingFunctions.ValidOnboardingAnswer("BIRTHDATE", ""))
        Assert.False(OnboardingFunctions.ValidOnboardingAnswer("BIRTHDATE", "02/30/2020"))
        Assert.False(OnboardingFunctions.ValidOnboardingAnswer("BIRTHDATE", "1999-12-31"))
        Assert.True(OnboardingFunctions.ValidateSSN("123-45-6789"))
        ' ValidateSSN rejects the same number without dashes, and any non-digit.
        Assert.False(OnboardingFunctions.ValidateSSN("123456789"))
        Assert.False(OnboardingFunctions.ValidateSSN("12a-45-6789"))
    End Sub

    <Fact>
    Public Sub Question_fields_and_review_forms_are_listed()
        Dim con = NewDatabase()
        Dim q1 = Question(con, "FirstName", "STANDARD")
        ' The duplicate FirstName keeps the first question's seq, so the dictionary has two keys
        ' and FirstName maps to the STANDARD row.
        Question(con, "FirstName", "TEXT")
        Question(con, "ShirtSize", "TEXT")
        Exec(con, "insert apponboardingviewforms(applnum,filename,approved) values(7,'A.PDF','Y'),(7,'B.PDF','N')")
        Using c = Open(con)
            Dim fields As New Dictionary(Of String, Integer)
            Assert.True(OnboardingFunctions.LoadOnboardingFieldnames("hr1", fields, c))
            Assert.Equal(2, fields.Count)
            Assert.Equal(q1, fields("FirstName"))
            Dim files As New Dictionary(Of String, Integer)
            ' An applicant with no review forms makes the load return False.
            Assert.False(OnboardingFunctions.LoadOnboardingReviewFilenames(files, "8", c, ""))
            Assert.True(OnboardingFunctions.LoadOnboardingReviewFilenames(files, "7", c, ""))
            Assert.Equal({"A.PDF", "B.PDF"}, files.Keys.OrderBy(Function(k) k))
            files.Clear()
            ' The trailing True limits the list to forms not yet approved, and the Clear above
            ' keeps the earlier keys out of the check.
            Assert.True(OnboardingFunctions.LoadOnboardingReviewFilenames(files, "7", c, "", True))
            Assert.Equal({"B.PDF"}, files.Keys)
        End Using
        ' IsAutomaticField ignores case. Company name and signature date count as automatic, first
        ' name doesn't.
        Assert.True(OnboardingFunctions.IsAutomaticField("companyname"))
        Assert.True(OnboardingFunctions.IsAutomaticField("SignatureDate"))
        Assert.False(OnboardingFunctions.IsAutomaticField("FirstName"))
    End Sub

    <Fact>
    Public Sub History_names_the_applicant_and_marks_online_entries()
        Dim con = NewDatabase()
        ' The trailing space in the first name is trimmed when the entry names the applicant.
        Dim app = Applicant(con, "Ann ", "Smith")
        ' An entry by "online" gets " by" plus the applicant's first and last name and a period
        ' appended, with source S. Both entries get status code ONBOARDING.
        Assert.True(OnboardingFunctions.UpdateAppHistory("online", "Form W4.PDF was created", app, con))
        ' Another user, here for an applicant number with no row, still gets True, with only a
        ' closing period and a blank source.
        Assert.True(OnboardingFunctions.UpdateAppHistory("hr1", "Note", app + 1, con))
        Dim entry = "select prettyhistory + '|' + histsource + '|' + statuscode from apphistory where changedby=@p0"
        Assert.Equal("Form W4.PDF was created by Ann Smith.|S|ONBOARDING", Exec(con, entry, "online"))
        Assert.Equal("Note.| |ONBOARDING", Exec(con, entry, "hr1"))
    End Sub
End Class
