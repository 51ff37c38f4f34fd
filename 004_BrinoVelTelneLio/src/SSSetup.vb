' Stores and reads screen captions and required flags in the SetupSelfServiceCaptions table, where
' each row is keyed by field name and setup page, and switches availability columns in the
' setupselfservice table. Methods that take an open SqlConnection from the caller work on one
' field or one page at a time. FillControlLabels and the seeding and update routines take a
' connection string and open and close their own connections. The dictionary overload of
' FillControlLabels caches every row under a "field-page" key, and GetControlLabel and the
' dictionary overload of LoadFieldAttribs then read that cache without going to the database. An
' empty table is seeded with general-page defaults from GetDefaultGeneralCaption, and
' UpdateSSAvailability sets availability to "N" for setup pages that have no non-header rows.
Imports System.Data.SqlClient
Imports BrinoVel.TelneLio.AllCRFunctions

Public Class SSSetup

    'Dec.3.2013 - class to hold saved/loaded info from setupselfservicecaptions table
    Public Class clsControlCaption
        ''' <summary>
        ''' One cached row of SetupSelfServiceCaptions. The dictionary loader fills FieldName and
        ''' PageName with the TU form of the stored values, so they match the keys built by
        ''' GetControlLabel.
        ''' </summary>
        Public Property FieldName As String = ""
        Public Property Caption As String = ""
        Public Property PageName As String = ""
        ''' <summary>
        ''' Defaults to "N" for an object that no row has filled. The loader replaces it with the
        ''' stored flag passed through TU, and readers compare that result with "Y".
        ''' </summary>
        Public Property Required As String = "N"
    End Class
    '3.27.2010 - Returns a slash delimited pFieldList with all fields of the category.
    Public Shared Sub LoadFieldList(ByRef pFieldList As String, ByVal pCategory As String, ByRef pCon As SqlConnection)
        ' Builds the list by appending each fieldname of the category. For example, rows A then B
        ' give "A" on the first pass and "A/B" on the second. Without ORDER BY, the database
        ' decides the order.
        Dim lBuffer As String
        ' Cleared first, so an unknown category gives "". Because the Catch below swallows errors,
        ' a failure partway through leaves only the names gathered so far.
        pFieldList = ""
        Try
            Dim cmd As New SqlCommand()
            Dim datareader As SqlDataReader
            With cmd
                .Connection = pCon
                .CommandType = CommandType.Text
                .CommandText = "select fieldname  from SetupSelfServiceCaptions where setuppage = @setuppage"
                .Parameters.AddWithValue("@setuppage", pCategory)
            End With
            datareader = cmd.ExecuteReader()
            If datareader.HasRows = True Then
                Do While datareader.Read()
                    lBuffer = FN(datareader, "fieldname")
                    If pFieldList = "" Then
                        pFieldList = lBuffer
                    Else
                        pFieldList = pFieldList & "/" & lBuffer
                    End If
                Loop
            End If
            ' The reader must be closed before the caller's connection can run another command,
            ' because an ADO.NET connection allows only one open reader unless MARS is enabled.
            datareader.Close()
        Catch ex As Exception
        End Try
    End Sub
    '3.27.2010 - Returns a slash delimited pRequiredList containing only the required fields of the category.
    Public Shared Sub LoadRequiredList(ByRef pRequiredList As String, ByVal pCategory As String, ByRef pCon As SqlConnection)
        Dim lBuffer As String
        ' Cleared first for the same reason as in LoadFieldList: no rows, or a swallowed error,
        ' leaves an empty or partial list.
        pRequiredList = ""
        Try
            Dim cmd As New SqlCommand()
            Dim datareader As SqlDataReader
            With cmd
                .Connection = pCon
                .CommandType = CommandType.Text
                .CommandText = "select fieldname ,required  from SetupSelfServiceCaptions where setuppage = @setuppage"
                .Parameters.AddWithValue("@setuppage", pCategory)
            End With
            datareader = cmd.ExecuteReader()
            If datareader.HasRows = True Then
                Do While datareader.Read()
                    lBuffer = FN(datareader, "required")
                    ' Only rows whose required value gives "Y" through TU are added. For example,
                    ' rows (A,Y), (B,N) and (C,Y) give "A/C".
                    If TU(lBuffer) = "Y" Then
                        If pRequiredList = "" Then
                            pRequiredList = FN(datareader, "fieldname")
                        Else
                            pRequiredList = pRequiredList & "/" & FN(datareader, "fieldname")
                        End If

                    End If
                Loop
            End If
            datareader.Close()
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Returns only the caption. It calls the five-argument LoadFieldAttribs and discards the
    ''' required flag, so a missing row, blank arguments or a database error all give "".
    ''' </summary>
    Public Shared Function GetFieldCaption(ByVal pField As String, pSetupPage As String, ByRef pCon As SqlConnection) As String
        Dim lCaption As String = ""
        Dim lRequired As Boolean
        LoadFieldAttribs(pField, lCaption, pSetupPage, lRequired, pCon)
        Return lCaption
    End Function
    ''' <summary>
    ''' Loads the general page only, into a field-name-to-caption dictionary, using a connection it
    ''' opens from pConstring and closes itself.
    ''' </summary>
    Public Shared Sub FillControlLabels(ByRef pLabels As System.Collections.Generic.Dictionary(Of String, String), ByRef pConstring As String)
        Dim lfield As String
        Dim lcaption As String
        Dim lconnection As SqlConnection
        lconnection = New SqlConnection(pConstring)
        lconnection.Open()
        Dim cmd As New SqlCommand()
        Dim datareader As SqlDataReader
        With cmd
            .Connection = lconnection
            .CommandType = CommandType.Text
            '2/12/13 No order by setuppage so the list will overwrite with most recent setuppage settings for the same fieldname
            cmd.Parameters.AddWithValue("@setuppage", "general")
            .CommandText = "select * from SetupSelfServiceCaptions where setuppage = @setuppage"
        End With
        datareader = cmd.ExecuteReader()
        If datareader.HasRows = True Then
            Do While datareader.Read()
                lfield = FN(datareader, "fieldname")
                lcaption = FN(datareader, "caption")
                ' A blank stored caption falls back to the built-in default, so the dictionary
                ' never holds an empty label for a general field.
                If TU(lcaption) = "" Then
                    lcaption = GetDefaultGeneralCaption(lfield)
                End If
                ' Dictionary.Add throws if the key is already present. Nothing in this overload
                ' catches that, so a field name that appears twice on the general page ends the
                ' load with an exception.
                pLabels.Add(lfield, lcaption)
            Loop
        End If
        datareader.Close()
        lconnection.Close()
    End Sub
    '2010.06.21 Added queryable field info
    Public Shared Function FieldExists(ByVal pFieldName As String, pSetupPage As String, ByRef pCon As SqlConnection) As String

        ' The result is a Boolean returned through a String return type, so callers get "True" or
        ' "False" and convert it back with CBool, as UpdateSSAvailability does.
        Dim lAvail As Boolean = False
        Dim cmd As New SqlCommand()
        Dim datareader As SqlDataReader
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            cmd.Parameters.AddWithValue("@setuppage", pSetupPage)
            ' "ANY" and "NOHEADERS" are reserved values, not field names. "ANY" asks whether the
            ' page has any row at all. "NOHEADERS" ignores field names starting with HDR. For
            ' example, a page holding only HDRMAIN gives "True" for ANY and "False" for NOHEADERS.
            If pFieldName = "ANY" Then
                .CommandText = "select * from SetupSelfServiceCaptions where setuppage = @setuppage"
            ElseIf pFieldName = "NOHEADERS" Then
                .CommandText = "select * from SetupSelfServiceCaptions where setuppage = @setuppage and  fieldname NOT like 'HDR%'"
            Else
                .CommandText = "select * from SetupSelfServiceCaptions where fieldname=@fieldname and setuppage = @setuppage"
                cmd.Parameters.AddWithValue("@fieldname", pFieldName)

            End If
        End With
        datareader = cmd.ExecuteReader()
        ' Existence is decided from HasRows alone; no row is read.
        If datareader.HasRows = True Then
            lAvail = True
        End If
        datareader.Close()
        Return lAvail
    End Function
    ''' <summary>
    ''' Returns a disconnected copy of one page's rows, so GetCaptionFromTable and
    ''' GetRequiredFromTable can look fields up repeatedly without more queries. SqlDataAdapter.Fill
    ''' opens pCon if it is closed and restores that state afterwards.
    ''' </summary>
    Public Shared Function CreateCaptionsDataTable(ByRef pCon As SqlConnection, ByVal pSetupPage As String) As DataTable
        Dim lCaptionTable As New DataTable

        ' All three columns are typed as strings, so the required flag stays the stored text, such
        ' as "Y" or "N", rather than a Boolean.
        lCaptionTable.Columns.Add(New DataColumn("fieldname", Type.GetType("System.String")))
        lCaptionTable.Columns.Add(New DataColumn("caption", Type.GetType("System.String")))
        lCaptionTable.Columns.Add(New DataColumn("required", Type.GetType("System.String")))

        Dim lcaptionCmd As New SqlCommand
        With lcaptionCmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "select fieldname, caption, required from setupselfservicecaptions where setuppage=@setuppage "
            .Parameters.AddWithValue("@setuppage", pSetupPage)

        End With

        Dim lcaptiondataAdapter As New SqlDataAdapter
        lcaptiondataAdapter.SelectCommand = lcaptionCmd
        lcaptiondataAdapter.Fill(lCaptionTable)
        Return lCaptionTable
    End Function

    ''' <summary>
    ''' Scans the rows in order and returns the caption of the first row whose fieldname, passed
    ''' through TU, equals pFieldName exactly. Callers must therefore pass the name already in that
    ''' form. An empty table or no match gives "".
    ''' </summary>
    Public Shared Function GetCaptionFromTable(ByVal pFieldName As String, ByRef pFieldTable As DataTable) As String
        If pFieldTable.Rows.Count > 0 Then
            Dim drow As DataRow
            For Each drow In pFieldTable.Rows
                If TU(FN(drow, "fieldname")) = pFieldName Then
                    Return FN(drow, "caption")
                End If
            Next
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Uses the same first-match scan as GetCaptionFromTable but returns the required flag passed
    ''' through TU. It returns "" when the field is absent, which callers must treat differently
    ''' from "N".
    ''' </summary>
    Public Shared Function GetRequiredFromTable(ByVal pFieldName As String, ByRef pFieldTable As DataTable) As String
        If pFieldTable.Rows.Count > 0 Then
            Dim drow As DataRow
            For Each drow In pFieldTable.Rows
                If TU(FN(drow, "fieldname")) = pFieldName Then
                    Return TU(FN(drow, "required"))
                End If
            Next
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Caption-only overload. The literal False given for the ByRef Boolean is copied into a
    ''' temporary by VB, so the flag that is read is thrown away.
    ''' </summary>
    Public Shared Sub LoadFieldAttribs(ByVal pFieldName As String, ByRef pCaption As String, ByVal pSetupPage As String, ByRef pCon As SqlConnection)
        Try
            LoadFieldAttribs(pFieldName, pCaption, pSetupPage, False, pCon)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reads the caption and required flag of one field on one page from the caller's open
    ''' connection. Any exception is swallowed, leaving the reset values below or whatever was
    ''' assigned before the failure.
    ''' </summary>
    Public Shared Sub LoadFieldAttribs(ByVal pFieldName As String, ByRef pCaption As String, ByVal pSetupPage As String, ByRef pRequired As Boolean, ByRef pCon As SqlConnection)
        Dim lrequiredByte As String
        Try
            ' Outputs are reset before the argument checks, so every early return leaves an empty
            ' caption and False.
            pRequired = False
            pCaption = ""
            ' A null or whitespace-only field or page returns without querying.
            If pFieldName Is Nothing Then
                Return
            ElseIf pSetupPage Is Nothing Then
                Return
            ElseIf Trim(pFieldName) = "" Then
                Return
            ElseIf Trim(pSetupPage) = "" Then
                Return
            End If

            Dim cmd As New SqlCommand()
            Dim datareader As SqlDataReader
            With cmd
                .Connection = pCon
                .CommandType = CommandType.Text
                .CommandText = "select caption, required from SetupSelfServiceCaptions where fieldname=@fieldname and setuppage = @setuppage"
                .Parameters.AddWithValue("@fieldname", pFieldName)
                .Parameters.AddWithValue("@setuppage", pSetupPage)
            End With
            datareader = cmd.ExecuteReader()
            If datareader.HasRows = True Then
                ' Only the first matching row is read. If a field and page pair occurs twice, the
                ' later rows are ignored.
                datareader.Read()
                pCaption = FN(datareader, "caption")
                lrequiredByte = FN(datareader, "required")
                ' Any stored value other than one giving "Y" through TU, including an empty or
                ' null column, means not required.
                If TU(lrequiredByte) = "Y" Then
                    pRequired = True
                Else
                    pRequired = False
                End If
            Else
                pCaption = ""
                pRequired = False
            End If
            datareader.Close()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Save overload without a required flag. It always passes False, so the row is written with
    ''' required "N". It also swallows any database error that the five-argument overload lets
    ''' through.
    ''' </summary>
    Public Shared Sub SaveFieldAttribs(ByVal pFieldName As String, ByRef pCaption As String, ByVal pSetupPage As String, ByRef pCon As SqlConnection)
        Try
            SaveFieldAttribs(pFieldName, pCaption, pSetupPage, pCon, False)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Upserts a caption. An existing field and page row is updated, or deleted when the caption is
    ''' blank; a missing row is inserted only when the caption is not blank. This overload has no
    ''' Try, so SQL errors reach the caller.
    ''' </summary>
    Public Shared Sub SaveFieldAttribs(ByVal pFieldName As String, ByRef pCaption As String, ByVal pSetupPage As String, ByRef pCon As SqlConnection, Optional ByRef pRequired As Boolean = False)

        Dim SqlStr As String
        Dim lAction As String = "ADD"

        ' A null or blank field or page makes the save a silent no-op.
        If pFieldName Is Nothing Then
            Return
        ElseIf pSetupPage Is Nothing Then
            Return
        ElseIf Trim(pFieldName) = "" Then
            Return
        ElseIf Trim(pSetupPage) = "" Then
            Return
        End If
        ' A first query on the same connection decides between inserting and updating. Its reader
        ' is closed before the write command runs on that connection.
        Dim cmd As New SqlCommand()
        Dim datareader As SqlDataReader
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .CommandText = "select * from SetupSelfServiceCaptions where fieldname=@fieldname and setuppage = @setuppage"
            .Parameters.AddWithValue("@fieldname", pFieldName)
            .Parameters.AddWithValue("@setuppage", pSetupPage)
        End With
        datareader = cmd.ExecuteReader()
        If datareader.HasRows = True Then
            lAction = "UPDATE"
        End If
        datareader.Close()

        ' Blank caption and no row: nothing is written. Non-blank caption and no row: insert.
        ' Blank caption and existing row: the row is deleted. Non-blank caption and existing row:
        ' caption and required are updated. So clearing a caption in the editor removes its row.
        If lAction = "ADD" Then
            If TU(pCaption) = "" Then
                Return
            End If
            SqlStr = "insert SetupSelfServiceCaptions(fieldname,caption,required,setuppage) values(@fieldname,@caption, @required, @setuppage) ; "
        Else
            If TU(pCaption) = "" Then
                SqlStr = "delete from setupselfservicecaptions where fieldname=@fieldname and setuppage = @setuppage"
            Else
                SqlStr = "update SetupSelfServiceCaptions set caption=@caption, required=@required where fieldname=@fieldname and setuppage=@setuppage"
            End If
        End If

        ' The same four parameters are added whichever statement was chosen. The delete statement
        ' references only @fieldname and @setuppage.
        Dim cmdS As New SqlCommand(SqlStr)
        With cmdS
            .Connection = pCon
            .Parameters.AddWithValue("@fieldname", pFieldName)
            .Parameters.AddWithValue("@caption", pCaption)
            .Parameters.AddWithValue("@setuppage", pSetupPage)
            ' The Boolean is stored as the text "Y" or "N", the same form that LoadFieldAttribs
            ' and LoadRequiredList test for.
            If pRequired = True Then
                .Parameters.AddWithValue("@required", "Y")
            Else
                .Parameters.AddWithValue("@required", "N")
            End If
            .ExecuteNonQuery()
        End With


    End Sub

    ''' <summary>
    ''' Deletes every row of one setup page. A null or blank page returns first, so this never runs
    ''' a delete with an empty page name.
    ''' </summary>
    Public Shared Sub ClearSSCaptionTable(ByVal pSetuppage As String, ByRef pCon As SqlConnection)
        If pSetuppage Is Nothing Then
            Return
        ElseIf Trim(pSetuppage) = "" Then
            Return
        End If
        Dim lsql As String = "delete from setupselfservicecaptions where setuppage = @setuppage"

        Dim cmdS As New SqlCommand(lsql)
        With cmdS
            .Connection = pCon
            .Parameters.AddWithValue("@setuppage", pSetuppage)
            .ExecuteNonQuery()
        End With


    End Sub

    'Dec.3.2013 - Loads the captions of all pages of the setupselfservicecaptions table.
    Public Shared Sub FillControlLabels(ByRef pLabels As System.Collections.Generic.Dictionary(Of String, clsControlCaption), ByRef pConstring As String)
        ' Loads all pages into a dictionary keyed by TU(fieldname) & "-" & TU(setuppage). The same
        ' field name on two pages therefore gets two separate entries.
        Dim lskey As String
        Dim lconnection As SqlConnection
        lconnection = New SqlConnection(pConstring)
        lconnection.Open()
        Dim cmd As New SqlCommand()
        Dim datareader As SqlDataReader
        With cmd
            .Connection = lconnection
            .CommandType = CommandType.Text
            .CommandText = "select * from SetupSelfServiceCaptions"
        End With
        datareader = cmd.ExecuteReader()
        If datareader.HasRows = True Then
            Do While datareader.Read()
                lskey = TU(FN(datareader, "fieldname")) & "-" & TU(FN(datareader, "setuppage"))
                Dim lClsCaption As New clsControlCaption
                lClsCaption.FieldName = TU(FN(datareader, "fieldname"))
                lClsCaption.Caption = FN(datareader, "caption")
                lClsCaption.PageName = TU(FN(datareader, "setuppage"))
                lClsCaption.Required = TU(FN(datareader, "required"))
                ' Only general-page rows get the built-in default when their caption is blank.
                ' Blank captions on other pages stay blank.
                If TU(lClsCaption.Caption) = "" AndAlso TU(lClsCaption.PageName) = "GENERAL" Then
                    lClsCaption.Caption = GetDefaultGeneralCaption(lClsCaption.FieldName)
                End If
                ' A second row with a key already present makes Add throw. The error is swallowed,
                ' so the first row read for that key is kept.
                Try
                    pLabels.Add(lskey, lClsCaption)
                Catch ax As Exception
                End Try
            Loop
        Else
            ' Runs only when the table has no rows at all. The seeding opens its own connections
            ' while this reader is still open. The dictionary stays empty for this call, and the
            ' seeded captions appear on the next load.
            CreateGeneralCaptions(pConstring)
        End If

        datareader.Close()
        lconnection.Close()
    End Sub
    Public Shared Function GetControlLabel(ByRef pDict As System.Collections.Generic.Dictionary(Of String, clsControlCaption),
                                           pField As String, Optional pSetupPage As String = "general") As String
        Dim lskey As String
        ' The key is built the same way as in the dictionary loader, so a lookup matches
        ' regardless of how the caller wrote the field and page, as long as TU gives the same
        ' result.
        lskey = TU(pField) & "-" & TU(pSetupPage)
        Try
            ' A missing key returns pField exactly as passed, not its default caption. "" is
            ' returned only when the lookup throws, for example when pDict is Nothing.
            If pDict.ContainsKey(lskey) Then
                Return pDict(lskey).Caption
            Else
                Return pField
            End If
        Catch ex As Exception
        End Try
        Return ""
    End Function
    Public Shared Sub LoadFieldAttribs(ByRef pDict As System.Collections.Generic.Dictionary(Of String, clsControlCaption),
                                       ByVal pFieldName As String, ByRef pCaption As String, ByVal pSetupPage As String, ByRef pRequired As String)
        Dim lskey As String
        ' The same key scheme as GetControlLabel and the dictionary loader.
        lskey = TU(pFieldName) & "-" & TU(pSetupPage)
        Try
            ' A missing key gives an empty caption and "N". If pDict is Nothing, the exception is
            ' swallowed and both ByRef outputs keep the values the caller passed in.
            If pDict.ContainsKey(lskey) Then
                pCaption = pDict(lskey).Caption
                pRequired = TU(pDict(lskey).Required)
            Else
                pCaption = ""
                pRequired = "N"
            End If
        Catch ax As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Built-in English captions for general-page fields, matched on TU(pFieldName). Any unlisted
    ''' name is returned unchanged; for example, "FOO" returns "FOO". That is also the text stored
    ''' when such a name is seeded.
    ''' </summary>
    Public Shared Function GetDefaultGeneralCaption(ByVal pFieldName As String) As String

        Select Case TU(pFieldName)
            Case "ACTION"
                Return "Action"
            Case "ADD"
                Return "Add"

            Case "ADDGAP"
                Return "Add Gap"

            Case "ALL"
                Return "All"

            Case "APPLYFORTHISPOSITION"
                Return "Apply For This Position"

            Case "APPROVED"
                Return "Approved"

            Case "BIWEEKLY"
                Return "BiWeekly"

            Case "BROWSEOPEN"
                Return "Browse Open"

            Case "CHANGEPASSWORD"
                Return "Change Password"

            Case "CHOOSEFILE"
                Return "Choose File"

            Case "CLOSEWITHOUTSAVING"
                Return "Close Without Saving"

            Case "COMPLETE"
                Return "Complete"

            Case "CONFIRM"
                Return "Confirm"

            Case "CONFIRMEMAILERROR"
                Return "Email and Confirm Email do not match"

            Case "CLICKIFFORGOTLOGIN"
                Return "Click here if you've forgotten your login"

            Case "CONTACTINFO"
                Return "Contact Info"

            Case "CONTACTUS"
                Return "Contact Us"

            Case "CONTINUE"
                Return "Continue"

            Case "DAY"
                Return "Day"

            Case "DELETE"
                Return "Delete"

            Case "DIVORCED"
                Return "Divorced"

            Case "DONE"
                Return "Done"

            Case "DUEDATE"
                Return "Due Date"

            Case "EDIT"
                Return "Edit"

            Case "EMAIL"
                Return "Email Address"

            Case "EMPREF"
                Return "Emp Ref"

            Case "FEMALE"
                Return "Female"

            Case "FILE"
                Return "File"

            Case "HOME"
                Return "Home"

            Case "HOUR"
                Return "Hour"

            Case "IAGREE"
                Return "I Agree"

            Case "INCOMPLETE"
                Return "Incomplete"

            Case "INFORMATIONWITHHELD"
                Return "Information Withheld"

            Case "INSUFFICIENTRECORDS"
                Return "The number of required records has not been entered."

            Case "INVALIDDATEFORMAT"
                Return "Dates must have format MM/DD/YYYY"

            Case "INVALIDFILE"
                Return "File format is invalid"

            Case "INVALIDNUMBER"
                Return "Number field contains invalid characters"

            Case "INVALIDEMAIL"
                Return "Email is invalid"

            Case "JOBBROWSING"
                Return "Job Browsing"

            Case "LASTMONTH"
                Return "Last Month"

            Case "LAST3MONTHS"
                Return "Last 3 Months"

            Case "LAST6MONTHS"
                Return "Last 6 Months"

            Case "LOGOUT"
                Return "Logout"

            Case "MALE"
                Return "Male"

            Case "MARRIED"
                Return "Married"

            Case "MONTH"
                Return "Month"

            Case "NAME"
                Return "Name"

            Case "NEWPASSWORD"
                Return "New Password"

            Case "NEXT"
                Return "Next"

            Case "NO"
                Return "No"

            Case "NOFILECHOSEN"
                Return "No file was chosen"

            Case "ONBOARDINGFORMSREVIEW"
                Return "Onboarding Review"
            Case "ONBOARDINGFORMSLINK"
                Return "Return To Onboarding Questionnaire"
            Case "ONBOARDINGFORMSREVIEWINST"
                Return "Please review and approve the forms below. Approved forms will be moved to your Attachments."
            Case "ONBOARDINGQUESTIONNAIRE"
                Return "Onboarding Questionnaire"
            Case "ONBOARDINGQUESTIONNAIREINST"
                Return "Use the page below to verify information or to provide additional information if nothing is currently on file."

            Case "OPENPOSITIONS"
                Return "Current Open Positions"

            Case "OTHER"
                Return "Other"

            Case "OUTSTANDINGITEMS"
                Return "Outstanding Items"

            Case "PASSWORD"
                Return "Password"

            Case "PLEASELOGIN"
                Return "Please login below..."

            Case "PRINT"
                Return "Print"

            Case "POSITIONCODE"
                Return "Position Code"

            Case "REQUIREDFIELD"
                Return "Required Field"

            Case "RESUMEINST"
                Return "To include a formatted version of your resume please use the BROWSE button below to locate your resume and attach it to your record. Files must be in one of the following formats: Word Document (.doc), DOCX Document, Rich Text Format (.rtf), HTML(.htm) or PDF (.pdf)."

            Case "RESUMELINK"
                Return "Click here to view your current uploaded resume"

            Case "REVIEW"
                Return "Review"

            Case "SAVEANDCLOSE"
                Return "Save and Close"

            Case "SAVEANDREVIEWFORMS"
                Return "Save and Review Forms"

            Case "SAVECHANGES"
                Return "Save Changes"

            Case "SAVEFORLATER"
                Return "Save For Later"

            Case "SEMIMONTHLY"
                Return "SemiMonthly"

            Case "SHOWALL"
                Return "Show All"

            Case "SINGLE"
                Return "Single"

            Case "START"
                Return "Start"

            Case "SUBMITREF"
                Return "Submit Referral"

            Case "TASK"
                Return "Task"

            Case "TITLE"
                Return "Title"

            Case "VIEW"
                Return "View"

            Case "WEEK"
                Return "Week"

            Case "WIDOWED"
                Return "Widowed"

            Case "WITHDRAW"
                Return "Withdraw"

            Case "YES"
                Return "Yes"

            Case "NOTASKS"
                Return "You have no outstanding tasks to complete."

            Case "SHOWALLNONOPENJOBS"
                Return "Show Non-Open Jobs"

            Case Else
                Return pFieldName

        End Select

    End Function

    '1/16/2014 Creates all of the default general captions in SSsetupcaptions table. If any exist they will not be
    'overwritten so that existing captions are not lost.
    Public Shared Sub CreateGeneralCaptions(ByVal pConstring As String)

        ' Each call opens its own connections and skips fields that already have a general row, so
        ' running this again adds only the missing names. LOGIN, SEARCH and YEAR have no case in
        ' GetDefaultGeneralCaption, so they are seeded with the field name itself as the caption.
        InsertSelfServiceGeneralCaption("ACTION", pConstring)
        InsertSelfServiceGeneralCaption("ADD", pConstring)
        InsertSelfServiceGeneralCaption("ADDGAP", pConstring)
        InsertSelfServiceGeneralCaption("ALL", pConstring)
        InsertSelfServiceGeneralCaption("APPLYFORTHISPOSITION", pConstring)
        InsertSelfServiceGeneralCaption("APPROVED", pConstring)
        InsertSelfServiceGeneralCaption("BIWEEKLY", pConstring)
        InsertSelfServiceGeneralCaption("BROWSEOPEN", pConstring)
        InsertSelfServiceGeneralCaption("CHANGEPASSWORD", pConstring)
        InsertSelfServiceGeneralCaption("CHOOSEFILE", pConstring)
        InsertSelfServiceGeneralCaption("CLOSEWITHOUTSAVING", pConstring)
        InsertSelfServiceGeneralCaption("COMPLETE", pConstring)
        InsertSelfServiceGeneralCaption("CONFIRM", pConstring)
        InsertSelfServiceGeneralCaption("CONFIRMEMAILERROR", pConstring)
        InsertSelfServiceGeneralCaption("CLICKIFFORGOTLOGIN", pConstring)
        InsertSelfServiceGeneralCaption("CONTACTINFO", pConstring)
        InsertSelfServiceGeneralCaption("CONTACTUS", pConstring)
        InsertSelfServiceGeneralCaption("CONTINUE", pConstring)
        InsertSelfServiceGeneralCaption("DAY", pConstring)
        InsertSelfServiceGeneralCaption("DELETE", pConstring)
        InsertSelfServiceGeneralCaption("DIVORCED", pConstring)
        InsertSelfServiceGeneralCaption("DONE", pConstring)
        InsertSelfServiceGeneralCaption("DUEDATE", pConstring)
        InsertSelfServiceGeneralCaption("EDIT", pConstring)
        InsertSelfServiceGeneralCaption("EMAIL", pConstring)
        InsertSelfServiceGeneralCaption("EMPREF", pConstring)
        InsertSelfServiceGeneralCaption("FEMALE", pConstring)
        InsertSelfServiceGeneralCaption("FILE", pConstring)
        InsertSelfServiceGeneralCaption("HOME", pConstring)
        InsertSelfServiceGeneralCaption("HOUR", pConstring)
        InsertSelfServiceGeneralCaption("IAGREE", pConstring)
        InsertSelfServiceGeneralCaption("INCOMPLETE", pConstring)
        InsertSelfServiceGeneralCaption("INFORMATIONWITHHELD", pConstring)
        InsertSelfServiceGeneralCaption("INSUFFICIENTRECORDS", pConstring)
        InsertSelfServiceGeneralCaption("INVALIDDATEFORMAT", pConstring)
        InsertSelfServiceGeneralCaption("INVALIDFILE", pConstring)
        InsertSelfServiceGeneralCaption("INVALIDNUMBER", pConstring)
        InsertSelfServiceGeneralCaption("INVALIDEMAIL", pConstring)
        InsertSelfServiceGeneralCaption("JOBBROWSING", pConstring)
        InsertSelfServiceGeneralCaption("LASTMONTH", pConstring)
        InsertSelfServiceGeneralCaption("LAST3MONTHS", pConstring)
        InsertSelfServiceGeneralCaption("LAST6MONTHS", pConstring)
        InsertSelfServiceGeneralCaption("LOGIN", pConstring)
        InsertSelfServiceGeneralCaption("LOGOUT", pConstring)
        InsertSelfServiceGeneralCaption("MALE", pConstring)
        InsertSelfServiceGeneralCaption("MARRIED", pConstring)
        InsertSelfServiceGeneralCaption("MONTH", pConstring)
        InsertSelfServiceGeneralCaption("NAME", pConstring)
        InsertSelfServiceGeneralCaption("NEWPASSWORD", pConstring)
        InsertSelfServiceGeneralCaption("NEXT", pConstring)
        InsertSelfServiceGeneralCaption("NO", pConstring)
        InsertSelfServiceGeneralCaption("NOFILECHOSEN", pConstring)
        InsertSelfServiceGeneralCaption("NOTASKS", pConstring)
        InsertSelfServiceGeneralCaption("ONBOARDINGFORMSREVIEW", pConstring)
        InsertSelfServiceGeneralCaption("ONBOARDINGFORMSLINK", pConstring)
        InsertSelfServiceGeneralCaption("ONBOARDINGFORMSREVIEWINST", pConstring)
        InsertSelfServiceGeneralCaption("ONBOARDINGQUESTIONNAIRE", pConstring)
        InsertSelfServiceGeneralCaption("ONBOARDINGQUESTIONNAIREINST", pConstring)
        InsertSelfServiceGeneralCaption("OPENPOSITIONS", pConstring)
        InsertSelfServiceGeneralCaption("OTHER", pConstring)
        InsertSelfServiceGeneralCaption("OUTSTANDINGITEMS", pConstring)
        InsertSelfServiceGeneralCaption("PASSWORD", pConstring)
        InsertSelfServiceGeneralCaption("PLEASELOGIN", pConstring)
        InsertSelfServiceGeneralCaption("PRINT", pConstring)
        InsertSelfServiceGeneralCaption("POSITIONCODE", pConstring)
        InsertSelfServiceGeneralCaption("REQUIREDFIELD", pConstring)
        InsertSelfServiceGeneralCaption("RESUMEINST", pConstring)
        InsertSelfServiceGeneralCaption("RESUMELINK", pConstring)
        InsertSelfServiceGeneralCaption("REVIEW", pConstring)
        InsertSelfServiceGeneralCaption("SAVEANDCLOSE", pConstring)
        InsertSelfServiceGeneralCaption("SAVEANDREVIEWFORMS", pConstring)
        InsertSelfServiceGeneralCaption("SAVECHANGES", pConstring)
        InsertSelfServiceGeneralCaption("SAVEFORLATER", pConstring)
        InsertSelfServiceGeneralCaption("SEARCH", pConstring)
        InsertSelfServiceGeneralCaption("SEMIMONTHLY", pConstring)
        InsertSelfServiceGeneralCaption("SHOWALL", pConstring)
        InsertSelfServiceGeneralCaption("SHOWALLNONOPENJOBS", pConstring)
        InsertSelfServiceGeneralCaption("SINGLE", pConstring)
        InsertSelfServiceGeneralCaption("START", pConstring)
        InsertSelfServiceGeneralCaption("SUBMITREF", pConstring)
        InsertSelfServiceGeneralCaption("TASK", pConstring)
        InsertSelfServiceGeneralCaption("TITLE", pConstring)
        InsertSelfServiceGeneralCaption("VIEW", pConstring)
        InsertSelfServiceGeneralCaption("WEEK", pConstring)
        InsertSelfServiceGeneralCaption("WIDOWED", pConstring)
        InsertSelfServiceGeneralCaption("WITHDRAW", pConstring)
        InsertSelfServiceGeneralCaption("YEAR", pConstring)
        InsertSelfServiceGeneralCaption("YES", pConstring)

    End Sub

    Public Shared Sub InsertSelfServiceGeneralCaption(ByVal pFieldName As String, ByRef pConstring As String)
        Dim lConnection As SqlConnection
        Dim lCaption As String
        Dim lRequired As String
        Dim lSetupPage As String
        Dim lSqlStr As String

        ' Everything, including opening the connections, runs inside a Try whose Catch is empty. A
        ' failing check or insert quietly leaves that field unseeded.
        Try
            '1/16/2014 If the field exists it skips this setting so existing captions/requirements are not overwritten.
            Dim lcon As New SqlConnection(pConstring)
            ' The existence check uses its own connection, which is closed on both paths before
            ' the insert opens a second one.
            lcon.Open()
            Dim cmd As New SqlCommand()
            Dim datareader As SqlDataReader
            With cmd
                .Connection = lcon
                .CommandType = CommandType.Text
                .CommandText = "select caption from SetupSelfServiceCaptions where fieldname = @fieldname and setuppage=@setuppage"
                cmd.Parameters.AddWithValue("@fieldname", pFieldName)
                cmd.Parameters.AddWithValue("@setuppage", "general")
            End With
            datareader = cmd.ExecuteReader()
            ' An existing general row of any content stops the insert. Captions and flags edited
            ' by users are therefore never replaced.
            If datareader.HasRows = True Then
                datareader.Close()
                lcon.Close()
                Return
            End If
            datareader.Close()
            lcon.Close()

            '4/30/12 Get the default caption for the field name. This function contains the default text and should be used 
            'in this method so it is not hard coded here  
            lCaption = GetDefaultGeneralCaption(pFieldName)
            ' Seeded rows are marked required "Y", unlike SaveFieldAttribs, which defaults to "N".
            lRequired = "Y"
            lSetupPage = "general"

            ' For example, seeding "EMAIL" with no existing row inserts caption "Email Address",
            ' page "general" and required "Y".
            lConnection = New SqlConnection(pConstring)
            lConnection.Open()

            lSqlStr = ""
            lSqlStr = "insert SetupSelfServiceCaptions(fieldname,caption,setuppage,required) values(@fieldname,@caption, @setuppage, @required) ; "
            Dim cmdS As New SqlCommand(lSqlStr)
            With cmdS
                .Connection = lConnection
                .Parameters.AddWithValue("@fieldname", pFieldName)
                .Parameters.AddWithValue("@caption", lCaption)
                .Parameters.AddWithValue("@setuppage", lSetupPage)
                .Parameters.AddWithValue("@required", lRequired)
                .ExecuteNonQuery()
            End With
            lConnection.Close()
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Checks ten setup pages and, for each one with no rows other than HDR headers, sets its two
    ''' availability columns to "N". Pages that still have fields keep their current settings.
    ''' </summary>
    Public Shared Sub UpdateSSAvailability(ByVal pConString As String)

        '6/26/2012
        '      Table structures removed from setup tool - so add a routine to clean up orphaned 
        '      setup records

        Dim lnothingStr As String = ""
        ' This connection serves only the FieldExists checks. Each UpdateSelfServiceSetupField
        ' call opens its own connection from the string.
        Dim lCon As New SqlConnection(pConString)
        lCon.Open()

        ' CBool turns FieldExists's "True" or "False" text back into a Boolean. Errors from the
        ' updates land in lnothingStr, which is never read, so a failed column update goes
        ' unnoticed here.
        If Not CBool(FieldExists("NOHEADERS", "contactinfo", lCon)) Then
            'if nothing exists on selfservice captions, clear out the availability settings
            UpdateSelfServiceSetupField("contactinfoemp", "N", pConString, lnothingStr)
            ' The contact-info pair uses column names without the "avail" prefix that the other
            ' pages use.
            UpdateSelfServiceSetupField("contactinfo", "N", pConString, lnothingStr)
        End If


        If Not CBool(FieldExists("NOHEADERS", "personalinfo", lCon)) Then
            UpdateSelfServiceSetupField("availpersonalinfoemp", "N", pConString, lnothingStr)
            UpdateSelfServiceSetupField("availpersonalinfo", "N", pConString, lnothingStr)
        End If
        If Not CBool(FieldExists("NOHEADERS", "education", lCon)) Then
            UpdateSelfServiceSetupField("availeducationemp", "N", pConString, lnothingStr)
            UpdateSelfServiceSetupField("availeducation", "N", pConString, lnothingStr)
        End If
        If Not CBool(FieldExists("NOHEADERS", "skills", lCon)) Then
            UpdateSelfServiceSetupField("availskillsemp", "N", pConString, lnothingStr)
            UpdateSelfServiceSetupField("availskills", "N", pConString, lnothingStr)
        End If
        If Not CBool(FieldExists("NOHEADERS", "securityclearance", lCon)) Then
            UpdateSelfServiceSetupField("availsecurityclearanceemp", "N", pConString, lnothingStr)
            UpdateSelfServiceSetupField("availsecurityclearance", "N", pConString, lnothingStr)
        End If
        If Not CBool(FieldExists("NOHEADERS", "prevemp", lCon)) Then
            UpdateSelfServiceSetupField("availprevempemp", "N", pConString, lnothingStr)
            UpdateSelfServiceSetupField("availprevemp", "N", pConString, lnothingStr)
        End If
        If Not CBool(FieldExists("NOHEADERS", "military", lCon)) Then
            UpdateSelfServiceSetupField("availmilitaryemp", "N", pConString, lnothingStr)
            UpdateSelfServiceSetupField("availmilitary", "N", pConString, lnothingStr)
        End If
        If Not CBool(FieldExists("NOHEADERS", "references", lCon)) Then
            UpdateSelfServiceSetupField("availreferencesemp", "N", pConString, lnothingStr)
            UpdateSelfServiceSetupField("availreferences", "N", pConString, lnothingStr)
        End If
        If Not CBool(FieldExists("NOHEADERS", "attachments", lCon)) Then
            UpdateSelfServiceSetupField("availattachemp", "N", pConString, lnothingStr)
            UpdateSelfServiceSetupField("availattach", "N", pConString, lnothingStr)
        End If
        If Not CBool(FieldExists("NOHEADERS", "npnotif", lCon)) Then
            UpdateSelfServiceSetupField("availnpemp", "N", pConString, lnothingStr)
            UpdateSelfServiceSetupField("availnp", "N", pConString, lnothingStr)
        End If
        ' Closed only on the normal path. An exception from FieldExists leaves this method before
        ' the close runs.
        lCon.Close()
    End Sub

    '7/20/2011 Generic function for setup records
    Public Shared Sub UpdateSelfServiceSetupField(ByVal pField As String, ByVal pValue As String, ByVal pConnString As String, ByRef pError As String)

        ' A null column name returns without touching the database or pError.
        If pField Is Nothing Then
            Return
        End If
        Dim lCon As New SqlConnection(pConnString)
        ' The connection is opened outside the Try, so a failure to connect reaches the caller
        ' instead of being reported through pError.
        lCon.Open()

        Try
            ' The column name cannot be a parameter, so it is placed in brackets with any "]"
            ' doubled to keep it a single identifier, while the value stays parameterised. The
            ' statement has no WHERE clause, so every row of setupselfservice receives the value.
            Dim lcmd As New SqlCommand("update setupselfservice set [" & pField.Replace("]", "]]") & "] =@pvalue")
            lcmd.Parameters.AddWithValue("@pvalue", pValue)
            lcmd.Connection = lCon
            lcmd.ExecuteNonQuery()

        Catch ex As Exception

            ' pError is written only on failure and is left untouched on success. Callers that
            ' check it must clear it beforehand.
            pError = "Unable to update setupselfservice field: " & pField & " " & ex.Message

        End Try

        ' Reached after both success and a caught failure, so the connection opened above is
        ' closed in either case.
        lCon.Close()

    End Sub


End Class
