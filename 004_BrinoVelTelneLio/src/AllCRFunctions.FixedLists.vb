' Builds the choices for drop-down lists: option markup read from two question tables, fixed lists
' of time zones, date ranges and setup or admin pages, and translations from stored codes to
' offsets, labels or dates. The two query functions need an open connection and return a string of
' option tags, with the stored answer marked selected. The fixed-list routines fill a list control
' through AddItemtoCombo, and several are paired with a translator that reads the codes those
' lists store: PopTZ with TransTZ and PopRange with TransRange. Each routine adds to whatever the
' control already holds, so calling one twice on the same control duplicates its entries.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports TSHAK.Components
Imports System.Math
Imports VSFramework
Imports Telerik.Web.UI
Imports Telerik.Web.UI.Gantt

Partial Public Class AllCRFunctions
    ''' <summary>
    ''' Returns one option tag per row of appapplicationdd whose qseq matches WhichSeq (passed
    ''' through TU), in ddchoice order, or an empty string when nothing matches. Each choice is
    ''' trimmed and used as both value and text. A choice is marked selected when it equals the
    ''' trimmed Answer, so several rows with the same trimmed choice would all be selected. The
    ''' connection must already be open for ExecuteReader to run.
    ''' </summary>
    Public Shared Function PopAppQDD(ByVal WhichSeq As String, ByRef con As SqlConnection, ByVal Answer As String) As String
        Dim cmd As SqlCommand
        Dim dtr As SqlDataReader
        Dim MyString As String = ""
        Dim SelectedString As String

        cmd = New SqlCommand("select * from appapplicationdd where qseq=@qseq order by ddchoice", con)
        cmd.Parameters.AddWithValue("@qseq", TU(WhichSeq))
        dtr = cmd.ExecuteReader
        If dtr.HasRows Then
            Do While dtr.Read
                SelectedString = ""
                If Trim(Answer) = Trim(FN(dtr, "ddchoice")) Then SelectedString = " selected "
                MyString = MyString & "<option " & SelectedString & "value=""" & Trim(FN(dtr, "ddchoice")) & """>" & Trim(FN(dtr, "ddchoice")) & vbNewLine
            Loop
        End If
        ' The reader is closed before returning because the caller's connection cannot run another
        ' command while a reader on it is still open.
        dtr.Close()
        Return MyString
    End Function

    ''' <summary>
    ''' Works the same way as PopAppQDD, but reads invitequestionsdd. Each trimmed ddchoice is both
    ''' value and text, and the entry equal to the trimmed Answer is marked selected.
    ''' </summary>
    Public Shared Function PopInviteQDD(ByVal WhichSeq As String, ByRef con As SqlConnection, ByVal Answer As String) As String
        Dim cmd As SqlCommand
        Dim dtr As SqlDataReader
        Dim MyString As String = ""
        Dim SelectedString As String

        cmd = New SqlCommand("select * from invitequestionsdd where qseq=@qseq order by ddchoice", con)
        cmd.Parameters.AddWithValue("@qseq", TU(WhichSeq))
        dtr = cmd.ExecuteReader
        If dtr.HasRows Then
            Do While dtr.Read
                SelectedString = ""
                If Trim(Answer) = Trim(FN(dtr, "ddchoice")) Then SelectedString = " selected "
                MyString = MyString & "<option " & SelectedString & "value=""" & Trim(FN(dtr, "ddchoice")) & """>" & Trim(FN(dtr, "ddchoice")) & vbNewLine
            Loop
        End If
        dtr.Close()
        Return MyString
    End Function

    ''' <summary>
    ''' Adds a blank entry first, then nine zones. The codes stored as values are exactly the ones
    ''' TransTZ recognises.
    ''' </summary>
    Public Shared Sub PopTZ(ByVal WhichCombo As DropDownList)
        AddItemtoCombo(WhichCombo, "", "")
        AddItemtoCombo(WhichCombo, "ATLANTIC", "Atlantic")
        AddItemtoCombo(WhichCombo, "EASTERN", "Eastern")
        AddItemtoCombo(WhichCombo, "INDIANA", "Indiana (East)")
        AddItemtoCombo(WhichCombo, "CENTRAL", "Central")
        AddItemtoCombo(WhichCombo, "MOUNTAIN", "Mountain")
        AddItemtoCombo(WhichCombo, "ARIZONA", "Arizona")
        AddItemtoCombo(WhichCombo, "PACIFIC", "Pacific")
        AddItemtoCombo(WhichCombo, "ALASKA", "Alaska")
        AddItemtoCombo(WhichCombo, "HAWAII", "Hawaii")
    End Sub

    ''' <summary>
    ''' Maps a zone code from PopTZ to its standard-time hour offset from UTC, for example "PACIFIC"
    ''' to -8. INDIANA shares Eastern's -5 and ARIZONA shares Mountain's -7. A blank or unknown code
    ''' returns 0, which looks the same as a zero offset.
    ''' </summary>
    Public Shared Function TransTZ(ByVal TZ As String) As Integer
        Dim ReturnVal As Integer = 0
        Select Case TU(TZ)
            Case "ATLANTIC" : ReturnVal = -4
            Case "EASTERN" : ReturnVal = -5
            Case "CENTRAL" : ReturnVal = -6
            Case "INDIANA" : ReturnVal = -5
            Case "MOUNTAIN" : ReturnVal = -7
            Case "ARIZONA" : ReturnVal = -7
            Case "PACIFIC" : ReturnVal = -8
            Case "ALASKA" : ReturnVal = -9
            Case "HAWAII" : ReturnVal = -10
        End Select
        Return ReturnVal
    End Function

    ''' <summary>
    ''' Fills the list with a blank entry and then the range codes, shortest to longest. Every value
    ''' except the blank and "ALL" has a matching case in TransRange, and those two both fall
    ''' through there to the 1900 default.
    ''' </summary>
    Public Shared Sub PopRange(ByVal WhichCombo As DropDownList)
        Dim liD As New ListItem
        Dim li2 As New ListItem
        Dim li3 As New ListItem
        Dim li5 As New ListItem
        Dim li2W As New ListItem
        Dim li3W As New ListItem
        Dim li1M As New ListItem
        Dim li2M As New ListItem
        Dim li3M As New ListItem
        Dim li4M As New ListItem
        Dim li6M As New ListItem
        Dim li1Y As New ListItem
        Dim li2Y As New ListItem
        Dim liA As New ListItem
        liD.Value = "1D"
        li2.Value = "2D"
        li3.Value = "3D"
        li5.Value = "5D"
        li2W.Value = "2W"
        li3W.Value = "3W"
        li1M.Value = "1M"
        li2M.Value = "2M"
        li3M.Value = "3M"
        li4M.Value = "4M"
        li6M.Value = "6M"
        li1Y.Value = "1Y"
        li2Y.Value = "2Y"
        liA.Value = "ALL"
        liD.Text = "Last Day"
        li2.Text = "Last 2 Days"
        li3.Text = "Last 3 Days"
        li5.Text = "Last 5 Days"
        li2W.Text = "Last 2 Weeks"
        li3W.Text = "Last 3 Weeks"
        li1M.Text = "Last Month"
        li2M.Text = "Last 2 Months"
        li3M.Text = "Last 3 Months"
        li4M.Text = "Last 4 Months"
        li6M.Text = "Last 6 Months"
        li1Y.Text = "Last Year"
        li2Y.Text = "Last 2 Years"
        liA.Text = "Forever"
        ' Adding the string "" creates an item whose text and value are both empty. This gives a
        ' no-choice entry ahead of the ranges.
        WhichCombo.Items.Add("")
        WhichCombo.Items.Add(liD)
        WhichCombo.Items.Add(li2)
        WhichCombo.Items.Add(li3)
        WhichCombo.Items.Add(li5)
        WhichCombo.Items.Add(li2W)
        WhichCombo.Items.Add(li3W)
        WhichCombo.Items.Add(li1M)
        WhichCombo.Items.Add(li2M)
        WhichCombo.Items.Add(li3M)
        WhichCombo.Items.Add(li4M)
        WhichCombo.Items.Add(li6M)
        WhichCombo.Items.Add(li1Y)
        WhichCombo.Items.Add(li2Y)
        WhichCombo.Items.Add(liA)
    End Sub

    ''' <summary>
    ''' Expands a one-letter posting code into a label. "P" means externally only and "E" means
    ''' both. Any other value, including blank, returns an empty string.
    ''' </summary>
    Public Shared Function TransPosted(ByVal WhichValue As String) As String
        Select Case TU(WhichValue)
            Case "N" : Return "Nowhere"
            Case "I" : Return "Internally"
            Case "P" : Return "Externally"
            Case "E" : Return "Internally/Externally"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Turns a range code from PopRange into the earliest date to include, counted back from Today,
    ''' so the result is always midnight. Months are counted as 31 days each (2M is 62 days, 4M is
    ''' 124), except 6M, which is 183 days. Years are 365 days each. For example, "2W" gives Today
    ''' minus 14 days. "ALL", blank and unknown codes keep 1/1/1900, which in effect sets no lower
    ''' bound.
    ''' </summary>
    Public Shared Function TransRange(ByVal WhichRange As String) As Date
        Dim ReturnDate As Date = CDate("1/1/1900")
        Select Case TU(WhichRange)
            Case "1D" : ReturnDate = DateAdd(DateInterval.Day, -1, Today)
            Case "2D" : ReturnDate = DateAdd(DateInterval.Day, -2, Today)
            Case "3D" : ReturnDate = DateAdd(DateInterval.Day, -3, Today)
            Case "5D" : ReturnDate = DateAdd(DateInterval.Day, -5, Today)
            Case "2W" : ReturnDate = DateAdd(DateInterval.Day, -14, Today)
            Case "3W" : ReturnDate = DateAdd(DateInterval.Day, -21, Today)
            Case "1M" : ReturnDate = DateAdd(DateInterval.Day, -31, Today)
            Case "2M" : ReturnDate = DateAdd(DateInterval.Day, -62, Today)
            Case "3M" : ReturnDate = DateAdd(DateInterval.Day, -93, Today)
            Case "4M" : ReturnDate = DateAdd(DateInterval.Day, -124, Today)
            Case "6M" : ReturnDate = DateAdd(DateInterval.Day, -183, Today)
            Case "1Y" : ReturnDate = DateAdd(DateInterval.Day, -365, Today)
            Case "2Y" : ReturnDate = DateAdd(DateInterval.Day, -730, Today)
        End Select
        Return ReturnDate
    End Function

    ''' <summary>
    ''' Each entry pairs a setup page file name with its label. Unlike PopTZ and PopRange, no blank
    ''' entry is added, so the first page starts out as the selection.
    ''' </summary>
    Public Shared Sub PopSSSetupTypes(ByVal WhichCombo As DropDownList)
        AddItemtoCombo(WhichCombo, "SSAddInfo.aspx", "Additional Info")
        AddItemtoCombo(WhichCombo, "SSAgreement.aspx", "Applicant Agreement")
        AddItemtoCombo(WhichCombo, "SSAppQ.aspx", "Application Questions")
        AddItemtoCombo(WhichCombo, "SSAttachments.aspx", "Attachments")
        AddItemtoCombo(WhichCombo, "SSBrowseReqs.aspx", "'Browse Open Reqs' Page")
        AddItemtoCombo(WhichCombo, "SSContactInfo.aspx", "Contact Information")
        AddItemtoCombo(WhichCombo, "SSContactUs.aspx", "'Contact Us' Page")
        AddItemtoCombo(WhichCombo, "SSCoverLetter.aspx", "Cover Letter")
        AddItemtoCombo(WhichCombo, "SSLinks.aspx", "Custom Links")
        AddItemtoCombo(WhichCombo, "SSEducation.aspx", "Education")
        AddItemtoCombo(WhichCombo, "SSEmpRef.aspx", "Employee Referral")
        AddItemtoCombo(WhichCombo, "SSForgotLogin.aspx", "Forgot Login Email")
        AddItemtoCombo(WhichCombo, "SSGeneral.aspx", "General")
        AddItemtoCombo(WhichCombo, "SSLogin.aspx", "Login Page")
        AddItemtoCombo(WhichCombo, "SSMilitaryHistory.aspx", "Military History")
        AddItemtoCombo(WhichCombo, "SSNPNotif.aspx", "New Position Notification")
        AddItemtoCombo(WhichCombo, "SSMisc.aspx", "Miscellaneous")
        AddItemtoCombo(WhichCombo, "SSPasswordGeneration.aspx", "Password Generation")
        AddItemtoCombo(WhichCombo, "SSPasswordRetrieval.aspx", "Password Retrieval")
        AddItemtoCombo(WhichCombo, "SSPersonalInfo.aspx", "Personal Information")
        AddItemtoCombo(WhichCombo, "SSPrevEmp.aspx", "Previous Employment")
        AddItemtoCombo(WhichCombo, "SSReferences.aspx", "References")
        AddItemtoCombo(WhichCombo, "SSReqQ.aspx", "Requisition Questions")
        AddItemtoCombo(WhichCombo, "SSResume.aspx", "Resume")
        AddItemtoCombo(WhichCombo, "SSSecurityClearance.aspx", "Security Clearance")
        AddItemtoCombo(WhichCombo, "SSSkills.aspx", "Skills")
    End Sub

    ''' <summary>
    ''' LicenseType is compared exactly, without TU. Only "1" gives the two-entry list. Every other
    ''' value, including blank, also adds the five agency portal pages ahead of those two.
    ''' </summary>
    Public Shared Sub PopWebsiteTypes(ByVal WhichCombo As RadComboBox, ByVal LicenseType As String)
        If LicenseType = "1" Then
            AddItemtoCombo(WhichCombo, "CareersMain.aspx", "Career Portal")
            AddItemtoCombo(WhichCombo, "OLGeneral.aspx", "E-Offer Letter")
        Else
            AddItemtoCombo(WhichCombo, "VPActions.aspx", "Agency Portal - Actions")
            AddItemtoCombo(WhichCombo, "VPAgencies.aspx", "Agency Portal - Agencies")
            AddItemtoCombo(WhichCombo, "VPEMails.aspx", "Agency Portal - Emails")
            AddItemtoCombo(WhichCombo, "VPInstructions.aspx", "Agency Portal - Instructions")
            AddItemtoCombo(WhichCombo, "VPSetup.aspx", "Agency Portal - Setup")
            AddItemtoCombo(WhichCombo, "CareersMain.aspx", "Career Portal")
            AddItemtoCombo(WhichCombo, "OLGeneral.aspx", "E-Offer Letter")
        End If
    End Sub
    ''' <summary>
    ''' Entries are grouped by label prefix: applicant pages, then requisition pages, then
    ''' correspondence. The groups are split by separator rows whose value is empty, so a handler
    ''' can tell a separator from a page by its value alone.
    ''' </summary>
    Public Shared Sub PopPBTypes(ByVal WhichCombo As RadComboBox)
        AddItemtoCombo(WhichCombo, "PBAppQuestions.aspx", "Applicant-Application Questions")
        AddItemtoCombo(WhichCombo, "PageBuilderInbox.aspx", "Applicant-Inbox")
        AddItemtoCombo(WhichCombo, "PBInviteQuestions.aspx", "Applicant-Interview Evaluation Form")
        AddItemtoCombo(WhichCombo, "PageBuilderAppMisc.aspx", "Applicant-Miscellaneous")
        AddItemtoCombo(WhichCombo, "NHPSetup.aspx", "Applicant-New Hire Process")
        AddItemtoCombo(WhichCombo, "PBOfferQuestions.aspx", "Applicant-Offer Approval Form")
        AddItemtoCombo(WhichCombo, "PBAppPopup.aspx", "Applicant-Applicant Popup")
        AddItemtoCombo(WhichCombo, "PageBuilderRefQA.aspx", "Applicant-Reference Questions")
        AddItemtoCombo(WhichCombo, "", "----------------------------------")
        AddItemtoCombo(WhichCombo, "PBCreateReqMain.aspx", "Requisition-Create Req Form")
        AddItemtoCombo(WhichCombo, "PageBuilderReqMisc.aspx", "Requisition-Miscellaneous")
        AddItemtoCombo(WhichCombo, "PBPrintReqEdit.aspx", "Requisition-Print Req Form")
        AddItemtoCombo(WhichCombo, "PageBuilderReqList.aspx", "Requisition-Requisition List")
        AddItemtoCombo(WhichCombo, "PBReqPopup.aspx", "Requisition-Requisition Popup")
        AddItemtoCombo(WhichCombo, "PageBuilderReqQuestions.aspx", "Requisition-Requisition Questions")
        AddItemtoCombo(WhichCombo, "", "----------------------------------")
        AddItemtoCombo(WhichCombo, "Correspondence.aspx", "Correspondence Templates")
    End Sub

    ''' <summary>
    ''' Lists the integration setup pages under one separator after the custom links entry. Only the
    ''' advanced applicant import entry varies.
    ''' </summary>
    Public Shared Sub PopLinkDD(ByVal WhichCombo As RadComboBox, ByVal HA As String)
        AddItemtoCombo(WhichCombo, "Links.aspx", "Custom Links")
        AddItemtoCombo(WhichCombo, "", "----------------------------------")
        AddItemtoCombo(WhichCombo, "LinkAbra.aspx", "Abra Suite")
        AddItemtoCombo(WhichCombo, "AccessPISetup.aspx", "AccessPI")
        AddItemtoCombo(WhichCombo, "LinkADP.aspx", "ADP")
        ' Both branches use the same label and differ only in the target page. HASetup.aspx is
        ' chosen when HA, passed through TU, equals "Y", and SVSetup.aspx for every other value,
        ' including blank.
        If TU(HA) = "Y" Then AddItemtoCombo(WhichCombo, "HASetup.aspx", "Advanced Applicant Import") Else AddItemtoCombo(WhichCombo, "SVSetup.aspx", "Advanced Applicant Import")
        AddItemtoCombo(WhichCombo, "LinkCostpoint.aspx", "Deltek Costpoint")
        AddItemtoCombo(WhichCombo, "LinkGCS.aspx", "Deltek GCS Premier")
        AddItemtoCombo(WhichCombo, "LinkVision.aspx", "Deltek Vision")
        AddItemtoCombo(WhichCombo, "LinkEBI.aspx", "EBI Background Screening")
        AddItemtoCombo(WhichCombo, "GallupSetup.aspx", "Gallup")
        AddItemtoCombo(WhichCombo, "GPSetup.aspx", "Great Plains")
        AddItemtoCombo(WhichCombo, "LinkHROffice.aspx", "HR Office")
        AddItemtoCombo(WhichCombo, "LinkHRXML.aspx", "HR-XML")
        AddItemtoCombo(WhichCombo, "InfoLinkSetup.aspx", "Kroll Background Checking")
        AddItemtoCombo(WhichCombo, "MIPSetup.aspx", "Sage Fund Accounting")
        AddItemtoCombo(WhichCombo, "UBSSetup.aspx", "Universal Background Screening")
    End Sub

    ''' <summary>
    ''' Each value carries a whichtable query parameter along with the page name, so one choice
    ''' picks both the code editor page and the table it opens on.
    ''' </summary>
    Public Shared Sub PopJobBoardCodeTypes(ByVal WhichCombo As DropDownList)
        AddItemtoCombo(WhichCombo, "CodeseQuest.aspx?whichtable=EQCLTIME", "eQuest")
        AddItemtoCombo(WhichCombo, "CodesHJ.aspx?whichtable=HJIND", "HotJobs")
        AddItemtoCombo(WhichCombo, "CodesMonster.aspx?whichtable=MONCITY", "Monster")
        AddItemtoCombo(WhichCombo, "Codes.aspx?whichtable=DICETT", "Dice")
        AddItemtoCombo(WhichCombo, "CodesCareerBuilder.aspx?whichtable=CBCY", "CareerBuilder")
    End Sub

    ''' <summary>
    ''' Fills the list with the user and password administration pages, each value being the page
    ''' file name.
    ''' </summary>
    Public Shared Sub PopSecurityDD(ByVal WhichCombo As RadComboBox)
        AddItemtoCombo(WhichCombo, "UserSummary.aspx", "Current User Statistics")
        AddItemtoCombo(WhichCombo, "GroupMaintenance.aspx", "Groups")
        AddItemtoCombo(WhichCombo, "LoginHistory.aspx", "Login History")
        AddItemtoCombo(WhichCombo, "PasswordRules.aspx", "Password Rules")
        AddItemtoCombo(WhichCombo, "ResetPasswords.aspx", "Reset Passwords")
        AddItemtoCombo(WhichCombo, "UserMaintenance.aspx", "Users")
    End Sub

    ''' <summary>
    ''' Fills the list with the bulk import, delete, copy and catalog pages, in label order, each
    ''' value being the page file name.
    ''' </summary>
    Public Shared Sub PopProcessesDD(ByVal WhichCombo As RadComboBox)
        AddItemtoCombo(WhichCombo, "CopyCodeTable.aspx", "Copy Code Table")
        AddItemtoCombo(WhichCombo, "FindPossibleDups.aspx", "Find Possible Duplicates")
        AddItemtoCombo(WhichCombo, "ImportApps.aspx", "Import Applicants")
        AddItemtoCombo(WhichCombo, "ImportAppReq.aspx", "Import Applicants/Connected Reqs")
        AddItemtoCombo(WhichCombo, "ImportCodeTable.aspx", "Import Code Table")
        AddItemtoCombo(WhichCombo, "ImportReqs.aspx", "Import Requisitions")
        AddItemtoCombo(WhichCombo, "ImportUsers.aspx", "Import Users")
        AddItemtoCombo(WhichCombo, "MassDeleteApps.aspx", "Mass Delete Applicants")
        AddItemtoCombo(WhichCombo, "SkillCatalog.aspx", "Skill Catalog")
    End Sub
End Class
