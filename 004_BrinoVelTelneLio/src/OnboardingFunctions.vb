' Database and PDF helpers for an applicant onboarding workflow. They read and write the
' onboarding forms, questions and answers tables, and track which wizard steps are selected and
' completed for each applicant and requisition. They also build filled-in and signed PDF copies of
' forms with the PdfManager library. Form creation runs from CreateOnboardingForm through
' PopulateOnboardingForm, which takes each question's answer either from OnboardingAnswers or, for
' STANDARD questions, straight from an applicant column, and then on to AddFormToAppFormsTable and
' UpdateAppHistory. Methods that take an SqlConnection expect it open and leave it open, while
' those that take a connection string open and close their own. Many steps read with a data reader
' and then run another command on the same connection, so each reader is closed before the next
' command starts.
Imports System.Data.SqlClient
Imports TSHAK.Components
Imports Persits.PDF
Imports System.Web

''' <summary>
''' Holds only Shared methods and declares no fields, so nothing is kept between calls and every
''' value comes from the arguments or the database.
''' </summary>
Public Class OnboardingFunctions
    ''' <summary>
    ''' Looks up the seq of the onboarding form stored under a filename, binding the name after
    ''' passing it through TU. Returns 0 when no row matches. When several rows share a filename,
    ''' only the first row read is used.
    ''' </summary>
    Public Shared Function FindOnboardingFormSeq(ByVal pFileName As String, ByRef pCon As SqlConnection) As Integer
        Dim IsValid As Boolean = False
        Dim FormSeq As Integer = 0
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "select seq from onboardingforms where filename= @filename"
            .Parameters.AddWithValue("@filename", TU(pFileName))
        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            FormSeq = FN(rdr, "seq")
        End If
        rdr.Close()
        Return FormSeq
    End Function
    ''' <summary>
    ''' Returns a form's instructions and prefers the forminstructions column. When only the older
    ''' instructions column holds text, that text is returned and also saved into forminstructions
    ''' under the user id SYSTEM. Example: instructions 'Sign page 2' with forminstructions empty
    ''' returns 'Sign page 2' and leaves the row with forminstructions 'Sign page 2' and
    ''' instructions blank, so later calls find the new column filled and skip the copy.
    ''' </summary>
    Public Shared Function FindOnboardingFormInstructions(ByVal pFormSeq As String, ByRef pCon As SqlConnection) As String
        Dim FormInstructions As String = ""
        Dim OldInstructions As String = ""
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "select instructions, forminstructions from onboardingforms where seq= @seq"
            .Parameters.AddWithValue("@seq", pFormSeq)
        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            OldInstructions = FN(rdr, "Instructions")
            FormInstructions = FN(rdr, "FormInstructions")
        End If
        ' The reader must be closed before the update runs, because the update reuses pCon and a
        ' connection without multiple active result sets cannot run a second command while a
        ' reader is open on it.
        rdr.Close()
        If OldInstructions.Length > 0 And FormInstructions.Length = 0 Then
            FormInstructions = OldInstructions
            ' The Boolean result is not checked, so if this update fails the copy is simply
            ' attempted again on the next call.
            UpdateOnboardingFormsInstructions(pFormSeq, "SYSTEM", FormInstructions, pCon)
        End If
        Return FormInstructions
    End Function
    ''' <summary>
    ''' Returns an applicant's answer to one onboarding question, opening and closing its own
    ''' connection from pConnectionString. STANDARD questions are answered from a column of the
    ''' applicant table, and every other type reads the OnboardingAnswers row keyed by applnum and
    ''' qseq. Passing the question type saves the extra lookup in onboardingquestions that an empty
    ''' pQuestionType triggers. No matching row gives an empty string.
    ''' </summary>
    Public Shared Function FindOnboardingAnswer(ByVal pSeq As String, ByVal pApplnum As String, ByVal pConnectionString As String, Optional ByVal pQuestionType As String = "") As String
        Dim answer As String = ""
        Dim AppVal As String = ""
        Dim con As New SqlConnection(pConnectionString)
        con.Open()
        Dim cmd As New SqlCommand
        If pQuestionType = "" Then
            pQuestionType = FindOnboardingQuestionType(pSeq, con)
        End If
        If TU(pQuestionType) = "STANDARD" Then
            ' The standard branch closes the connection itself before returning, because the close
            ' at the end of the method is never reached on this path.
            answer = FindOnboardingAnswerStandard(pSeq, pApplnum, con)
            con.Close()
            Return answer
        End If
        With cmd
            .Connection = con
            .CommandType = CommandType.Text
            .CommandText = "select answer from OnboardingAnswers where applnum=@applnum and qseq = @qseq"
            .Parameters.AddWithValue("@applnum", pApplnum)
            .Parameters.AddWithValue("@qseq", pSeq)
        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            answer = FN(rdr, "answer")
        Else
            answer = ""
        End If
        rdr.Close()
        con.Close()

        Return answer
    End Function
    ''' <summary>
    ''' Reads questiontype for a question seq and returns an empty string when the seq has no row.
    ''' </summary>
    Public Shared Function FindOnboardingQuestionType(ByVal pSeq As String, ByRef pCon As SqlConnection) As String
        Dim type As String = ""
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "select questiontype from onboardingquestions where seq = @seq"
            .Parameters.AddWithValue("@seq", pSeq)
        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            type = FN(rdr, "questiontype")
        End If
        rdr.Close()
        Return type
    End Function
    ''' <summary>
    ''' Answers a STANDARD question by reading the applicant column named in the question's
    ''' fieldname and turning the stored code into display text with
    ''' ConvertAppValueToOnboardingAnswer. The same fieldname is used to fetch the value back from
    ''' the reader.
    ''' </summary>
    Public Shared Function FindOnboardingAnswerStandard(ByVal pSeq As String, ByVal pApplnum As String, ByRef pCon As SqlConnection) As String
        Dim AppValue As String = ""
        Dim fieldname As String = ""
        fieldname = FindOnboardingFieldName(pSeq, pCon)
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            ' A column name cannot be passed as a parameter, so it is spliced into the SQL in
            ' brackets with every ] doubled. A name such as a]b becomes [a]]b], which keeps the
            ' whole name inside one quoted identifier.
            .CommandText = "select [" & fieldname.Replace("]", "]]") & "] from applicant where applnum = @applnum"
            .Parameters.AddWithValue("@applnum", pApplnum)
        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            AppValue = FN(rdr, fieldname)
        End If
        rdr.Close()
        ' Translation runs even when no applicant row was found, in which case AppValue is still
        ' empty.
        Return ConvertAppValueToOnboardingAnswer(fieldname, AppValue, pCon)
    End Function
    ''' <summary>
    ''' Reads the fieldname of a question seq and returns an empty string when the seq is not found.
    ''' This name is both the applicant column used for STANDARD answers and the dictionary key that
    ''' PopulateOnboardingForm matches against PDF field names.
    ''' </summary>
    Public Shared Function FindOnboardingFieldName(ByVal pSeq As String, ByRef pCon As SqlConnection) As String
        Dim fieldname As String = ""
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "Select fieldname from onboardingquestions where seq = @seq"
            .Parameters.AddWithValue("@seq", pSeq)
        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            fieldname = FN(rdr, "fieldname")
        End If
        rdr.Close()
        Return fieldname
    End Function
    ''' <summary>
    ''' Returns the stored PDF bytes of an onboarding form, or Nothing when the seq has no row.
    ''' </summary>
    Public Shared Function FindOnboardingFormBySeq(ByVal pSeq As String, ByRef pCon As SqlConnection) As Byte()
        Dim returnvalue As Byte() = Nothing
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "Select form from onboardingforms where seq = @seq"
            .Parameters.AddWithValue("@seq", pSeq)
        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            ' GetBytes with a Nothing buffer returns the column's total length, so the first call
            ' sizes the array and the second copies the whole value in one read. A 5,000-byte form
            ' gives ReDim returnvalue(4999), which is an array of 5,000 elements, and a
            ' zero-length value gives an empty array.
            ReDim returnvalue(rdr.GetBytes(0, 0, Nothing, 0, Integer.MaxValue) - 1)
            rdr.GetBytes(0, 0, returnvalue, 0, returnvalue.Length)
        End If
        rdr.Close()
        Return returnvalue
    End Function

    ''' <summary>
    ''' Returns the filename stored for a form seq, or an empty string when absent.
    ''' </summary>
    Public Shared Function FindOnboardingFilenameBySeq(ByVal pSeq As String, ByRef pCon As SqlConnection) As String
        Dim returnvalue As String = ""
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "Select filename from onboardingforms where seq = @seq"
            .Parameters.AddWithValue("@seq", pSeq)
        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            returnvalue = FN(rdr, "filename")
        End If
        rdr.Close()
        Return returnvalue
    End Function
    ''' <summary>
    ''' Reads the disclosure text from setupselfservice with no filter, so only the first row the
    ''' server returns is used. Returns an empty string when the table has no rows.
    ''' </summary>
    Public Shared Function FindOnboardingDisclosure(ByRef pCon As SqlConnection) As String
        Dim returnvalue As String = ""
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "select onboardingdisclosure from setupselfservice "
        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            returnvalue = FN(rdr, "onboardingdisclosure")
        End If
        rdr.Close()
        Return returnvalue
    End Function
    ''' <summary>
    ''' Uses the same two-pass GetBytes read, keyed by filename. The IS NOT NULL filter means a row
    ''' whose form was never stored yields Nothing instead of reaching the length call with a null
    ''' column.
    ''' </summary>
    Public Shared Function FindOnboardingFormByFilename(ByVal pFilename As String, ByRef pCon As SqlConnection) As Byte()
        Dim returnvalue As Byte() = Nothing
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "Select form from onboardingforms where filename = @filename and form IS NOT NULL "
            .Parameters.AddWithValue("@filename", pFilename)
        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            ReDim returnvalue(rdr.GetBytes(0, 0, Nothing, 0, Integer.MaxValue) - 1)
            rdr.GetBytes(0, 0, returnvalue, 0, returnvalue.Length)
        End If
        rdr.Close()
        Return returnvalue
    End Function
    ''' <summary>
    ''' Reads one applicant's own copy of a form from apponboardingviewforms. Rows whose bytes were
    ''' cleared by RemoveFormFromViewFormsTable are filtered out, so the caller gets Nothing for
    ''' them even though the row and its approved flag remain.
    ''' </summary>
    Public Shared Function FindAppOnboardingViewForm(ByVal pApplnum As String, ByVal pFilename As String, ByRef pCon As SqlConnection) As Byte()
        Dim returnvalue As Byte() = Nothing
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "Select form from apponboardingviewforms where Applnum = @applnum and filename = @filename and form IS NOT NULL "
            .Parameters.AddWithValue("@filename", pFilename)
            .Parameters.AddWithValue("@applnum", pApplnum)

        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            ReDim returnvalue(rdr.GetBytes(0, 0, Nothing, 0, Integer.MaxValue) - 1)
            rdr.GetBytes(0, 0, returnvalue, 0, returnvalue.Length)
        End If
        rdr.Close()
        Return returnvalue
    End Function
    ''' <summary>
    ''' Reads the same view copy keyed by the row seq that AddFormToViewFormsTable hands back, also
    ''' skipping rows whose form is NULL.
    ''' </summary>
    Public Shared Function FindAppOnboardingViewFormBySeq(ByVal pSeq As Integer, ByRef pCon As SqlConnection) As Byte()
        Dim returnvalue As Byte() = Nothing
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "Select form from apponboardingviewforms where seq = @seq and form IS NOT NULL "
            .Parameters.AddWithValue("@seq", pSeq)
        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            ReDim returnvalue(rdr.GetBytes(0, 0, Nothing, 0, Integer.MaxValue) - 1)
            rdr.GetBytes(0, 0, returnvalue, 0, returnvalue.Length)
        End If
        rdr.Close()
        Return returnvalue
    End Function
    ''' <summary>
    ''' Returns True when at least one answer row exists for the applicant and question. Note that
    ''' the question comes first and the applicant second. UpdateOnboardingAnswersTable uses the
    ''' result to choose between update and insert.
    ''' </summary>
    Public Shared Function OnboardingQuestionExists(ByVal WhichQ As String, ByVal WhichApplnum As String, ByRef con As SqlConnection) As Boolean
        Dim ret As Boolean = True
        Dim cmd As New SqlCommand("select seq from onboardinganswers where applnum=@applnum and qseq=@qseq", con)
        cmd.Parameters.AddWithValue("@applnum", WhichApplnum)
        cmd.Parameters.AddWithValue("@qseq", WhichQ)
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            ret = True
        Else
            ret = False
        End If
        rdr.Close()
        Return ret
    End Function
    ''' <summary>
    ''' Saves an answer as an upsert: it updates the existing applnum and qseq row or inserts a new
    ''' one, stamping the user and the moment of the change. There is no Try, so database errors
    ''' reach the caller; when no error occurs it returns True.
    ''' </summary>
    Public Shared Function UpdateOnboardingAnswersTable(ByVal pSeq As String, ByVal pApplnum As String, ByVal pAnswer As String, ByRef pUserid As String, ByRef pCon As SqlConnection)
        Dim cmd As SqlCommand
        If OnboardingQuestionExists(pSeq, pApplnum, pCon) Then
            cmd = New SqlCommand("update onboardinganswers Set answer=@answer, changedby=@changedby,changedate=@changedate,changetime=@changetime where applnum=@applnum And qseq=@qseq")
            cmd.Parameters.AddWithValue("@answer", pAnswer)
            cmd.Parameters.AddWithValue("@changedby", pUserid)
            ' The date is stored as MM/dd/yyyy text and the time uses the current culture's long
            ' time pattern "T", for example 3:05:09 PM under en-US.
            cmd.Parameters.AddWithValue("@changedate", Today.ToString("MM/dd/yyyy"))
            cmd.Parameters.AddWithValue("@changetime", TimeOfDay.ToString("T"))
            cmd.Parameters.AddWithValue("@applnum", pApplnum)
            cmd.Parameters.AddWithValue("@qseq", pSeq)
            cmd.Connection = pCon
            cmd.ExecuteNonQuery()
        Else
            cmd = New SqlCommand("insert onboardinganswers(applnum, qseq, answer, changedby, changedate, changetime) values(@applnum, @qseq, @answer, @changedby, @changedate, @changetime)")
            cmd.Parameters.AddWithValue("@answer", pAnswer)
            cmd.Parameters.AddWithValue("@changedby", pUserid)
            cmd.Parameters.AddWithValue("@changedate", Today.ToString("MM/dd/yyyy"))
            cmd.Parameters.AddWithValue("@changetime", TimeOfDay.ToString("T"))
            cmd.Parameters.AddWithValue("@applnum", pApplnum)
            cmd.Parameters.AddWithValue("@qseq", pSeq)
            cmd.Connection = pCon
            cmd.ExecuteNonQuery()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Writes new form instructions and blanks the older instructions column in the same statement.
    ''' This is what stops FindOnboardingFormInstructions from copying the old text again. Errors
    ''' are caught, described through pErrorMessage, and reported as False.
    ''' </summary>
    Public Shared Function UpdateOnboardingFormsInstructions(ByVal pSeq As String, ByVal pUserid As String, ByVal pFormInstructions As String, ByRef pCon As SqlConnection, Optional ByRef pErrorMessage As String = "") As Boolean
        Try
            Dim cmd As SqlCommand
            cmd = New SqlCommand("update onboardingforms set forminstructions=@forminstructions, instructions='', changedby=@changedby,changedate=@changedate where seq=@seq")
            cmd.Parameters.AddWithValue("@forminstructions", pFormInstructions)
            cmd.Parameters.AddWithValue("@changedby", pUserid)
            cmd.Parameters.AddWithValue("@changedate", Today.ToString("MM/dd/yyyy"))
            cmd.Parameters.AddWithValue("@seq", pSeq)
            cmd.Connection = pCon
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            pErrorMessage = FixEx(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' The update has no WHERE clause, so every setupselfservice row gets the same disclosure,
    ''' which matches the unfiltered read in FindOnboardingDisclosure. Errors come back as False
    ''' together with a message.
    ''' </summary>
    Public Shared Function UpdateOnboardingDisclosure(ByVal pDisclosure As String, ByRef pCon As SqlConnection, Optional ByRef pErrorMessage As String = "") As Boolean
        Try
            Dim cmd As SqlCommand
            cmd = New SqlCommand("update setupselfservice set onboardingdisclosure=@onboardingdisclosure")
            cmd.Parameters.AddWithValue("@onboardingdisclosure", pDisclosure)
            cmd.Connection = pCon
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            pErrorMessage = FixEx(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Stores a new or replacement form by filename: any row with the same filename is deleted
    ''' first and a fresh row is inserted. The new row therefore gets whatever seq the table
    ''' assigns, not the deleted row's seq. On failure, pErrorMessage receives the raw exception
    ''' message and the result is False.
    ''' </summary>
    Public Shared Function InsertOnboardingFormsTable(ByVal pTitle As String, ByVal pFilename As String, ByVal pUserid As String, ByVal pFormInstructions As String, ByRef pForm As Byte(), ByRef pCon As SqlConnection, Optional ByRef pErrorMessage As String = "") As Boolean
        Try
            Dim cmd As SqlCommand
            cmd = New SqlCommand("delete from onboardingforms where filename = @filename", pCon)
            cmd.Parameters.AddWithValue("@filename", pFilename)
            cmd.ExecuteNonQuery()
            cmd = New SqlCommand("insert onboardingforms(title, filename, forminstructions, form,changedby,changedate) values(@title,@filename,@forminstructions,@form,@changedby,@changedate)", pCon)
            cmd.Parameters.AddWithValue("@title", pTitle)
            cmd.Parameters.AddWithValue("@filename", pFilename)
            cmd.Parameters.AddWithValue("@forminstructions", pFormInstructions)
            cmd.Parameters.AddWithValue("@form", pForm)
            cmd.Parameters.AddWithValue("@changedby", pUserid)
            cmd.Parameters.AddWithValue("@changedate", Today.ToString("MM/dd/yyyy"))
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            pErrorMessage = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Creates or updates the AppOnboarding row for one applicant and requisition, which records
    ''' which wizard steps are selected. Mode ADD inserts the row with each of the six completed
    ''' flags set to N. Any other mode updates the selections and selectedsteps but leaves the
    ''' completed flags and completedsteps alone, so progress survives a change of selection.
    ''' pAppReqStatus is stored in the appjobstatus column.
    ''' </summary>
    Public Shared Function UpdateAppOnboardingTable(ByVal pMode As String, ByVal pApplnum As String, ByVal pReqCode As String, ByVal pAppReqStatus As String, ByVal pOverallStatus As String, ByVal pReqStatus As String, ByVal pWizReview As String, ByVal pWizAppTasks As String, ByVal pWizdemo As String, ByVal pWizInternalEmail As String, ByVal pWizNewEmpEmail As String, ByVal pWizHr As String,
                                                    ByVal pWizReviewCompleted As String, ByVal pWizAppTasksCompleted As String, ByVal pWizDemoCompleted As String, ByVal pWizInternalEmailCompleted As String, ByVal pWizNewEmpEmailCompleted As String, ByVal pWizHrCompleted As String, ByVal pSelectedSteps As String, ByVal pCon As SqlConnection, ByRef pErrorMessage As String)
        Try
            Dim cmd As SqlCommand
            If pMode = "ADD" Then
                cmd = New SqlCommand("insert AppOnboarding(applnum, reqcode, appjobstatus,appoverallstatus,reqstatus,wizreview,wizdemo,wizapptasks, wizinternalemail, wiznewempemail, wizhr,wizreviewcompleted,wizdemocompleted,wizapptaskscompleted, wizinternalemailcompleted, wiznewempemailcompleted, wizhrcompleted, selectedsteps)values(@applnum,  @reqcode, @appjobstatus,@appoverallstatus,@reqstatus,@wizreview, @wizdemo,@wizapptasks, @wizinternalemail, @wiznewempemail, @wizhr,@wizreviewcompleted,@wizdemocompleted,@wizapptaskscompleted, @wizinternalemailcompleted, @wiznewempemailcompleted, @wizhrcompleted,@selectedsteps)")
                cmd.Parameters.AddWithValue("@applnum", pApplnum)
                cmd.Parameters.AddWithValue("@reqcode", pReqCode)
                cmd.Parameters.AddWithValue("@appjobstatus", pAppReqStatus)

                cmd.Parameters.AddWithValue("@appoverallstatus", pOverallStatus)
                cmd.Parameters.AddWithValue("@reqstatus", pReqStatus)
                cmd.Parameters.AddWithValue("@wizreview", pWizReview)
                cmd.Parameters.AddWithValue("@wizapptasks", pWizAppTasks)
                cmd.Parameters.AddWithValue("@wiznewempemail", pWizNewEmpEmail)
                cmd.Parameters.AddWithValue("@wizinternalemail", pWizInternalEmail)
                cmd.Parameters.AddWithValue("@wizhr", pWizHr)
                cmd.Parameters.AddWithValue("@wizdemo", pWizdemo)
                cmd.Parameters.AddWithValue("@wizreviewcompleted", "N")
                cmd.Parameters.AddWithValue("@wizapptaskscompleted", "N")
                cmd.Parameters.AddWithValue("@wiznewempemailcompleted", "N")
                cmd.Parameters.AddWithValue("@wizinternalemailcompleted", "N")
                cmd.Parameters.AddWithValue("@wizhrcompleted", "N")
                cmd.Parameters.AddWithValue("@wizdemocompleted", "N")
                cmd.Parameters.AddWithValue("@selectedsteps", pSelectedSteps)
            Else
                cmd = New SqlCommand("update AppOnboarding set appjobstatus=@appjobstatus,appoverallstatus=@appoverallstatus,reqstatus=@reqstatus,wizreview=@wizreview,wizapptasks=@wizapptasks, wizdemo=@wizdemo,wizinternalemail=@wizinternalemail, wiznewempemail=@wiznewempemail, wizhr=@wizhr,selectedsteps=@selectedsteps where Applnum=@Applnum And reqcode = @ReqCode")
                cmd.Parameters.AddWithValue("@applnum", pApplnum)
                cmd.Parameters.AddWithValue("@reqcode", pReqCode)
                cmd.Parameters.AddWithValue("@appjobstatus", pAppReqStatus)
                cmd.Parameters.AddWithValue("@appoverallstatus", pOverallStatus)
                cmd.Parameters.AddWithValue("@reqstatus", pReqStatus)
                cmd.Parameters.AddWithValue("@wizreview", pWizReview)
                cmd.Parameters.AddWithValue("@wizapptasks", pWizAppTasks)
                cmd.Parameters.AddWithValue("@wiznewempemail", pWizNewEmpEmail)
                cmd.Parameters.AddWithValue("@wizinternalemail", pWizInternalEmail)
                cmd.Parameters.AddWithValue("@wizhr", pWizHr)
                cmd.Parameters.AddWithValue("@wizdemo", pWizdemo)
                cmd.Parameters.AddWithValue("@selectedsteps", pSelectedSteps)
            End If
            cmd.Connection = pCon
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            pErrorMessage = FixEx(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Marks one wizard step done and raises the completedsteps counter. pStepName is a column
    ''' prefix: for wizdemo it reads [wizdemo] and [wizdemocompleted] and later sets
    ''' [wizdemocompleted] to Y. An empty applnum or reqcode returns False before any query runs.
    ''' </summary>
    Public Shared Function UpdateOnboardingStepsCompleted(ByRef pCon As SqlConnection, ByVal pApplnum As String, ByVal pReqCode As String, ByVal pStepName As String) As Boolean
        Dim SelectedValue As String = ""
        Dim CompletedValue As String = ""
        Dim CompletedStepsValue As Integer = 0
        If pApplnum = "" Or pReqCode = "" Then Return False
        ' Column names cannot be parameters, so ] is doubled and the name is bracketed. The word
        ' completed is appended inside the brackets to address the step's matching flag column.
        Dim StepColumn As String = pStepName.Replace("]", "]]")
        Dim cmd As New SqlCommand("select [" & StepColumn & "] as selected, completedsteps, [" & StepColumn & "completed] as completed from AppOnboarding where applnum=@applnum And reqcode = @reqcode")
        cmd.Parameters.AddWithValue("@applnum", pApplnum)
        cmd.Parameters.AddWithValue("@reqcode", pReqCode)
        cmd.Connection = pCon
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            SelectedValue = TU(FN(rdr, "selected"))
            CompletedValue = TU(FN(rdr, "completed"))
            CompletedStepsValue = Convert.ToInt32(FN(rdr, "completedsteps"))
        End If
        rdr.Close()
        ' A step already read back as Y returns True without writing, so repeating a step never
        ' counts it twice. Example: completedsteps 2 with wizdemocompleted N becomes 3 with Y, and
        ' a second call then sees Y and leaves the counter at 3.
        If CompletedValue = "Y" Then Return True
        CompletedStepsValue = CompletedStepsValue + 1
        Dim updCmd As New SqlCommand("update AppOnboarding set [" & StepColumn & "completed]='Y',  completedsteps=@completedsteps where applnum=@applnum And reqcode = @reqcode")
        updCmd.Parameters.AddWithValue("@applnum", pApplnum)
        updCmd.Parameters.AddWithValue("@reqcode", pReqCode)
        updCmd.Parameters.AddWithValue("@completedsteps", CompletedStepsValue)
        updCmd.Connection = pCon
        ' When no AppOnboarding row exists, the counter starts from 0 but the update matches
        ' nothing, and that zero row count becomes False.
        If updCmd.ExecuteNonQuery = 0 Then
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Fills the six ByRef selection flags from the wizard columns and sets each to N first, so a
    ''' missing row reads as nothing selected. The values pass through TU before being handed back,
    ''' and GetOnBoardingNextStepURL compares them with the literal Y.
    ''' </summary>
    Public Shared Sub GetOnboardingSelectedSteps(ByVal pApplnum As String, ByVal pReqCode As String, ByRef pNHPReview As String, ByRef pNHPDemo As String, ByRef pNHPInternalEmail As String, ByRef pNHPNewEmpEmail As String, ByRef pNHPHR As String, ByRef pNHPAppTasks As String, ByRef pCon As SqlConnection)
        Dim SelectedValue As String = ""
        Dim CompletedValue As String = ""
        Dim CompletedStepsValue As Integer = 0
        pNHPReview = "N"
        pNHPDemo = "N"
        pNHPInternalEmail = "N"
        pNHPNewEmpEmail = "N"
        pNHPHR = "N"
        pNHPAppTasks = "N"
        Dim cmd As New SqlCommand("select wizreview, wizdemo, wiznewempemail, wizinternalemail, wizapptasks, wizhr from AppOnboarding where applnum=@applnum And reqcode = @reqcode")
        cmd.Parameters.AddWithValue("@applnum", pApplnum)
        cmd.Parameters.AddWithValue("@reqcode", pReqCode)
        cmd.Connection = pCon
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            pNHPReview = TU(FN(rdr, "wizreview"))
            pNHPDemo = TU(FN(rdr, "wizdemo"))
            pNHPInternalEmail = TU(FN(rdr, "wizinternalemail"))
            pNHPNewEmpEmail = TU(FN(rdr, "wiznewempemail"))
            pNHPHR = TU(FN(rdr, "wizhr"))
            pNHPAppTasks = TU(FN(rdr, "wizapptasks"))
        End If
        rdr.Close()
    End Sub
    ''' <summary>
    ''' Does the same for the completed flags, starting each at N. Any database error is swallowed,
    ''' so flags not yet read keep their N default.
    ''' </summary>
    Public Shared Sub GetOnboardingCompletedSteps(ByVal pApplnum As String, ByVal pReqCode As String, ByRef pNHPReviewcompleted As String, ByRef pNHPDemocompleted As String, ByRef pNHPInternalEmailcompleted As String, ByRef pNHPNewEmpEmailcompleted As String, ByRef pNHPHRcompleted As String, ByRef pNHPAppTaskscompleted As String, ByRef pCon As SqlConnection)
        Dim CompletedValue As String = ""
        Dim CompletedStepsValue As Integer = 0
        pNHPReviewcompleted = "N"
        pNHPDemocompleted = "N"
        pNHPInternalEmailcompleted = "N"
        pNHPNewEmpEmailcompleted = "N"
        pNHPHRcompleted = "N"
        pNHPAppTaskscompleted = "N"
        Dim cmd As New SqlCommand("select wizreviewcompleted, wizdemocompleted, wiznewempemailcompleted, wizinternalemailcompleted, wizapptaskscompleted, wizhrcompleted from AppOnboarding where applnum=@applnum And reqcode = @reqcode")
        cmd.Parameters.AddWithValue("@applnum", pApplnum)
        cmd.Parameters.AddWithValue("@reqcode", pReqCode)
        cmd.Connection = pCon
        Try
            Dim rdr As SqlDataReader = cmd.ExecuteReader
            If rdr.HasRows Then
                rdr.Read()
                pNHPReviewcompleted = TU(FN(rdr, "wizreviewcompleted"))
                pNHPDemocompleted = TU(FN(rdr, "wizdemocompleted"))
                pNHPInternalEmailcompleted = TU(FN(rdr, "wizinternalemailcompleted"))
                pNHPNewEmpEmailcompleted = TU(FN(rdr, "wiznewempemailcompleted"))
                pNHPHRcompleted = TU(FN(rdr, "wizhrcompleted"))
                pNHPAppTaskscompleted = TU(FN(rdr, "wizapptaskscompleted"))
            End If
            rdr.Close()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Turns the selected and completed step counts into a status label. The division is floating
    ''' point and the result is rounded into an Integer, so 3 of 4 gives 75%, 2 of 3 gives 67%, and
    ''' 4 of 4 gives Complete. Zero selected with zero completed also counts as Complete.
    ''' Non-numeric inputs are converted before the Try, so those errors reach the caller.
    ''' </summary>
    Public Shared Function CalculateOnboardingStatus(ByVal pSelectedSteps As String, ByVal pCompletedSteps As String) As String
        Dim returnPercent As Integer = 0
        Dim SelectedStepsValue As Integer = Convert.ToInt32(pSelectedSteps)
        Dim CompletedStepsValue As Integer = Convert.ToInt32(pCompletedSteps)
        Try
            If CompletedStepsValue = 0 And SelectedStepsValue = 0 Then
                returnPercent = 100
            Else
                ' Zero selected with some steps completed divides into infinity, and converting
                ' infinity to Integer throws, which the Catch turns into 0%. More completed than
                ' selected, such as 5 of 4, gives 125%.
                returnPercent = CompletedStepsValue / SelectedStepsValue * 100
            End If
            If returnPercent = 100 Then
                Return "Complete"
            Else
                Return returnPercent.ToString & "%"
            End If
        Catch ex As Exception
            Return "0%"
        End Try
    End Function
    ''' <summary>
    ''' Overload for callers that hold only a connection string: it opens a connection, delegates to
    ''' the SqlConnection overload, and then closes it. No hire date is passed, so a NHPReview URL
    ''' built this way carries an empty hiredate value.
    ''' </summary>
    Public Shared Function GetOnBoardingNextStepURL(ByVal pThisStep As String, ByVal pApplnum As String, ByVal pReqCode As String, ByVal pConnectionString As String) As String
        Dim con As New SqlConnection(pConnectionString)
        con.Open()
        GetOnBoardingNextStepURL = GetOnBoardingNextStepURL(pThisStep, pApplnum, pReqCode, con)
        con.Close()
    End Function
    ''' <summary>
    ''' Works out the page that follows pThisStep in the wizard. The steps run in a fixed order:
    ''' review, applicant tasks, internal email, new employee email, demo, HR. Each Case checks only
    ''' the steps after the current one and returns the first that is selected Y and still completed
    ''' N. When none qualifies, the method returns the applicant's activity page on the ON-BOARDING
    ''' tab.
    ''' </summary>
    Public Shared Function GetOnBoardingNextStepURL(pThisStep As String, pApplnum As String, pReqCode As String, pCon As SqlConnection, Optional pHireDate As String = "")
        Dim pNHPReview As String = ""
        Dim pNHPDemo As String = ""
        Dim pNHPInternalEmail As String = ""
        Dim pNHPNewEmpEmail As String = ""
        Dim pNHPHR As String = ""
        Dim pNHPAppTasks As String = ""

        Dim pNHPReviewcompleted As String = ""
        Dim pNHPDemocompleted As String = ""
        Dim pNHPInternalEmailcompleted As String = ""
        Dim pNHPNewEmpEmailcompleted As String = ""
        Dim pNHPHRcompleted As String = ""
        Dim pNHPAppTaskscompleted As String = ""


        ' Both flag sets are read on pCon before the Select. With no AppOnboarding row every flag
        ' is N, so no step qualifies and the activity page is returned.
        GetOnboardingSelectedSteps(pApplnum, pReqCode, pNHPReview, pNHPDemo, pNHPInternalEmail, pNHPNewEmpEmail, pNHPHR, pNHPAppTasks, pCon)
        GetOnboardingCompletedSteps(pApplnum, pReqCode, pNHPReviewcompleted, pNHPDemocompleted, pNHPInternalEmailcompleted, pNHPNewEmpEmailcompleted, pNHPHRcompleted, pNHPAppTaskscompleted, pCon)
        Select Case TU(pThisStep)
            Case "NHPADDEDITONBOARDING"
                ' Example: coming from NHPADDEDITONBOARDING with review selected Y and completed N
                ' gives NHPReview.aspx with hiredate, req and applnum. If review was completed,
                ' the applicant tasks test is tried next. A completed flag that is empty instead
                ' of N fails its test, so that step is passed over as if it were done. Only this
                ' URL carries pHireDate.
                If pNHPReview = "Y" And pNHPReviewcompleted = "N" Then Return "NHPReview.aspx?hiredate=" & pHireDate & "&req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPAppTasks = "Y" And pNHPAppTaskscompleted = "N" Then Return "NHPApplicantTasks.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPInternalEmail = "Y" And pNHPInternalEmailcompleted = "N" Then Return "NHPInternalEmailEdit.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPNewEmpEmail = "Y" And pNHPNewEmpEmailcompleted = "N" Then Return "NHPNewEmpEmailEdit.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPDemo = "Y" And pNHPDemocompleted = "N" Then Return "NHPDemo.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPHR = "Y" And pNHPHRcompleted = "N" Then Return "NHPHR.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                Return "AppActivity.aspx?seltab=ON-BOARDING&applnum=" & pApplnum
            ' From review onward the chain starts at applicant tasks. Each later Case drops one
            ' more leading step, so only steps after the current one can be returned.
            Case "NHPREVIEW"
                If pNHPAppTasks = "Y" And pNHPAppTaskscompleted = "N" Then Return "NHPApplicantTasks.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPInternalEmail = "Y" And pNHPInternalEmailcompleted = "N" Then Return "NHPInternalEmailEdit.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPNewEmpEmail = "Y" And pNHPNewEmpEmailcompleted = "N" Then Return "NHPNewEmpEmailEdit.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPDemo = "Y" And pNHPDemocompleted = "N" Then Return "NHPDemo.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPHR = "Y" And pNHPHRcompleted = "N" Then Return "NHPHR.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                Return "AppActivity.aspx?seltab=ON-BOARDING&applnum=" & pApplnum
            Case "NHPAPPTASKS"
                If pNHPInternalEmail = "Y" And pNHPInternalEmailcompleted = "N" Then Return "NHPInternalEmailEdit.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPNewEmpEmail = "Y" And pNHPNewEmpEmailcompleted = "N" Then Return "NHPNewEmpEmailEdit.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPDemo = "Y" And pNHPDemocompleted = "N" Then Return "NHPDemo.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPHR = "Y" And pNHPHRcompleted = "N" Then Return "NHPHR.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                Return "AppActivity.aspx?seltab=ON-BOARDING&applnum=" & pApplnum
            Case "NHPINTERNALEMAIL"
                If pNHPNewEmpEmail = "Y" And pNHPNewEmpEmailcompleted = "N" Then Return "NHPNewEmpEmailEdit.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPDemo = "Y" And pNHPDemocompleted = "N" Then Return "NHPDemo.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPHR = "Y" And pNHPHRcompleted = "N" Then Return "NHPHR.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                Return "AppActivity.aspx?seltab=ON-BOARDING&applnum=" & pApplnum
            Case "NHPNEWEMPEMAIL"
                If pNHPDemo = "Y" And pNHPDemocompleted = "N" Then Return "NHPDemo.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                If pNHPHR = "Y" And pNHPHRcompleted = "N" Then Return "NHPHR.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                Return "AppActivity.aspx?seltab=ON-BOARDING&applnum=" & pApplnum
            Case "NHPDEMO"
                If pNHPHR = "Y" And pNHPHRcompleted = "N" Then Return "NHPHR.aspx?req=" & TU(pReqCode) & "&applnum=" & pApplnum
                Return "AppActivity.aspx?seltab=ON-BOARDING&applnum=" & pApplnum
            ' Any unrecognized step, including HR as the last step, goes straight to the activity
            ' page.
            Case Else
                Return "AppActivity.aspx?seltab=ON-BOARDING&applnum=" & pApplnum
        End Select
    End Function
    ''' <summary>
    ''' Turns a displayed answer into the code stored on the applicant record, the reverse direction
    ''' of ConvertAppValueToOnboardingAnswer. Code-table fields are passed to FindCodeFromDescr with
    ''' the table keys ET, CY or SC, and the remaining listed fields use fixed mappings such as
    ''' Married to M. An empty field or answer returns an empty string before any connection is
    ''' opened.
    ''' </summary>
    Public Shared Function ConvertOnboardingAnswerToAppValue(ByVal pField As String, ByVal pAnswer As String, ByVal pConnectionString As String) As String
        Dim returnValue As String = ""
        If pField = "" Or pAnswer = "" Then Return ""
        Dim con As New SqlConnection(pConnectionString)
        con.Open()
        Select Case TU(pField)
            ' RACE and ETHNIC share the ET code table in this direction.
            Case "RACE", "ETHNIC"
                returnValue = FindCodeFromDescr("ET", pAnswer, con)
            Case "COUNTRY"
                returnValue = FindCodeFromDescr("CY", pAnswer, con)
            Case "HOMESTATE"
                returnValue = FindCodeFromDescr("SC", pAnswer, con)
            Case "GENDER"
                Select Case TU(pAnswer)
                    Case "MALE"
                        returnValue = "M"
                    Case "FEMALE"
                        returnValue = "F"
                    Case "INFO WITHHELD"
                        returnValue = "X"
                    Case Else
                        returnValue = ""
                End Select
            Case "HISPANIC", "VIETNAMVET", "MEDALVET", "OTHERVET", "VETSEP", "DISVET", "SPECIALDISVET"
                Select Case TU(pAnswer)
                    Case "YES"
                        returnValue = "Y"
                    Case "NO"
                        returnValue = "N"
                    Case "INFO WITHHELD"
                        returnValue = "X"
                    Case Else
                        returnValue = ""
                End Select
            Case "MARITALSTATUS"
                Select Case TU(pAnswer)
                    Case "MARRIED"
                        returnValue = "M"
                    Case "SINGLE"
                        returnValue = "S"
                    Case "DIVORCED"
                        returnValue = "D"
                    Case "WIDOWED"
                        returnValue = "W"
                    Case "INFO WITHHELD"
                        returnValue = "X"
                    Case "OTHER"
                        returnValue = "O"
                    Case Else
                        returnValue = ""
                End Select
            Case Else
        End Select
        con.Close()

        ' Whenever the mapping yields an empty string, including for fields with no Case, the
        ' original answer is returned. So GENDER with Male gives M, while GENDER with Unknown
        ' matches no Case and falls back to Unknown as typed.
        If returnValue = "" Then returnValue = pAnswer
        Return returnValue
    End Function
    ''' <summary>
    ''' Turns an applicant column code into the text shown as an answer, using pCon as given.
    ''' ETHNIC, COUNTRY and HOMESTATE go to FindCodeField with code tables ET, CY and SC and the
    ''' descr column. Gender, the yes/no veteran-style flags and marital status use fixed Case
    ''' lists, for example the Case F branch gives Female.
    ''' </summary>
    Public Shared Function ConvertAppValueToOnboardingAnswer(ByVal pField As String, ByVal pAnswer As String, ByVal pCon As SqlConnection) As String
        Dim returnValue As String = ""
        Select Case TU(pField)
            Case "ETHNIC"
                returnValue = FindCodeField(pAnswer, "ET", "descr", pCon)
            Case "COUNTRY"
                returnValue = FindCodeField(pAnswer, "CY", "descr", pCon)
            Case "HOMESTATE"
                returnValue = FindCodeField(pAnswer, "SC", "descr", pCon)

            Case "GENDER"
                Select Case TU(pAnswer)
                    Case "M"
                        returnValue = "Male"
                    Case "F"
                        returnValue = "Female"
                    Case "X"
                        returnValue = "Info Withheld"
                    Case Else
                        returnValue = ""
                End Select
            Case "HISPANIC", "VIETNAMVET", "MEDALVET", "OTHERVET", "VETSEP", "DISVET", "SPECIALDISVET"
                Select Case TU(pAnswer)
                    Case "Y"
                        returnValue = "Yes"
                    Case "N"
                        returnValue = "No"
                    Case "X"
                        returnValue = "Info Withheld"
                    Case Else
                        returnValue = ""
                End Select
            Case "MARITALSTATUS"
                Select Case TU(pAnswer)
                    Case "M"
                        returnValue = "Married"
                    Case "S"
                        returnValue = "Single"
                    Case "D"
                        returnValue = "Divorced"
                    Case "W"
                        returnValue = "Widowed"
                    Case "X"
                        returnValue = "Info Withheld"
                    Case "O"
                        returnValue = "Other"
                    Case Else
                        returnValue = ""
                End Select
            Case Else
        End Select
        ' An empty mapping falls back to the raw value, so a GENDER code of Z, which no Case
        ' lists, comes back as Z.
        If returnValue = "" Then returnValue = pAnswer
        Return returnValue
    End Function
    ''' <summary>
    ''' Checks and shortens an answer before it is stored against the applicant column named by
    ''' pFieldname. Over-long text fields are cut in place through the ByRef pAnswer instead of
    ''' being rejected: a 35-character FIRSTNAME is cut to its first 30 characters and still returns
    ''' True. Field names not listed are accepted unchanged.
    ''' </summary>
    Public Shared Function ValidOnboardingAnswer(ByVal pFieldname As String, ByRef pAnswer As String) As Boolean
        Select Case TU(pFieldname)
            Case "FIRSTNAME", "LASTNAME", "NICKNAME", "HOMECITY"
                If pAnswer.Length > 30 Then pAnswer = pAnswer.Substring(0, 30)
            Case "MIDDLENAME"
                If pAnswer.Length > 20 Then pAnswer = pAnswer.Substring(0, 20)
            Case "HOMESTREET1", "HOMESTREET2", "EMAIL"
                If pAnswer.Length > 100 Then pAnswer = pAnswer.Substring(0, 100)
            Case "HOMEPHONE", "CELLPHONE"
                If pAnswer.Length > 25 Then pAnswer = pAnswer.Substring(0, 25)
            ' An SSN longer than 11 characters, the length of the ###-##-#### form, is rejected
            ' rather than cut.
            Case "SSN"
                If pAnswer.Length > 11 Then Return False
            ' A non-empty BIRTHDATE must pass ValidateDate, while an empty one is accepted.
            Case "BIRTHDATE"
                If pAnswer.Length > 0 Then
                    Return ValidateDate(pAnswer)
                End If
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Accepts only month/day/year separated by slashes. The Date constructor throws for impossible
    ''' parts and the Catch turns that into False. So 2/29/2024 passes, 2/30/2024 fails on day 30,
    ''' and 2024-02-01 fails because the split yields one part and index 2 is out of range. Parts
    ''' beyond the third are ignored, so 1/2/2024/9 passes.
    ''' </summary>
    Private Shared Function ValidateDate(ByVal dateString As String) As Boolean
        Try
            Dim theDate As String() = dateString.Split("/")
            Dim trydate As Date = New Date(Convert.ToInt32(theDate(2)), Convert.ToInt32(theDate(0)), Convert.ToInt32(theDate(1)))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' In Like, each # matches exactly one digit, so 123-45-6789 returns True while 123456789 and
    ''' 123-45-678 return False.
    ''' </summary>
    Public Shared Function ValidateSSN(ByVal SSN_input As String) As Boolean
        Return SSN_input Like "###-##-####"
    End Function

    ''' <summary>
    ''' Adds a filename-to-seq entry to files for every onboarding form. Add throws on a duplicate
    ''' key and that throw is swallowed per row, so the first row read for a filename wins, and an
    ''' entry already in files keeps its earlier seq. An empty table returns False with no message,
    ''' while a query failure returns False with pErrorMessage set.
    ''' </summary>
    Public Shared Function LoadOnboardingFilenames(ByRef files As Dictionary(Of String, Integer), pCon As SqlConnection, ByRef pErrorMessage As String) As Boolean

        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "select filename, seq from OnboardingForms"
        End With
        Try
            Dim rdr As SqlDataReader = cmd.ExecuteReader
            If rdr.HasRows Then
                Do While rdr.Read
                    Try
                        files.Add(FN(rdr, "filename"), FN(rdr, "seq"))
                    Catch
                    End Try
                Loop
            Else
                rdr.Close()
                Return False
            End If
            rdr.Close()
        Catch ex As Exception
            pErrorMessage = FixEx(ex)
            Return False
        Finally
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Fills the dictionary the same way from one applicant's view rows. pOnlyUnApproved limits the
    ''' rows to those still marked N. No matching rows returns False.
    ''' </summary>
    Public Shared Function LoadOnboardingReviewFilenames(ByRef files As Dictionary(Of String, Integer), pApplnum As String, pCon As SqlConnection, ByRef pErrorMessage As String, Optional pOnlyUnApproved As Boolean = False) As Boolean

        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .Parameters.AddWithValue("@applnum", pApplnum)
            If pOnlyUnApproved Then
                .CommandText = "select filename, seq from AppOnboardingViewForms where applnum=@applnum and approved = 'N'"
            Else
                .CommandText = "select filename, seq from AppOnboardingViewForms where applnum=@applnum "
            End If

        End With
        Try
            Dim rdr As SqlDataReader = cmd.ExecuteReader
            If rdr.HasRows Then
                Do While rdr.Read
                    Try
                        files.Add(FN(rdr, "filename"), FN(rdr, "seq"))
                    Catch
                    End Try
                Loop
            Else
                rdr.Close()
                Return False
            End If
            rdr.Close()
        Catch ex As Exception
            pErrorMessage = FixEx(ex)
            Return False
        Finally
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Maps each question's fieldname to its seq, with the first row winning on duplicates. Unlike
    ''' the filename loaders, an empty table still returns True with an empty dictionary, so
    ''' PopulateOnboardingForm checks the count itself. Errors are handed to WriteLogCon with
    ''' pUserid and give False.
    ''' </summary>
    Public Shared Function LoadOnboardingFieldnames(ByVal pUserid As String, ByRef fields As Dictionary(Of String, Integer), pCon As SqlConnection) As Boolean

        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "select * from OnboardingQuestions"
        End With
        Try
            Dim rdr As SqlDataReader = cmd.ExecuteReader
            If rdr.HasRows Then
                Do While rdr.Read
                    Dim field As String = FN(rdr, "fieldname")
                    Try
                        fields.Add(field, FN(rdr, "seq"))
                    Catch
                    End Try
                Loop
            End If
            rdr.Close()
        Catch ex As Exception
            WriteLogCon(ex, pUserid, pCon)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Builds an applicant's filled-in copy of a form and files it as an attachment.
    ''' PopulateOnboardingForm produces the bytes using its own connections. Only after it succeeds
    ''' is a connection opened here for AddFormToAppFormsTable, and UpdateAppHistory then records
    ''' the event through connections it builds from pConString.
    ''' </summary>
    Public Shared Function CreateOnboardingForm(ByVal pUserid As String, ByVal pFilename As String, ByVal pFormSeq As Integer, ByVal pApplnum As String, ByVal pConString As String, ByVal pApplicantView As Boolean) As Boolean
        Dim newfile As Byte() = Nothing
        If Not PopulateOnboardingForm(pUserid, pFilename, pFormSeq, pApplnum, newfile, pConString, pApplicantView) Then Return False
        Dim newAttachSeq As Integer
        Dim con As New SqlConnection(pConString)
        con.Open()
        Try
            If Not AddFormToAppFormsTable(pUserid, newfile, pFilename, pApplnum, con, newAttachSeq) Then
                con.Close()
                Return False
            End If
            ' The result of UpdateAppHistory is not checked: history errors are handled inside
            ' that method, and creation still reports True.
            UpdateAppHistory(pUserid, "Form " & pFilename & " was created", pApplnum, pConString)
        Catch ex As Exception
            WriteLogCon("Unable to create onboarding form:" & pFilename & FixEx(ex), pUserid, con)
            con.Close()
            Return False
        End Try
        con.Close()
        Return True
    End Function
    ''' <summary>
    ''' Fills the fields of a stored onboarding PDF with applicant data and returns the new bytes
    ''' through pNewFile. The question list and the stored form are both required, and if either is
    ''' missing this is logged and the method returns False. Fields with fixed names get values
    ''' computed here, and other fields get the answer to the question whose fieldname equals the
    ''' field name.
    ''' </summary>
    Public Shared Function PopulateOnboardingForm(ByVal pUserid As String, ByVal pFilename As String, ByVal pFormSeq As Integer, ByVal pApplnum As String, ByRef pNewFile As Byte(), ByVal pConString As String, ByVal pApplicantView As Boolean) As Boolean
        Dim pdfMgr As PdfManager
        Dim aDoc As PdfDocument

        Dim con As New SqlConnection(pConString)
        con.Open()
        Dim DBFields As New Dictionary(Of String, Integer)
        LoadOnboardingFieldnames(pUserid, DBFields, con)
        If DBFields.Count = 0 Then
            WriteLogCon("No onboarding questions found in table.", pUserid, con)
            con.Close()
            Return False
        End If
        Dim oldfile As Byte() = Nothing
        oldfile = FindOnboardingFormByFilename(pFilename, con)

        If oldfile Is Nothing Then
            WriteLogCon("Form was not found in onboarding forms table:" & pFilename, pUserid, con)
            con.Close()
            Return False
        End If
        Try
            Dim CompanyName As String = FindSetupField("companyname", "setup", con)
            Dim FirstName As String = FindAppFieldCon(pApplnum, "firstname", con)
            Dim LastName As String = FindAppFieldCon(pApplnum, "lastname", con)
            Dim MiddleName As String = FindAppFieldCon(pApplnum, "middlename", con)
            Dim HomeState As String = FindAppFieldCon(pApplnum, "homestate", con)
            ' The primary phone code picks the source column: W uses workphone, C uses cellphone,
            ' and anything else, including empty, uses homephone.
            Dim HomePhone As String   'this will be set based on primary phone field
            Dim Whichphone As String = FindAppFieldCon(pApplnum, "primaryphone", con)
            If TU(Whichphone) = "W" Then
                HomePhone = FixPhone(FindAppFieldCon(pApplnum, "workphone", con))
            ElseIf TU(Whichphone) = "C" Then
                HomePhone = FixPhone(FindAppFieldCon(pApplnum, "cellphone", con))
            Else
                HomePhone = FixPhone(FindAppFieldCon(pApplnum, "homephone", con))
            End If

            Dim SSN As String = AllNumeric(FindAppFieldCon(pApplnum, "ssn", con))

            pdfMgr = New PdfManager
            aDoc = pdfMgr.OpenDocument(oldfile)
            'populate with data
            Dim myfont As PdfFont
            myfont = aDoc.Fonts("Helvetica-Bold")
            ' Removing the XFA data leaves only the AcroForm field set, whose values are written
            ' below.
            aDoc.Form.RemoveXFA()
            Dim afields As PdfAnnots
            afields = aDoc.Form.Fields
            If afields.Count = 0 Then
                WriteLogCon("No fields found on form" & pFilename, pUserid, con)
                con.Close()
                Return False
            End If

            ' The field collection is indexed from 1, hence 1 To Count.
            For i As Integer = 1 To afields.Count  'populate fields with global data first
                ' IsAutomaticField decides the split, but the branches below compare exact names,
                ' so only these spellings receive a value. Signature and SignatureDate count as
                ' automatic yet have no branch, so they stay blank.
                If IsAutomaticField(afields(i).FieldName) Then
                    If afields(i).FieldName = "CompanyName" Then
                        afields(i).SetFieldValue(CompanyName, myfont)
                    ElseIf afields(i).FieldName = "FirstLast" Then
                        afields(i).SetFieldValue(FirstName & " " & LastName, myfont)
                    ElseIf afields(i).FieldName = "LastFirst" Then
                        ' Without a first name, LastFirst shows just the last name, with no
                        ' trailing comma.
                        If FirstName.Length > 0 Then
                            afields(i).SetFieldValue(LastName & ", " & FirstName, myfont)
                        Else
                            afields(i).SetFieldValue(LastName, myfont)
                        End If
                    ElseIf afields(i).FieldName = "MiddleInitial" Then
                        If MiddleName.Length > 0 Then
                            afields(i).SetFieldValue(MiddleName.Substring(0, 1), myfont)
                        End If
                    ElseIf afields(i).FieldName = "StateAbv" Then
                        If HomeState.Length > 0 Then
                            afields(i).SetFieldValue(HomeState, myfont)
                        End If
                    ElseIf afields(i).FieldName = "PrimaryPhoneNum" Then
                        If HomePhone.Length > 0 Then
                            afields(i).SetFieldValue(HomePhone, myfont)
                        End If
                    ElseIf afields(i).FieldName = "SSNNoDash" Then
                        If SSN.Length > 0 Then
                            afields(i).SetFieldValue(SSN, myfont)
                        End If
                    End If
                Else
                    ' Dictionary keys are unique, so at most one question matches a field.
                    ' FindOnboardingAnswer opens a fresh connection from pConString for each
                    ' matched field.
                    For Each pair As KeyValuePair(Of String, Integer) In DBFields
                        If afields(i).FieldName = pair.Key Then
                            Dim answer As String = FindOnboardingAnswer(pair.Value, pApplnum, pConString, "")
                            ' Fields with children, such as radio groups, hold one widget per
                            ' option. The child whose on-value equals the answer is switched on by
                            ' setting that value, and every other child is set to Off. An answer
                            ' of Yes therefore selects only the child whose on-value is Yes.
                            If afields(i).Children.Count > 0 Then
                                For c As Integer = 1 To afields(i).Children.Count
                                    If afields(i).Children(c).FieldOnValue = answer Then
                                        afields(i).Children(c).SetFieldValue(answer, Nothing)
                                    Else
                                        afields(i).Children(c).SetFieldValue("Off", Nothing)
                                    End If
                                Next
                            Else
                                afields(i).SetFieldValue(answer, myfont)
                            End If
                        End If
                    Next
                End If
                ' Bit 1 of a PDF field's flags is ReadOnly, and OR keeps the field's other flags.
                ' Signature and SignatureDate are left out so they stay editable in the generated
                ' copy.
                If afields(i).FieldName <> "Signature" And afields(i).FieldName <> "SignatureDate" Then
                    afields(i).FieldFlags = afields(i).FieldFlags Or 1 'set to readonly
                End If
            Next
            ' SaveToMemory returns the filled document as bytes; the form stored in
            ' onboardingforms is not written back.
            pNewFile = aDoc.SaveToMemory()
        Catch ex As Exception
            WriteLogCon("Unable to create onboarding form:  " & pFilename & FixEx(ex), pUserid, con)
            con.Close()
            Return False
        End Try
        con.Close()
        Return True
    End Function
    ''' <summary>
    ''' Lists the field names, compared after TU, whose values PopulateOnboardingForm takes from
    ''' fixed sources instead of question answers. There are nine names in all.
    ''' </summary>
    Public Shared Function IsAutomaticField(ByVal fieldname As String) As Boolean
        If TU(fieldname) = "COMPANYNAME" Or TU(fieldname) = "LASTFIRST" Or TU(fieldname) = "FIRSTLAST" Or TU(fieldname) = "MIDDLEINITIAL" Or TU(fieldname) = "STATEABV" Or TU(fieldname) = "PRIMARYPHONENUM" Or TU(fieldname) = "SIGNATURE" Or TU(fieldname) = "SIGNATUREDATE" Or TU(fieldname) = "SSNNODASH" Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Files a generated PDF as an ONBOARDING attachment of the applicant and replaces any earlier
    ''' attachment with the same form name. A failed delete is only logged and the insert still
    ''' runs. Any insert error is logged and gives False.
    ''' </summary>
    Public Shared Function AddFormToAppFormsTable(ByVal pUserid As String, ByRef pForm As Byte(), ByVal pFormName As String, ByVal pApplnum As String, ByVal pCon As SqlConnection, ByRef pNewSeq As Integer) As Boolean
        pNewSeq = 0
        Try
            Dim Description As String = pFormName
            Dim sql As String
            Dim cmd As New SqlCommand
            With cmd
                .Connection = pCon
                .CommandType = CommandType.Text
                .CommandText = "delete from appforms where applnum=@applnum And formname= @formname And formtype='ONBOARDING'"
                .Parameters.AddWithValue("@applnum", pApplnum)

                .Parameters.AddWithValue("@formname", pFormName)
            End With
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogCon("Unable To remove existing onboarding form from attachment table:" & pFormName & ":" & FixEx(ex), pUserid, pCon)
            End Try

            ' The insert and a select of the new row share one batch, so @@IDENTITY is read in the
            ' same session. The seq comes back through pNewSeq and stays 0 if no row is returned.
            ' Both formdate and appapproveddate are stamped with today's date.
            sql = "insert appforms(applnum,formtype,formdate,description,filetype, form, formname, changedby,changedate,changetime,ispublic,confidential,appapproveddate) values(@applnum, @formtype, @formdate, @description, @filetype, @form, @formname,@changedby, @changedate, @changetime, @ispublic, @confidential,@appapproveddate); Select seq from appforms where seq=@@IDENTITY"


            cmd = New SqlCommand

            With cmd
                .Connection = pCon
                .CommandType = CommandType.Text
                .CommandText = sql
                .Parameters.AddWithValue("@applnum", pApplnum)
                .Parameters.AddWithValue("@formtype", "ONBOARDING")
                .Parameters.AddWithValue("@formdate", Today.ToString("MM/dd/yyyy"))
                .Parameters.AddWithValue("@description", Description)
                .Parameters.AddWithValue("@filetype", "PDF")
                .Parameters.AddWithValue("@form", pForm)
                .Parameters.AddWithValue("@Formname", pFormName)
                .Parameters.AddWithValue("@changedby", pUserid)
                .Parameters.AddWithValue("@changedate", Today.ToString("MM/dd/yyyy"))
                .Parameters.AddWithValue("@changetime", TimeOfDay.ToString("T"))
                .Parameters.AddWithValue("@ispublic", "N")
                .Parameters.AddWithValue("@confidential", "N")
                .Parameters.AddWithValue("@appapproveddate", Today.ToString("MM/dd/yyyy"))
            End With
            Dim rdr As SqlDataReader = cmd.ExecuteReader
            If rdr.HasRows Then
                rdr.Read()
                pNewSeq = FN(rdr, "seq")
            End If
            rdr.Close()
        Catch ex As Exception
            WriteLogCon("Unable To save onboarding form info To attachment table:" & pFormName & ":" & ex.Message, pUserid, pCon)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Appends an ONBOARDING history entry for the applicant. The name lookup runs on one
    ''' connection, which is closed before the insert, and the insert uses a second connection.
    ''' </summary>
    Public Shared Function UpdateAppHistory(ByVal pUserid As String, ByVal pDescription As String, ByVal pApplnum As String, ByVal pConString As String) As Boolean
        Dim name As String = ""
        Dim con As New SqlConnection(pConString)
        con.Open()
        Dim con2 As New SqlConnection(pConString)
        con2.Open()
        Try
            Using cmd As New SqlCommand
                With cmd
                    .Connection = con
                    .CommandType = CommandType.Text
                    .CommandText = "select rtrim(firstname) + ' ' + rtrim(lastname) as fullname from applicant where applnum = @applnum"
                    .Parameters.AddWithValue("@applnum", pApplnum)
                End With
                Dim rdr As SqlDataReader
                Try
                    rdr = cmd.ExecuteReader
                    If rdr.HasRows Then
                        rdr.Read()
                        name = FN(rdr, "fullname")
                    End If
                Catch ex As Exception
                    WriteLogCon("Unable to find app in applicant table:" & ex.Message, pUserid, con)
                    con.Close()
                    Return False
                End Try
            End Using
            con.Close()
            ' The applicant's full name is appended when found: 'Form X was created' becomes 'Form
            ' X was created by' followed by first and last name and a period. When no name is
            ' found, only a period is added.
            If name <> "" Then
                pDescription = pDescription & " by " & name & "."
            Else
                pDescription = pDescription & "."
            End If
            Dim histSource As String
            ' A user id that TU turns into ONLINE marks the entry with source S, and any other
            ' user id stores a single space.
            If TU(pUserid) = "ONLINE" Then
                histSource = "S"
            Else
                histSource = " "
            End If

            Dim sql As String = "insert apphistory(applnum,statuscode,histdate,histtype,prettyhistory,changedby,changedate,changetime,histsource) values(@applnum,@statuscode, @histdate, @histtype, @prettyhistory, @changedby, @changedate, @changetime, @histsource); "
            Dim histCmd As New SqlCommand
            With histCmd
                .Connection = con2
                .CommandType = CommandType.Text
                .CommandText = sql
                .Parameters.AddWithValue("@applnum", pApplnum)
                .Parameters.AddWithValue("@statuscode", "ONBOARDING")
                .Parameters.AddWithValue("@histdate", Today.ToString("MM/dd/yyyy"))
                ' The same description fills both histtype and prettyhistory.
                .Parameters.AddWithValue("@histtype", pDescription)
                .Parameters.AddWithValue("@prettyhistory", pDescription)
                .Parameters.AddWithValue("@changedby", pUserid)
                .Parameters.AddWithValue("@changedate", Today.ToString("MM/dd/yyyy"))
                .Parameters.AddWithValue("@changetime", TimeOfDay.ToString("T"))
                .Parameters.AddWithValue("@histsource", histSource)
                .Parameters.AddWithValue("@ispublic", "N")
                .Parameters.AddWithValue("@confidential", "N")
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
            WriteLogCon("Unable to save onboarding history in apphistory table:" & ex.Message, pUserid, con)
            con2.Close()
            Return False
        End Try
        con2.Close()
        Return True
    End Function
    ''' <summary>
    ''' Stores the copy of a form that an applicant will view and approve. If an approved row
    ''' already exists for this applicant and filename, its seq is returned and nothing is written,
    ''' so an approval is never replaced by a fresh unapproved copy. Otherwise every row for that
    ''' pair is deleted and one new row with approved N is inserted. Each failing step is logged and
    ''' returns False.
    ''' </summary>
    Public Shared Function AddFormToViewFormsTable(ByVal pUserId As String, ByVal pApplnum As String, ByVal pFilename As String, ByVal pFormSeq As Integer, ByRef pForm As Byte(), ByRef pNewSeq As Integer, ByVal pCon As SqlConnection) As Boolean
        Dim previousApproved As Boolean = False
        pNewSeq = 0
        Dim oldfile As Byte() = Nothing
        Using cmd As New SqlCommand
            With cmd
                .Connection = pCon
                .CommandType = CommandType.Text
                .CommandText = "select seq from AppOnboardingViewForms where applnum=@applnum and filename=@filename and approved = 'Y'"
                .Parameters.AddWithValue("@applnum", pApplnum)
                .Parameters.AddWithValue("@filename", pFilename)
            End With
            Try
                Dim rdr As SqlDataReader = cmd.ExecuteReader
                If rdr.HasRows Then
                    rdr.Read()
                    pNewSeq = FN(rdr, "seq")
                    previousApproved = True
                End If
                rdr.Close()
            Catch ex As Exception
                WriteLogCon("Error accessing AppOnboardingViewForms table:" & pFilename & ":" & ex.ToString, pUserId, pCon)
                Return False
            End Try
        End Using

        ' Returning here reports success with the approved row's seq already placed in pNewSeq.
        If previousApproved Then Return True
        Using cmd As New SqlCommand
            With cmd
                .Connection = pCon
                .CommandType = CommandType.Text
                .CommandText = "delete from AppOnboardingViewForms where applnum=@applnum and filename=@filename"
                .Parameters.AddWithValue("@applnum", pApplnum)
                .Parameters.AddWithValue("@filename", pFilename)
            End With
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogCon("Unable to delete onboarding form from viewformstable:" & pFilename & ":" & ex.ToString, pUserId, pCon)
                Return False
            End Try

        End Using
        Using cmd As New SqlCommand
            With cmd
                .CommandType = CommandType.Text
                ' The insert and the @@IDENTITY select run as one batch on pCon, so the new row's
                ' seq can be read back through the reader into pNewSeq.
                .CommandText = "insert AppOnboardingViewForms (applnum,filename,formseq,form,changedby,changedate,changetime,approved) values(@applnum,@filename,@formseq,@form,@changedby,@changedate,@changetime,@approved); select seq from AppOnboardingViewForms where seq=@@IDENTITY"
                .Connection = pCon
                .Parameters.AddWithValue("@applnum", pApplnum)
                .Parameters.AddWithValue("@filename", pFilename)
                .Parameters.AddWithValue("@formseq", pFormSeq)
                .Parameters.AddWithValue("@form", pForm)
                .Parameters.AddWithValue("@approved", "N")
                .Parameters.AddWithValue("@changedby", pUserId)
                .Parameters.AddWithValue("@changedate", Today.ToString("MM/dd/yyyy"))
                .Parameters.AddWithValue("@changetime", TimeOfDay.ToString("T"))

            End With
            Try
                Dim rdr As SqlDataReader = cmd.ExecuteReader
                If rdr.HasRows Then
                    rdr.Read()
                    pNewSeq = FN(rdr, "seq")
                End If
                rdr.Close()
            Catch ex As Exception
                WriteLogCon("Unable to save onboarding form in viewformstable:" & pFilename & ":" & ex.ToString, pUserId, pCon)
                Return False
            End Try
        End Using
        Return True
    End Function
    ''' <summary>
    ''' Writes PDF bytes to pPathAndFile through PdfManager. Nothing as input returns before the
    ''' library is touched.
    ''' </summary>
    Public Shared Sub SaveMemoryToPDFFile(ByRef pForm As Byte(), ByVal pPathAndFile As String)
        If pForm Is Nothing Then Exit Sub
        Dim result As String
        Dim pdfMgr As New PdfManager
        Dim aDoc As PdfDocument = pdfMgr.OpenDocument(pForm)
        Dim myfont As PdfFont = aDoc.Fonts("Helvetica-Bold")
        result = aDoc.Save(pPathAndFile, True)
    End Sub
    ''' <summary>
    ''' Deletes an applicant's view rows: all of them by default, or, with pAll False, only those
    ''' still unapproved so that approved copies remain. Errors are logged and give False.
    ''' </summary>
    Public Shared Function RemoveApplicantFromViewFormsTable(ByVal pUserId As String, ByVal pApplnum As String, pCon As SqlConnection, Optional ByVal pAll As Boolean = True) As Boolean
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            If pAll Then
                .CommandText = "delete from AppOnboardingViewForms where applnum=@applnum"
            Else
                .CommandText = "delete from AppOnboardingViewForms where applnum=@applnum And approved='N'"
            End If
            .Parameters.AddWithValue("@applnum", pApplnum)
        End With
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteLogCon("Unable to delete onboarding forms from viewformstable:" & ex.ToString, pUserId, pCon)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Clears only the PDF bytes and keeps the row with its seq and approved flag. The readers that
    ''' filter on form IS NOT NULL then return Nothing for it, while LoadOnboardingReviewFilenames
    ''' still lists it.
    ''' </summary>
    Public Shared Function RemoveFormFromViewFormsTable(ByVal pUserId As String, ByVal pApplnum As String, ByVal pFilename As String, pCon As SqlConnection) As Boolean
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "update AppOnboardingViewForms set form=NULL where applnum=@applnum and filename=@filename"
            .Parameters.AddWithValue("@applnum", pApplnum)
            .Parameters.AddWithValue("@filename", pFilename)
        End With
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteLogCon("Unable to remove onboarding form from viewformstable:" & pFilename & ":" & ex.ToString, pUserId, pCon)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Marks one view row approved by seq. Once a row is Y, AddFormToViewFormsTable stops replacing
    ''' that applicant's copy of the form. There is no Try, so errors reach the caller.
    ''' </summary>
    Public Shared Sub SetOnboardingViewFormApproved(ByVal pSeq As String, ByVal pCon As SqlConnection)
        Dim cmd As New SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "update apponboardingviewforms set approved = 'Y' where seq = @seq"
            .Parameters.AddWithValue("@seq", pSeq)
        End With
        cmd.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Returns the approved flag of a view row, or N when the seq has no row. Opens and closes its
    ''' own connection.
    ''' </summary>
    Public Shared Function GetOnboardingApproved(ByVal pSeq As String, ByVal pConString As String) As String
        Dim returnValue As String = "N"
        Dim con As New SqlConnection(pConString)
        con.Open()
        Dim cmd As New SqlCommand
        With cmd
            .Connection = con
            .CommandType = CommandType.Text
            .CommandText = "select approved from apponboardingviewforms where seq = @seq"
            .Parameters.AddWithValue("@seq", pSeq)
        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            returnValue = FN(rdr, "approved")
        End If
        rdr.Close()
        con.Close()
        Return returnValue
    End Function
    ''' <summary>
    ''' Returns the applicant-level disclosure acceptance flag, or N when the applicant is not
    ''' found.
    ''' </summary>
    Public Shared Function GetOnboardingDiscApproved(ByVal pApplnum As String, ByVal pConString As String) As String
        Dim returnValue As String = "N"
        Dim con As New SqlConnection(pConString)
        con.Open()
        Dim cmd As New SqlCommand
        With cmd
            .Connection = con
            .CommandType = CommandType.Text
            .CommandText = "select onboardingdisclosureapproved from applicant where applnum = @applnum"
            .Parameters.AddWithValue("@applnum", pApplnum)
        End With
        Dim rdr As SqlDataReader = cmd.ExecuteReader
        If rdr.HasRows Then
            rdr.Read()
            returnValue = FN(rdr, "onboardingdisclosureapproved")
        End If
        rdr.Close()
        con.Close()
        Return returnValue
    End Function
    ''' <summary>
    ''' Sets the disclosure flag to Y. An empty applnum returns before any connection is opened.
    ''' </summary>
    Public Shared Sub SetOnboardingDiscApproved(ByVal pApplnum As String, ByVal pConString As String)
        If pApplnum = "" Then Exit Sub
        Dim con As New SqlConnection(pConString)
        con.Open()
        Dim cmd As New SqlCommand
        With cmd
            .Connection = con
            .CommandType = CommandType.Text
            .CommandText = "update applicant set onboardingdisclosureapproved = 'Y' where applnum = @applnum"
            .Parameters.AddWithValue("@applnum", pApplnum)
        End With
        cmd.ExecuteNonQuery()
        con.Close()
    End Sub

    Public Shared Sub GetNumOfApprovedOnboardingForms(ByVal pApplnum As String, ByVal pConString As String, ByRef pCountNumRowsTotal As Integer, ByRef pCountNumRowsApproved As Integer)
        Dim con As New SqlConnection(pConString)
        con.Open()
        Dim cmd As New SqlCommand
        Try
            With cmd
                .Connection = con
                .CommandType = CommandType.Text
                .CommandText = "select count(*) from apponboardingviewforms where applnum = @applnum"
                .Parameters.AddWithValue("@applnum", pApplnum)
            End With
            pCountNumRowsTotal = Convert.ToInt32(cmd.ExecuteScalar())

            If pCountNumRowsTotal > 0 Then
                cmd.CommandText = "select count(*) from apponboardingviewforms where applnum = @applnum and approved='Y'"
                pCountNumRowsApproved = Convert.ToInt32(cmd.ExecuteScalar())
            End If

            con.Close()
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Signs or approves an applicant's view copy of a form and returns the updated bytes through
    ''' pForm. pAction tells the caller which of the two happened. Each entry of pFields names a
    ''' form field and the text to put into it. On any failure pAction becomes FORMNOTAPPROVED, the
    ''' result is False, and pForm is left as it was.
    ''' </summary>
    Public Shared Function ApproveSignForm(ByRef pFields As Dictionary(Of String, String), ByRef pForm As Byte(), ByVal pUserid As String, ByVal appFullName As String, ByVal pConString As String, ByRef pAction As String, ByVal pFontFile As String) As Boolean

        Dim signed As Boolean = False
        Dim con As New SqlConnection(pConString)
        con.Open()

        Try
            Dim pdfMgr As New PdfManager
            Dim aDoc As PdfDocument = pdfMgr.OpenDocument(pForm)
            Dim myfont As PdfFont
            Try
                ' Whether the font fails to load or fails the embedding check, the method falls
                ' back to Helvetica-Bold and logs the reason, so signing can still go ahead.
                myfont = aDoc.Fonts.LoadFromFile(pFontFile)
                If myfont.Embedding = 2 Then 'embedding is prohibited
                    WriteLogCon("Embedding of signature font is prohibited.", pUserid, con)
                    myfont = aDoc.Fonts("Helvetica-Bold")
                End If
            Catch ex As Exception
                WriteLogCon("Error loading signature font :" & ex.ToString, pUserid, con)
                myfont = aDoc.Fonts("Helvetica-Bold")
            End Try
            aDoc.Form.RemoveXFA()
            Dim afields As PdfAnnots = aDoc.Form.Fields
            If afields.Count = 0 Then
                WriteLogCon("Unable to approve onboarding form -no fields found on form", pUserid, con)
                pAction = "FORMNOTAPPROVED"
                con.Close()
                Return False
            End If
            Dim afield As PdfAnnot
            ' Keys that match no field on the form are skipped. If at least one key matches, the
            ' action is FORMSIGNED.
            For Each Question As KeyValuePair(Of String, String) In pFields
                afield = aDoc.Form.FindField(Question.Key)
                If afield IsNot Nothing Then
                    afield.SetFieldValue(Question.Value, myfont)
                    pAction = "FORMSIGNED"
                    signed = True
                End If
            Next
            ' With no signature field matched, an ApprovedText field, if present, receives a line
            ' such as 'Approved by' plus appFullName plus 'on' and today's short date, and the
            ' action becomes FORMAPPROVED.
            If Not signed Then
                afield = aDoc.Form.FindField("ApprovedText")
                If afield IsNot Nothing Then
                    afield.SetFieldValue("Approved by " & appFullName & " on " & Today.ToShortDateString, myfont)
                    signed = True
                    pAction = "FORMAPPROVED"
                End If
            End If
            If Not signed Then
                WriteLogCon("Unable to approve onboarding form -no approval or signature fields found on form", pUserid, con)
                pAction = "FORMNOTAPPROVED"
                con.Close()
                Return False
            End If
            ' Unlike PopulateOnboardingForm, every field is made read-only here, signature fields
            ' included, so the signed copy can no longer be edited as a form.
            For i As Integer = 1 To afields.Count
                afields(i).FieldFlags = afields(i).FieldFlags Or 1 'set to readonly
            Next
            pForm = aDoc.SaveToMemory()
        Catch ex As Exception
            WriteLogCon("Unable to approve onboarding form:" & ex.ToString, pUserid, con)
            pAction = "FORMNOTAPPROVED"
            con.Close()
            Return False
        End Try
        con.Close()
        Return True
    End Function
    ''' <summary>
    ''' Draws pText in red Helvetica-Bold on the first page of pDoc at pX and pY, passed through a
    ''' PdfParam. pDoc is changed in place and is not saved here.
    ''' </summary>
    Public Shared Sub DrawTextOnPDF(pText As String, ByRef pDoc As PdfDocument, pX As Integer, pY As Integer)
        Dim pdfMgr As New PdfManager
        Dim myfont As PdfFont
        myfont = pDoc.Fonts("Helvetica-Bold")
        Dim aParam As PdfParam = pdfMgr.CreateParam
        aParam.Item("x") = pX
        aParam.Item("y") = pY
        aParam.Item("color") = System.Drawing.Color.Red.ToArgb()
        Dim arPages As PdfPages = pDoc.Pages
        Dim arCanvas As PdfCanvas = pDoc.Pages(1).Canvas
        arCanvas.DrawText(pText, aParam, myfont)
    End Sub
    ''' <summary>
    ''' Opens the bytes, flattens the form so its field values become fixed page content instead of
    ''' editable fields, and returns the resulting document as a new byte array.
    ''' </summary>
    Public Shared Function FlattenMemoryFile(pMemory As Byte()) As Byte()
        Dim pdfMgr As New PdfManager
        Dim Doc As PdfDocument
        Doc = pdfMgr.OpenDocument(pMemory)
        Doc.Form.Flatten()
        Dim returnByte As Byte()
        returnByte = Doc.SaveToMemory()
        Return returnByte
    End Function
End Class
