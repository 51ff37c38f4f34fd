' Fills ASP.NET drop-down and list-box controls with choices that are either read from the setup,
' setupattachments and codetables tables (or a table the caller names) or built from fixed column
' codes whose captions partly come from setup. Every method takes the control and an open
' SqlConnection, puts a blank entry first, then adds value/text pairs. Any data reader a method
' opens is closed before it returns. Captions configured in setup get a "(MiscN)" suffix so that
' the ones left blank can be recognised and dropped. The application-status list is also filtered
' by role flags the caller passes in.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Public Class AllCRFunctions

   ''' <summary>
   ''' Builds the requisition column chooser. Each item's value is a fixed column code such as
   ''' OLEVEL1 or MISC3, and its text is a caption. The caption is either fixed, taken from the
   ''' org1–org5 columns of setup, or returned by FindSetupField for setup's caption fields.
   ''' </summary>
   Public Shared Sub PopReqListCombo(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByRef con As SqlConnection)
      Dim cmd As SqlCommand
      Dim reader As SqlDataReader
      ' These defaults stay in place when setup has no rows or when the matching org column is
      ' blank or whitespace. Only non-blank values replace them.
      Dim OL1 As String = "Org Level1"
      Dim OL2 As String = "Org Level2"
      Dim OL3 As String = "Org Level3"
      Dim OL4 As String = "Org Level4"
      Dim OL5 As String = "Org Level5"

      cmd = New SqlCommand("select org1,org2,org3,org4,org5 from setup", con)
      reader = cmd.ExecuteReader
      ' Only the first setup row is read. Any further rows are ignored.
      If reader.HasRows = True Then
         reader.Read()
         If Len(Trim(FN(reader, "org1"))) > 0 Then
            OL1 = FN(reader, "org1")
         End If
         If Len(Trim(FN(reader, "org2"))) > 0 Then
            OL2 = FN(reader, "org2")
         End If
         If Len(Trim(FN(reader, "org3"))) > 0 Then
            OL3 = FN(reader, "org3")
         End If
         If Len(Trim(FN(reader, "org4"))) > 0 Then
            OL4 = FN(reader, "org4")
         End If
         If Len(Trim(FN(reader, "org5"))) > 0 Then
            OL5 = FN(reader, "org5")
         End If

      End If
      ' The reader is closed before the FindSetupField calls below, which receive the same
      ' connection. A SqlConnection without multiple active result sets allows only one open
      ' reader at a time.
      reader.Close()

      ' The SortedList is keyed by caption, so the combo ends up in caption order, not in the
      ' order of the Add calls. Add throws ArgumentException on a duplicate key, for example if an
      ' org caption in setup is set to "Status" or "Recruiter".
      Dim cst = New SortedList

      cst.Add("Status", "STATUS")
      cst.Add("Req Type", "TYPE")
      cst.Add("Date Requested", "OPENDATE")
      cst.Add("Date Needed", "DATENEEDED")
      cst.Add(FindSetupField("reqsupervisorcaption", "setup", con, ""), "SUPER")
      cst.Add(OL1, "OLEVEL1")
      cst.Add(OL2, "OLEVEL2")
      cst.Add(OL3, "OLEVEL3")
      cst.Add(OL4, "OLEVEL4")
      cst.Add(OL5, "OLEVEL5")
      cst.Add("Salary Grade", "SALARYGRADE")
      cst.Add("From Salary", "SALFROM")
      cst.Add("To Salary", "SALTO")
      cst.Add("Recruiter", "RECRUITER")
      cst.Add("Applicants Attached", "APPSATTACHED")
      cst.Add("Requisition Reason", "WHYOPEN")
      cst.Add("FT/PT", "FTPT")
      cst.Add("Attachments", "FORMS")
      ' The suffix keeps misc keys unique and marks unconfigured ones. A caption "Shift" gives
      ' "Shift (Misc1)", while an empty caption gives " (Misc1)", which the loop below filters
      ' out.
      cst.Add(FindSetupField("rmisc1caption", "setup", con, "") & " (Misc1)", "MISC1")
      cst.Add(FindSetupField("rmisc2caption", "setup", con, "") & " (Misc2)", "MISC2")
      cst.Add(FindSetupField("rmisc3caption", "setup", con, "") & " (Misc3)", "MISC3")
      cst.Add(FindSetupField("rmisc4caption", "setup", con, "") & " (Misc4)", "MISC4")
      cst.Add(FindSetupField("rmisc5caption", "setup", con, "") & " (Misc5)", "MISC5")
      cst.Add(FindSetupField("rmisc6caption", "setup", con, "") & " (Misc6)", "MISC6")
      cst.Add(FindSetupField("rmisc7caption", "setup", con, "") & " (Misc7)", "MISC7")
      cst.Add(FindSetupField("rmisc8caption", "setup", con, "") & " (Misc8)", "MISC8")
      cst.Add(FindSetupField("rmisc9caption", "setup", con, "") & " (Misc9)", "MISC9")
      cst.Add(FindSetupField("rmisc10caption", "setup", con, "") & " (Misc10)", "MISC10")
      cst.Add(FindSetupField("rmisc11caption", "setup", con, "") & " (Misc11)", "MISC11")
      cst.Add(FindSetupField("rmisc12caption", "setup", con, "") & " (Misc12)", "MISC12")
      cst.Add(FindSetupField("rmisc13caption", "setup", con, "") & " (Misc13)", "MISC13")
      cst.Add(FindSetupField("rmisc14caption", "setup", con, "") & " (Misc14)", "MISC14")
      cst.Add(FindSetupField("rmisc15caption", "setup", con, "") & " (Misc15)", "MISC15")
      cst.Add(FindSetupField("rmisc16caption", "setup", con, "") & " (Misc16)", "MISC16")
      cst.Add(FindSetupField("rmisc17caption", "setup", con, "") & " (Misc17)", "MISC17")
      cst.Add(FindSetupField("rmisc18caption", "setup", con, "") & " (Misc18)", "MISC18")
      cst.Add(FindSetupField("rmisc19caption", "setup", con, "") & " (Misc19)", "MISC19")
      cst.Add(FindSetupField("rmisc20caption", "setup", con, "") & " (Misc20)", "MISC20")
      cst.Add("Applicants Added Today", "APPSTODAY")
      cst.Add("# of Routings", "ROUTINGS")
      cst.Add("Days Open", "DAYSOPEN")
      cst.Add("Last Approval Date", "LASTAPPROVALDATE")
      cst.Add("First Approval Date", "FIRSTAPPROVALDATE")
      cst.Add("Hire Date", "HIREDATE")
      cst.Add("Days Between Open and Approval", "OPENTOAPPROVAL")
      cst.Add("Applicant Hired", "APPHIRED")
      cst.Add("Original Openings", "REALOPENINGS")
      cst.Add("Number Hired", "NUMBERHIRED")
      cst.Add("Openings Left", "OPENINGSLEFT")
      cst.Add("Post Until", "POSTUNTIL")
      cst.Add("Open Date", "POSTDATE")

      ' The blank entry is added before the sorted items, so it stays first and is what index 0
      ' selects.
      WhichCombo.Items.Add("")

      Dim de As DictionaryEntry

      Dim IDE As IDictionaryEnumerator = cst.GetEnumerator
      While IDE.MoveNext
         de = IDE.Current
         ' Trim removes the leading space of an unconfigured misc key, so " (Misc7)" becomes
         ' "(Misc7)", whose first five characters are "(Misc", and it is skipped. Every other key
         ' is added with its code as the value.
         If Left(Trim(de.Key), 5) <> "(Misc" Then
            Dim li As New ListItem
            li.Value = de.Value
            li.Text = de.Key

            WhichCombo.Items.Add(li)
         End If
      End While

      ' The combo starts on the blank entry, so no column is chosen.
      WhichCombo.SelectedIndex = 0

   End Sub
   ''' <summary>
   ''' Builds the inbox column chooser from two parallel arrays: cc holds the codes and ll the
   ''' labels at matching indices. Unlike PopReqListCombo, items appear in index order, not sorted
   ''' by label.
   ''' </summary>
   Public Shared Sub PopInboxCombo(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByRef con As SqlConnection)
      ' Both arrays have indices 0 to 62. Indices 3, 46 and 62 are never assigned, so they stay
      ' Nothing in both arrays.
      Dim cc(62) As String
      Dim ll(62) As String
      cc(0) = "APPDATE"
      cc(1) = "STATUS"

      cc(2) = "RESUME"
      cc(4) = "NOTES"
      cc(5) = "ADDNOTE"
      cc(6) = "ROUTINGS"
      cc(7) = "ROUTESTATS"
      cc(8) = "APPCORR"
      cc(9) = "ADDCORR"
      cc(10) = "INVITES"
      cc(11) = "SKILLS"
      cc(12) = "HISTORY"
      cc(13) = "APPLICATION"
      cc(14) = "ONLINEREQ"
      cc(15) = "REQS"
      cc(16) = "OFFER"
      cc(17) = "REFERENCES"

      cc(18) = "POSITION"
      cc(19) = "REFERRAL"
      cc(20) = "SALDES"
      cc(21) = "PHONE"
      cc(22) = "CITYSTATE"
      cc(23) = "APPFORMS"
      cc(24) = "SECURITYCLEARANCE"
      cc(25) = "MILITARYHISTORY"
      cc(26) = "MISC1"
      cc(27) = "MISC2"
      cc(28) = "MISC3"
      cc(29) = "MISC4"
      cc(30) = "MISC5"
      cc(31) = "MISC6"
      cc(32) = "MISC7"
      cc(33) = "MISC8"
      cc(34) = "MISC9"
      cc(35) = "MISC10"
      cc(36) = "MISC11"
      cc(37) = "MISC12"
      cc(38) = "MISC13"
      cc(39) = "MISC14"
      cc(40) = "MISC15"
      cc(41) = "MISC16"
      cc(42) = "MISC17"
      cc(43) = "MISC18"
      cc(44) = "MISC19"
      cc(45) = "MISC20"
      cc(47) = "STATUSACTION"
      cc(48) = "MAKEOFFER"
      cc(49) = "REQLISTCODE"
      cc(50) = "REQLISTDESC"
      cc(51) = "REQLISTBOTH"
      cc(52) = "REQLISTSTATUS"
      cc(53) = "REQLISTDESCSTATUS"
      cc(54) = "REQLISTASSIGN"
      cc(55) = "REQLISTDESCASSIGN"
      cc(56) = "REQLISTSCORE"
      cc(57) = "LASTASSIGNDATE"
      cc(58) = "APPLNUM"
      cc(59) = "USERRANKING"
      cc(60) = "ETHNIC"
      cc(61) = "GENDER"

      ll(0) = "Application Date"
      ll(1) = "Overall Status"
      ll(2) = "Resume"
      ll(4) = "Notes"
      ll(5) = "Add Note"
      ll(6) = "Routings"
      ll(7) = "Routing Stats"
      ll(8) = "Correspondence"
      ll(9) = "Send Email"
      ll(10) = "Interviews"
      ll(11) = "Experience"
      ll(12) = "History"
      ll(13) = "Application"
      ll(14) = "Web Requisition"
      ll(15) = "Assigned Requisitions Link"
      ll(16) = "Offers"
      ll(17) = "References"

      ll(18) = "Position Desired"
      ll(19) = "Referral Source"
      ll(20) = "Desired Salary"
      ll(21) = "Primary Phone"
      ll(22) = "City, State/Province"
      ll(23) = "Attachments"
      ll(24) = "Security Clearance"
      ll(25) = "Military History"
      ' An amisc caption left empty yields " (Misc1)" and similar, which the loop below recognises
      ' and drops.
      ll(26) = FindSetupField("amisc1caption", "setup", con, "") & " (Misc1)"
      ll(27) = FindSetupField("amisc2caption", "setup", con, "") & " (Misc2)"
      ll(28) = FindSetupField("amisc3caption", "setup", con, "") & " (Misc3)"
      ll(29) = FindSetupField("amisc4caption", "setup", con, "") & " (Misc4)"
      ll(30) = FindSetupField("amisc5caption", "setup", con, "") & " (Misc5)"
      ll(31) = FindSetupField("amisc6caption", "setup", con, "") & " (Misc6)"
      ll(32) = FindSetupField("amisc7caption", "setup", con, "") & " (Misc7)"
      ll(33) = FindSetupField("amisc8caption", "setup", con, "") & " (Misc8)"
      ll(34) = FindSetupField("amisc9caption", "setup", con, "") & " (Misc9)"
      ll(35) = FindSetupField("amisc10caption", "setup", con, "") & " (Misc10)"
      ll(36) = FindSetupField("amisc11caption", "setup", con, "") & " (Misc11)"
      ll(37) = FindSetupField("amisc12caption", "setup", con, "") & " (Misc12)"
      ll(38) = FindSetupField("amisc13caption", "setup", con, "") & " (Misc13)"
      ll(39) = FindSetupField("amisc14caption", "setup", con, "") & " (Misc14)"
      ll(40) = FindSetupField("amisc15caption", "setup", con, "") & " (Misc15)"
      ll(41) = FindSetupField("amisc16caption", "setup", con, "") & " (Misc16)"
      ll(42) = FindSetupField("amisc17caption", "setup", con, "") & " (Misc17)"
      ll(43) = FindSetupField("amisc18caption", "setup", con, "") & " (Misc18)"
      ll(44) = FindSetupField("amisc19caption", "setup", con, "") & " (Misc19)"
      ll(45) = FindSetupField("amisc20caption", "setup", con, "") & " (Misc20)"
      ll(47) = "Status Action"
      ll(48) = "Request Offer"
      ll(49) = "Attached Reqs (Code)"
      ll(50) = "Attached Reqs (Desc)"
      ll(51) = "Attached Reqs (Code: Desc)"
      ll(52) = "Attached Reqs (Code: Status)"
      ll(53) = "Attached Reqs (Desc: Status)"
      ll(54) = "Attached Reqs (Code: Assign Date)"
      ll(55) = "Attached Reqs (Desc: Assign Date)"
      ll(56) = "Attached Reqs (Desc: Score)"
      ll(57) = "Last Assign Date"
      ll(58) = "Applicant #"
      ll(59) = "User Ranking"
      ll(60) = "Ethnic Origin"
      ll(61) = "Gender"

      ' The blank entry is added first so that SelectedIndex 0 below selects it.
      WhichCombo.Items.Add("")

      Dim i As Integer
      ' The loop stops at 61, so index 62 is never visited.
      For i = 0 To 61
         ' An entry is added only if its label is not an unconfigured misc label, its code is
         ' non-blank and its label is non-blank. VB's Trim turns Nothing into "", so the
         ' unassigned gap indices pass the first test and are dropped by the code check.
         If Left(Trim(ll(i)), 5) <> "(Misc" Then
            If Len(Trim(cc(i))) > 0 Then
               Dim li As New ListItem
               li.Value = cc(i)
               li.Text = ll(i)
               If Len(Trim(ll(i))) > 0 Then
                  WhichCombo.Items.Add(li)
               End If
            End If
         End If
      Next

      WhichCombo.SelectedIndex = 0

   End Sub
   ''' <summary>
   ''' Fills the list box with a blank item followed by one item per setupattachments row, ordered
   ''' by file name. The value comes from seq and the text from filename. Unlike the combo methods,
   ''' no selection is set here.
   ''' </summary>
   Public Shared Sub PopAttachments(ByVal WhichBox As System.Web.UI.WebControls.ListBox, ByRef con As SqlConnection)
      AddItemtoList(WhichBox, "", "")
      Dim cmd As SqlCommand
      Dim reader As SqlDataReader
      cmd = New SqlCommand("select seq,filename from setupattachments order by filename", con)
      reader = cmd.ExecuteReader
      If reader.HasRows = True Then
         While reader.Read()
            AddItemtoList(WhichBox, TU(FN(reader, "seq")), FN(reader, "filename"))
         End While
      End If
      reader.Close()


   End Sub
   ''' <summary>
   ''' Fills a combo with seq/name pairs from the table named by WhichTable, ordered by name, after
   ''' a blank item, then selects the blank item.
   ''' </summary>
   Public Shared Sub PopJBAccount(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByVal WhichTable As String, ByRef con As SqlConnection)
      Dim cmd As SqlCommand
      Dim reader As SqlDataReader
      AddItemtoCombo(WhichCombo, "", "")
      ' WhichTable is inserted into the statement text as it is, so it must name a table that has
      ' seq and name columns.
      cmd = New SqlCommand("select seq,name from " & WhichTable & " order by name", con)
      reader = cmd.ExecuteReader
      If reader.HasRows = True Then
         While reader.Read()
            AddItemtoCombo(WhichCombo, TU(FN(reader, "seq")), FN(reader, "name"))
         End While
      End If
      reader.Close()
      WhichCombo.SelectedIndex = 0
   End Sub
   ''' <summary>
   ''' Lists the active application statuses (codetables rows with wtable 'ST') that the caller's
   ''' roles may use. Each item has the trimmed code as its value and the description as its text,
   ''' and the items are sorted by description after a blank first entry.
   ''' </summary>
   Public Shared Sub PopAppStatusCombo(ByVal WhichCombo As System.Web.UI.WebControls.DropDownList, ByRef con As SqlConnection, ByVal IsRecruiter As String, ByVal IsHM As String, ByVal IsEval As String, ByVal IsOverall As Boolean)
      WhichCombo.Items.Add("")
      Dim cmd As SqlCommand
      Dim reader As SqlDataReader
      Dim cst = New SortedList
      Dim de As DictionaryEntry
      If IsOverall = True Then
         ' With IsOverall, only statuses whose c1 is 'Y' are listed. In both queries isnull makes
         ' a NULL inactive column count as active, so only rows explicitly marked 'Y' are
         ' excluded.
         cmd = New SqlCommand("select code,descr,n1,c1 from codetables where wtable='ST' and c1='Y' and isnull(inactive,'')<>'Y' order by descr", con)
      Else
         cmd = New SqlCommand("select code,descr,n1,c1 from codetables where wtable='ST' and isnull(inactive,'')<>'Y' order by descr", con)
      End If
      reader = cmd.ExecuteReader
      If reader.HasRows = True Then
         While reader.Read()
            ' n1 is compared as text, so both the "1" and "1.00" forms of each value are matched.
            ' Any other value, such as "0", "8" or "1.5", matches no branch and the row is left
            ' out.
            Dim cc As String = TU(FN(reader, "n1"))
            If cc = "1" Then
               If TU(IsRecruiter) = "Y" Then
                  ' The Contains check keeps SortedList.Add from throwing on a repeated
                  ' description. The first row read for that description wins, and later rows with
                  ' the same descr but another code are ignored.
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            ElseIf cc = "1.00" Then
               If TU(IsRecruiter) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            ElseIf cc = "2" Then
               If TU(IsHM) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            ElseIf cc = "2.00" Then
               If TU(IsHM) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            ElseIf cc = "3" Then
               ' Values 3 to 7 behave as sums of the roles: recruiter 1, hiring manager 2,
               ' evaluator 4. For example, 6 admits a row if IsHM or IsEval is "Y". The second
               ' Contains check stops a user with both roles from adding the row twice.
               If TU(IsRecruiter) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
               If TU(IsHM) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            ElseIf cc = "3.00" Then
               If TU(IsRecruiter) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
               If TU(IsHM) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            ElseIf cc = "4" Then
               If TU(IsEval) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            ElseIf cc = "4.00" Then
               If TU(IsEval) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            ElseIf cc = "5" Then
               If TU(IsRecruiter) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
               If TU(IsEval) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            ElseIf cc = "5.00" Then
               If TU(IsRecruiter) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
               If TU(IsEval) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            ElseIf cc = "6" Then
               If TU(IsHM) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
               If TU(IsEval) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            ElseIf cc = "6.00" Then
               If TU(IsHM) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
               If TU(IsEval) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            ElseIf cc = "7" Then
               If TU(IsRecruiter) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
               If TU(IsHM) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
               If TU(IsEval) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            ElseIf cc = "7.00" Then
               If TU(IsRecruiter) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
               If TU(IsHM) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
               If TU(IsEval) = "Y" Then
                  If Not cst.Contains(FN(reader, "descr")) Then

                     cst.Add(FN(reader, "descr"), Trim(FN(reader, "code")))
                  End If
               End If
            End If
         End While
      End If
      reader.Close()

      ' If no status qualified, the loop is skipped and the combo holds only the blank entry.
      If cst.Keys.Count > 0 Then
         Dim IDE As IDictionaryEnumerator = cst.GetEnumerator
         While IDE.MoveNext

            de = IDE.Current

            ' Items come out in SortedList key order, so they are sorted by description regardless
            ' of the SQL order. The SQL order only decides which duplicate description is read
            ' first.
            AddItemtoCombo(WhichCombo, TU(CStr(de.Value)), Trim(CStr(de.Key)))

         End While

      End If
      ' The combo starts on the blank entry added at the top, so no status is preselected.
      WhichCombo.SelectedIndex = 0

   End Sub

End Class
