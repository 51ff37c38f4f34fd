Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.UI.Page
Imports Telerik.Web.UI

Partial Public Class AllCRFunctions

#Region "Functions.vb"

    ''' <summary>
    ''' Appends one item per editable code table to WhichCombo, then sorts the whole list. The combo
    ''' is not cleared first, so items already in it stay and are sorted along with the new ones.
    ''' Calling this twice on the same combo adds every item twice. SelValue picks the item to mark
    ''' as selected. Memory is used only for the DICETT check. The connection is opened here and
    ''' closed at the end.
    ''' </summary>
    Public Shared Sub PopCodeTablesDropDown(ByVal WhichCombo As RadComboBox, ByVal ConString As String, ByVal SelValue As String, ByVal Memory As String)
        ' The Using block disposes SQLconn when control leaves it, also when a query or a column
        ' read throws. In that case the items added so far stay in WhichCombo, the rest are never
        ' added, and the sort at the end does not run, so the list is left partly filled and in
        ' insertion order.
        Using SQLconn As New SqlConnection(ConString)
        ' The connection must be open before either ExecuteReader call. An unreachable server or a
        ' failed login makes this call throw, and at that point nothing has been added to
        ' WhichCombo.
        SQLconn.Open()

        ' CMD is assigned twice, once for setup and once for setupsystem. The first command object
        ' is not referenced again after its reader has been opened.
        Dim CMD As SqlCommand
        ' DR is forward-only, so FN can read a column only from the row that the last Read moved
        ' to. For that reason each query calls Read once, after HasRows, before any column is
        ' read, and never moves past that first row.
        Dim DR As SqlDataReader
        ' Each label stays Nothing unless its field passes the caption and type check. The Add
        ' blocks further down test for exactly that.
        Dim tAppMisc1 As String
        ' tAppMisc2 to tAppMisc20 follow the same pattern as tAppMisc1. Each is set in at most one
        ' place in the setup block and read in exactly one Add block, the one whose code A2 to A20
        ' has the same number.
        Dim tAppMisc2 As String
        Dim tAppMisc3 As String
        Dim tAppMisc4 As String
        Dim tAppMisc5 As String
        Dim tAppMisc6 As String
        Dim tAppMisc7 As String
        Dim tAppMisc8 As String
        Dim tAppMisc9 As String
        Dim tAppMisc10 As String
        Dim tAppMisc11 As String
        Dim tAppMisc12 As String
        Dim tAppMisc13 As String
        Dim tAppMisc14 As String
        Dim tAppMisc15 As String
        Dim tAppMisc16 As String
        Dim tAppMisc17 As String
        Dim tAppMisc18 As String
        Dim tAppMisc19 As String
        Dim tAppMisc20 As String
        ' tARMisc1 to tARMisc10 are set only from the setupsystem row, after the setup reader has
        ' been closed. They feed only the items with codes AR1 to AR10.
        Dim tARMisc1 As String
        Dim tARMisc2 As String
        Dim tARMisc3 As String
        Dim tARMisc4 As String
        Dim tARMisc5 As String
        Dim tARMisc6 As String
        Dim tARMisc7 As String
        Dim tARMisc8 As String
        Dim tARMisc9 As String
        Dim tARMisc10 As String
        ' tReqMisc1 to tReqMisc20 are filled from the same setup row as the Applicant labels,
        ' before that reader is closed. They are read only by the Requisition Add blocks.
        Dim tReqMisc1 As String
        Dim tReqMisc2 As String
        Dim tReqMisc3 As String
        Dim tReqMisc4 As String
        Dim tReqMisc5 As String
        Dim tReqMisc6 As String
        Dim tReqMisc7 As String
        Dim tReqMisc8 As String
        Dim tReqMisc9 As String
        Dim tReqMisc10 As String
        Dim tReqMisc11 As String
        Dim tReqMisc12 As String
        Dim tReqMisc13 As String
        Dim tReqMisc14 As String
        Dim tReqMisc15 As String
        Dim tReqMisc16 As String
        Dim tReqMisc17 As String
        Dim tReqMisc18 As String
        Dim tReqMisc19 As String
        Dim tReqMisc20 As String
        ' Every column of setup is read. The checks below look up forty caption and type columns
        ' by name, so these names must match the setup columns.
        CMD = New SqlCommand("select * from setup", SQLconn)
        ' The query runs here. If the setup table does not exist or the login lacks access to it,
        ' ExecuteReader throws a SqlException, and the method ends before any item is added.
        DR = CMD.ExecuteReader
        ' All fixed items, all Applicant and Requisition custom items and the DICETT item are
        ' added only inside this block. If setup has no rows, the drop-down gets at most the
        ' Applicant/Req items read from setupsystem below. Only the first row of setup is read;
        ' any other rows are ignored.
        If DR.HasRows Then
            ' Because HasRows is True, this Read returns True and moves the reader onto the first
            ' row. Without it any column read would fail, because a new reader is positioned
            ' before the first row.
            DR.Read()

            ' A custom Applicant field is listed only when its caption is not blank and its type
            ' column, after TU, equals "Y". Both sides of And are evaluated, so FN runs on both
            ' columns even when the caption is blank. The caption is trimmed and tagged with its
            ' slot. For example, caption " Shift " in slot 1 becomes "Shift (Applicant Misc1)",
            ' which keeps two fields with the same caption apart in the list.
            If Len(Trim(FN(DR, "amisc1caption"))) > 0 And TU(FN(DR, "amisc1type")) = "Y" Then
                ' The caption is read a second time here for the label instead of reusing the
                ' value from the test. A caption of only spaces, such as "   ", has Len 0 after
                ' Trim, so tAppMisc1 stays Nothing even when the type column gives "Y".
                tAppMisc1 = Trim(FN(DR, "amisc1caption")) + " (Applicant Misc1)"
            End If
            ' The slot number appears four times for each field: in the caption column name, in
            ' the type column name, in the label suffix and, further down, in the item code. All
            ' four must change together. If one is missed, one field's caption is listed against
            ' another field's table.
            If Len(Trim(FN(DR, "amisc2caption"))) > 0 And TU(FN(DR, "amisc2type")) = "Y" Then
                ' Example: caption "Division" in slot 2, with a type column that gives "Y", yields
                ' "Division (Applicant Misc2)". Later an item with that text and Value
                ' "Codes.aspx?whichtable=A2" is added. With any other type result tAppMisc2 stays
                ' Nothing and no A2 item is added.
                tAppMisc2 = Trim(FN(DR, "amisc2caption")) + " (Applicant Misc2)"
            End If
            If Len(Trim(FN(DR, "amisc3caption"))) > 0 And TU(FN(DR, "amisc3type")) = "Y" Then
                tAppMisc3 = Trim(FN(DR, "amisc3caption")) + " (Applicant Misc3)"
            End If
            If Len(Trim(FN(DR, "amisc4caption"))) > 0 And TU(FN(DR, "amisc4type")) = "Y" Then
                tAppMisc4 = Trim(FN(DR, "amisc4caption")) + " (Applicant Misc4)"
            End If
            If Len(Trim(FN(DR, "amisc5caption"))) > 0 And TU(FN(DR, "amisc5type")) = "Y" Then
                tAppMisc5 = Trim(FN(DR, "amisc5caption")) + " (Applicant Misc5)"
            End If
            If Len(Trim(FN(DR, "amisc6caption"))) > 0 And TU(FN(DR, "amisc6type")) = "Y" Then
                tAppMisc6 = Trim(FN(DR, "amisc6caption")) + " (Applicant Misc6)"
            End If
            If Len(Trim(FN(DR, "amisc7caption"))) > 0 And TU(FN(DR, "amisc7type")) = "Y" Then
                tAppMisc7 = Trim(FN(DR, "amisc7caption")) + " (Applicant Misc7)"
            End If
            If Len(Trim(FN(DR, "amisc8caption"))) > 0 And TU(FN(DR, "amisc8type")) = "Y" Then
                tAppMisc8 = Trim(FN(DR, "amisc8caption")) + " (Applicant Misc8)"
            End If
            If Len(Trim(FN(DR, "amisc9caption"))) > 0 And TU(FN(DR, "amisc9type")) = "Y" Then
                tAppMisc9 = Trim(FN(DR, "amisc9caption")) + " (Applicant Misc9)"
            End If
            If Len(Trim(FN(DR, "amisc10caption"))) > 0 And TU(FN(DR, "amisc10type")) = "Y" Then
                ' Column names and suffix use the plain slot number, so slot 10 reads
                ' amisc10caption and amisc10type and its label ends in "(Applicant Misc10)".
                tAppMisc10 = Trim(FN(DR, "amisc10caption")) + " (Applicant Misc10)"
            End If
            If Len(Trim(FN(DR, "amisc11caption"))) > 0 And TU(FN(DR, "amisc11type")) = "Y" Then
                tAppMisc11 = Trim(FN(DR, "amisc11caption")) + " (Applicant Misc11)"
            End If
            If Len(Trim(FN(DR, "amisc12caption"))) > 0 And TU(FN(DR, "amisc12type")) = "Y" Then
                tAppMisc12 = Trim(FN(DR, "amisc12caption")) + " (Applicant Misc12)"
            End If
            If Len(Trim(FN(DR, "amisc13caption"))) > 0 And TU(FN(DR, "amisc13type")) = "Y" Then
                tAppMisc13 = Trim(FN(DR, "amisc13caption")) + " (Applicant Misc13)"
            End If
            If Len(Trim(FN(DR, "amisc14caption"))) > 0 And TU(FN(DR, "amisc14type")) = "Y" Then
                tAppMisc14 = Trim(FN(DR, "amisc14caption")) + " (Applicant Misc14)"
            End If
            If Len(Trim(FN(DR, "amisc15caption"))) > 0 And TU(FN(DR, "amisc15type")) = "Y" Then
                tAppMisc15 = Trim(FN(DR, "amisc15caption")) + " (Applicant Misc15)"
            End If
            If Len(Trim(FN(DR, "amisc16caption"))) > 0 And TU(FN(DR, "amisc16type")) = "Y" Then
                tAppMisc16 = Trim(FN(DR, "amisc16caption")) + " (Applicant Misc16)"
            End If
            If Len(Trim(FN(DR, "amisc17caption"))) > 0 And TU(FN(DR, "amisc17type")) = "Y" Then
                tAppMisc17 = Trim(FN(DR, "amisc17caption")) + " (Applicant Misc17)"
            End If
            If Len(Trim(FN(DR, "amisc18caption"))) > 0 And TU(FN(DR, "amisc18type")) = "Y" Then
                tAppMisc18 = Trim(FN(DR, "amisc18caption")) + " (Applicant Misc18)"
            End If
            If Len(Trim(FN(DR, "amisc19caption"))) > 0 And TU(FN(DR, "amisc19type")) = "Y" Then
                tAppMisc19 = Trim(FN(DR, "amisc19caption")) + " (Applicant Misc19)"
            End If
            ' Applicant slots stop at 20. No setup column for a higher slot is read anywhere in
            ' this method.
            If Len(Trim(FN(DR, "amisc20caption"))) > 0 And TU(FN(DR, "amisc20type")) = "Y" Then
                tAppMisc20 = Trim(FN(DR, "amisc20caption")) + " (Applicant Misc20)"
            End If
            ' Same rule for the twenty Requisition fields. Their items use codes R1 to R20 and the
            ' suffix "(Requisition MiscN)".
            If Len(Trim(FN(DR, "rmisc1caption"))) > 0 And TU(FN(DR, "rmisc1type")) = "Y" Then
                ' Requisition columns use the prefix r instead of a, as in rmisc1caption and
                ' rmisc1type. The test is otherwise the same, so a blank caption, or a type that
                ' does not give "Y", leaves tReqMisc1 Nothing.
                tReqMisc1 = Trim(FN(DR, "rmisc1caption")) + " (Requisition Misc1)"
            End If
            If Len(Trim(FN(DR, "rmisc2caption"))) > 0 And TU(FN(DR, "rmisc2type")) = "Y" Then
                tReqMisc2 = Trim(FN(DR, "rmisc2caption")) + " (Requisition Misc2)"
            End If
            If Len(Trim(FN(DR, "rmisc3caption"))) > 0 And TU(FN(DR, "rmisc3type")) = "Y" Then
                tReqMisc3 = Trim(FN(DR, "rmisc3caption")) + " (Requisition Misc3)"
            End If
            If Len(Trim(FN(DR, "rmisc4caption"))) > 0 And TU(FN(DR, "rmisc4type")) = "Y" Then
                tReqMisc4 = Trim(FN(DR, "rmisc4caption")) + " (Requisition Misc4)"
            End If
            If Len(Trim(FN(DR, "rmisc5caption"))) > 0 And TU(FN(DR, "rmisc5type")) = "Y" Then
                tReqMisc5 = Trim(FN(DR, "rmisc5caption")) + " (Requisition Misc5)"
            End If
            If Len(Trim(FN(DR, "rmisc6caption"))) > 0 And TU(FN(DR, "rmisc6type")) = "Y" Then
                tReqMisc6 = Trim(FN(DR, "rmisc6caption")) + " (Requisition Misc6)"
            End If
            If Len(Trim(FN(DR, "rmisc7caption"))) > 0 And TU(FN(DR, "rmisc7type")) = "Y" Then
                tReqMisc7 = Trim(FN(DR, "rmisc7caption")) + " (Requisition Misc7)"
            End If
            If Len(Trim(FN(DR, "rmisc8caption"))) > 0 And TU(FN(DR, "rmisc8type")) = "Y" Then
                tReqMisc8 = Trim(FN(DR, "rmisc8caption")) + " (Requisition Misc8)"
            End If
            If Len(Trim(FN(DR, "rmisc9caption"))) > 0 And TU(FN(DR, "rmisc9type")) = "Y" Then
                tReqMisc9 = Trim(FN(DR, "rmisc9caption")) + " (Requisition Misc9)"
            End If
            If Len(Trim(FN(DR, "rmisc10caption"))) > 0 And TU(FN(DR, "rmisc10type")) = "Y" Then
                ' Example: rmisc10caption "Location", with a type that gives "Y", yields "Location
                ' (Requisition Misc10)". It is later listed with Value
                ' "Codes.aspx?whichtable=R10".
                tReqMisc10 = Trim(FN(DR, "rmisc10caption")) + " (Requisition Misc10)"
            End If
            If Len(Trim(FN(DR, "rmisc11caption"))) > 0 And TU(FN(DR, "rmisc11type")) = "Y" Then
                tReqMisc11 = Trim(FN(DR, "rmisc11caption")) + " (Requisition Misc11)"
            End If
            If Len(Trim(FN(DR, "rmisc12caption"))) > 0 And TU(FN(DR, "rmisc12type")) = "Y" Then
                tReqMisc12 = Trim(FN(DR, "rmisc12caption")) + " (Requisition Misc12)"
            End If
            If Len(Trim(FN(DR, "rmisc13caption"))) > 0 And TU(FN(DR, "rmisc13type")) = "Y" Then
                tReqMisc13 = Trim(FN(DR, "rmisc13caption")) + " (Requisition Misc13)"
            End If
            If Len(Trim(FN(DR, "rmisc14caption"))) > 0 And TU(FN(DR, "rmisc14type")) = "Y" Then
                tReqMisc14 = Trim(FN(DR, "rmisc14caption")) + " (Requisition Misc14)"
            End If
            If Len(Trim(FN(DR, "rmisc15caption"))) > 0 And TU(FN(DR, "rmisc15type")) = "Y" Then
                tReqMisc15 = Trim(FN(DR, "rmisc15caption")) + " (Requisition Misc15)"
            End If
            If Len(Trim(FN(DR, "rmisc16caption"))) > 0 And TU(FN(DR, "rmisc16type")) = "Y" Then
                tReqMisc16 = Trim(FN(DR, "rmisc16caption")) + " (Requisition Misc16)"
            End If
            If Len(Trim(FN(DR, "rmisc17caption"))) > 0 And TU(FN(DR, "rmisc17type")) = "Y" Then
                tReqMisc17 = Trim(FN(DR, "rmisc17caption")) + " (Requisition Misc17)"
            End If
            If Len(Trim(FN(DR, "rmisc18caption"))) > 0 And TU(FN(DR, "rmisc18type")) = "Y" Then
                tReqMisc18 = Trim(FN(DR, "rmisc18caption")) + " (Requisition Misc18)"
            End If
            If Len(Trim(FN(DR, "rmisc19caption"))) > 0 And TU(FN(DR, "rmisc19type")) = "Y" Then
                tReqMisc19 = Trim(FN(DR, "rmisc19caption")) + " (Requisition Misc19)"
            End If
            ' This is the last read from the setup row. Everything added below depends only on the
            ' forty labels, SelValue and Memory, and not on DR.
            If Len(Trim(FN(DR, "rmisc20caption"))) > 0 And TU(FN(DR, "rmisc20type")) = "Y" Then
                tReqMisc20 = Trim(FN(DR, "rmisc20caption")) + " (Requisition Misc20)"
            End If
            ' These fixed tables are listed whenever setup has a row. Value is the page to open.
            ' For most tables that is Codes.aspx with the table code in whichtable. Some tables
            ' have their own page, and their Value holds no code, so the selection code cannot be
            ' read back from Value. For example, code ST selects the item whose Value is
            ' AppStatusCodes.aspx.
            Dim X As New RadComboBoxItem
            ' SelValue goes through TU and is then compared with each item's code. Every code in
            ' this method is different, so at most one item ends up selected. If SelValue matches
            ' no code, or matches a custom field that is turned off, no item is selected.
            If TU(SelValue) = "ST" Then X.Selected = True
            X.Value = "AppStatusCodes.aspx"
            X.Text = "Applicant Statuses"
            ' Selected, Value and Text are all set before Add, so each item enters the collection
            ' complete. Apart from the final reordering, nothing later in the method changes an
            ' item once it has been added.
            WhichCombo.Items.Add(X)
            Dim X2 As New RadComboBoxItem
            ' For most Codes.aspx items the code appears twice: in the SelValue test and after
            ' whichtable=. If only one of them is changed, the item opens one table while being
            ' selected for a different code.
            If TU(SelValue) = "RANK" Then X2.Selected = True
            X2.Value = "Codes.aspx?whichtable=RANK"
            X2.Text = "Applicant Rankings"
            ' Add appends at the end of Items. That position lasts only until SortItems runs at
            ' the end of the method.
            WhichCombo.Items.Add(X2)
            Dim X3 As New RadComboBoxItem
            If TU(SelValue) = "DG" Then X3.Selected = True
            X3.Value = "Codes.aspx?whichtable=DG"
            X3.Text = "Degrees"
            WhichCombo.Items.Add(X3)
            Dim X4 As New RadComboBoxItem
            If TU(SelValue) = "EE" Then X4.Selected = True
            X4.Value = "Codes.aspx?whichtable=EE"
            X4.Text = "EEO Classes"
            WhichCombo.Items.Add(X4)
            Dim X5 As New RadComboBoxItem
            ' Each test compares the whole result of TU with the code. It is an equality test, not
            ' a prefix match, so a longer code such as EMPREFREL is selected only by an exact
            ' match.
            If TU(SelValue) = "EMPREFREL" Then X5.Selected = True
            X5.Value = "Codes.aspx?whichtable=EMPREFREL"
            X5.Text = "Employee Referral Relationships"
            WhichCombo.Items.Add(X5)
            Dim X6 As New RadComboBoxItem
            If TU(SelValue) = "ET" Then X6.Selected = True
            X6.Value = "Codes.aspx?whichtable=ET"
            X6.Text = "Ethnic Origins"
            WhichCombo.Items.Add(X6)
            Dim X7 As New RadComboBoxItem
            If TU(SelValue) = "MJ" Then X7.Selected = True
            X7.Value = "Codes.aspx?whichtable=MJ"
            X7.Text = "Majors"
            WhichCombo.Items.Add(X7)
            Dim X8 As New RadComboBoxItem
            If TU(SelValue) = "SECTYPE" Then X8.Selected = True
            X8.Value = "Codes.aspx?whichtable=SECTYPE"
            ' SECTYPE and SECAG share a prefix. Because each test is an equality, a SelValue that
            ' gives one of them selects only that item.
            X8.Text = "Security Clearance Types"
            WhichCombo.Items.Add(X8)
            Dim X9 As New RadComboBoxItem
            If TU(SelValue) = "SECAG" Then X9.Selected = True
            X9.Value = "Codes.aspx?whichtable=SECAG"
            X9.Text = "Security Clearance Agencies"
            ' These nine items are added every time setup has a row, whatever the custom field
            ' settings are.
            WhichCombo.Items.Add(X9)
            ' tAppMisc1 is still Nothing when its field was not turned on. Trim turns Nothing into
            ' an empty string, so Len is 0 and the item is skipped. When the label was set it
            ' always carries the slot suffix, so this test is true exactly when the field passed
            ' the check above.
            If Len(Trim(tAppMisc1)) > 0 Then
                Dim X10 As New RadComboBoxItem
                If TU(SelValue) = "A1" Then X10.Selected = True
                X10.Value = "Codes.aspx?whichtable=A1"
                ' Text is the full label, suffix included, so the sort orders these items by
                ' caption first. The suffix only separates items whose captions are equal.
                X10.Text = tAppMisc1
                WhichCombo.Items.Add(X10)
            End If
            If Len(Trim(tAppMisc2)) > 0 Then
                Dim X11 As New RadComboBoxItem
                If TU(SelValue) = "A2" Then X11.Selected = True
                X11.Value = "Codes.aspx?whichtable=A2"
                X11.Text = tAppMisc2
                WhichCombo.Items.Add(X11)
            End If
            If Len(Trim(tAppMisc3)) > 0 Then
                Dim X12 As New RadComboBoxItem
                If TU(SelValue) = "A3" Then X12.Selected = True
                X12.Value = "Codes.aspx?whichtable=A3"
                X12.Text = tAppMisc3
                WhichCombo.Items.Add(X12)
            End If
            If Len(Trim(tAppMisc4)) > 0 Then
                Dim X13 As New RadComboBoxItem
                If TU(SelValue) = "A4" Then X13.Selected = True
                X13.Value = "Codes.aspx?whichtable=A4"
                X13.Text = tAppMisc4
                WhichCombo.Items.Add(X13)
            End If
            ' Slots are independent. Slot 5 can be on while slots 1 to 4 are off, and then only
            ' slot 5 of that range gets an item.
            If Len(Trim(tAppMisc5)) > 0 Then
                Dim X14 As New RadComboBoxItem
                If TU(SelValue) = "A5" Then X14.Selected = True
                X14.Value = "Codes.aspx?whichtable=A5"
                X14.Text = tAppMisc5
                WhichCombo.Items.Add(X14)
            End If
            If Len(Trim(tAppMisc6)) > 0 Then
                Dim X15 As New RadComboBoxItem
                If TU(SelValue) = "A6" Then X15.Selected = True
                X15.Value = "Codes.aspx?whichtable=A6"
                X15.Text = tAppMisc6
                WhichCombo.Items.Add(X15)
            End If
            If Len(Trim(tAppMisc7)) > 0 Then
                Dim X16 As New RadComboBoxItem
                If TU(SelValue) = "A7" Then X16.Selected = True
                X16.Value = "Codes.aspx?whichtable=A7"
                X16.Text = tAppMisc7
                WhichCombo.Items.Add(X16)
            End If
            If Len(Trim(tAppMisc8)) > 0 Then
                Dim X17 As New RadComboBoxItem
                If TU(SelValue) = "A8" Then X17.Selected = True
                X17.Value = "Codes.aspx?whichtable=A8"
                X17.Text = tAppMisc8
                WhichCombo.Items.Add(X17)
            End If
            If Len(Trim(tAppMisc9)) > 0 Then
                Dim X18 As New RadComboBoxItem
                If TU(SelValue) = "A9" Then X18.Selected = True
                X18.Value = "Codes.aspx?whichtable=A9"
                X18.Text = tAppMisc9
                WhichCombo.Items.Add(X18)
            End If
            If Len(Trim(tAppMisc10)) > 0 Then
                Dim X19 As New RadComboBoxItem
                ' Because the sort compares text, two Applicant fields captioned "Shift" in slots
                ' 2 and 10 are listed as "Shift (Applicant Misc10)" before "Shift (Applicant
                ' Misc2)". The first character that differs is 1 against 2.
                If TU(SelValue) = "A10" Then X19.Selected = True
                X19.Value = "Codes.aspx?whichtable=A10"
                X19.Text = tAppMisc10
                WhichCombo.Items.Add(X19)
            End If
            If Len(Trim(tAppMisc11)) > 0 Then
                Dim X20 As New RadComboBoxItem
                If TU(SelValue) = "A11" Then X20.Selected = True
                X20.Value = "Codes.aspx?whichtable=A11"
                X20.Text = tAppMisc11
                WhichCombo.Items.Add(X20)
            End If
            If Len(Trim(tAppMisc12)) > 0 Then
                Dim X21 As New RadComboBoxItem
                If TU(SelValue) = "A12" Then X21.Selected = True
                X21.Value = "Codes.aspx?whichtable=A12"
                X21.Text = tAppMisc12
                WhichCombo.Items.Add(X21)
            End If
            If Len(Trim(tAppMisc13)) > 0 Then
                Dim X22 As New RadComboBoxItem
                If TU(SelValue) = "A13" Then X22.Selected = True
                X22.Value = "Codes.aspx?whichtable=A13"
                X22.Text = tAppMisc13
                WhichCombo.Items.Add(X22)
            End If
            If Len(Trim(tAppMisc14)) > 0 Then
                Dim X23 As New RadComboBoxItem
                If TU(SelValue) = "A14" Then X23.Selected = True
                X23.Value = "Codes.aspx?whichtable=A14"
                X23.Text = tAppMisc14
                WhichCombo.Items.Add(X23)
            End If
            If Len(Trim(tAppMisc15)) > 0 Then
                Dim X24 As New RadComboBoxItem
                If TU(SelValue) = "A15" Then X24.Selected = True
                X24.Value = "Codes.aspx?whichtable=A15"
                X24.Text = tAppMisc15
                WhichCombo.Items.Add(X24)
            End If
            If Len(Trim(tAppMisc16)) > 0 Then
                Dim X25 As New RadComboBoxItem
                If TU(SelValue) = "A16" Then X25.Selected = True
                X25.Value = "Codes.aspx?whichtable=A16"
                X25.Text = tAppMisc16
                WhichCombo.Items.Add(X25)
            End If
            If Len(Trim(tAppMisc17)) > 0 Then
                Dim X26 As New RadComboBoxItem
                If TU(SelValue) = "A17" Then X26.Selected = True
                X26.Value = "Codes.aspx?whichtable=A17"
                X26.Text = tAppMisc17
                WhichCombo.Items.Add(X26)
            End If
            If Len(Trim(tAppMisc18)) > 0 Then
                Dim X27 As New RadComboBoxItem
                If TU(SelValue) = "A18" Then X27.Selected = True
                X27.Value = "Codes.aspx?whichtable=A18"
                X27.Text = tAppMisc18
                WhichCombo.Items.Add(X27)
            End If
            If Len(Trim(tAppMisc19)) > 0 Then
                Dim X28 As New RadComboBoxItem
                If TU(SelValue) = "A19" Then X28.Selected = True
                X28.Value = "Codes.aspx?whichtable=A19"
                X28.Text = tAppMisc19
                WhichCombo.Items.Add(X28)
            End If
            If Len(Trim(tAppMisc20)) > 0 Then
                Dim X29 As New RadComboBoxItem
                If TU(SelValue) = "A20" Then X29.Selected = True
                X29.Value = "Codes.aspx?whichtable=A20"
                X29.Text = tAppMisc20
                WhichCombo.Items.Add(X29)
            End If
            ' When captions are equal, an Applicant field sorts before a Requisition field. For
            ' example, "Shift (Applicant Misc1)" comes before "Shift (Requisition Misc1)" because
            ' the texts first differ at A against R.
            If Len(Trim(tReqMisc1)) > 0 Then
                Dim X30 As New RadComboBoxItem
                If TU(SelValue) = "R1" Then X30.Selected = True
                ' The code after whichtable= must stay equal to the code in the SelValue test
                ' above. Requisition codes R1 to R20 and fixed codes such as RANK, RC, RF, RFC,
                ' RFT, RS and RT all begin with R. Each test is an exact equality, so none of them
                ' selects another code's item.
                X30.Value = "Codes.aspx?whichtable=R1"
                X30.Text = tReqMisc1
                WhichCombo.Items.Add(X30)
            End If
            If Len(Trim(tReqMisc2)) > 0 Then
                Dim X31 As New RadComboBoxItem
                If TU(SelValue) = "R2" Then X31.Selected = True
                X31.Value = "Codes.aspx?whichtable=R2"
                X31.Text = tReqMisc2
                WhichCombo.Items.Add(X31)
            End If
            If Len(Trim(tReqMisc3)) > 0 Then
                Dim X32 As New RadComboBoxItem
                If TU(SelValue) = "R3" Then X32.Selected = True
                X32.Value = "Codes.aspx?whichtable=R3"
                X32.Text = tReqMisc3
                WhichCombo.Items.Add(X32)
            End If
            If Len(Trim(tReqMisc4)) > 0 Then
                Dim X33 As New RadComboBoxItem
                If TU(SelValue) = "R4" Then X33.Selected = True
                X33.Value = "Codes.aspx?whichtable=R4"
                X33.Text = tReqMisc4
                WhichCombo.Items.Add(X33)
            End If
            If Len(Trim(tReqMisc5)) > 0 Then
                Dim X34 As New RadComboBoxItem
                ' Requisition slot 5 and Applicant slot 5 are separate fields with codes R5 and
                ' A5, read from different columns. Either one can be on without the other.
                If TU(SelValue) = "R5" Then X34.Selected = True
                X34.Value = "Codes.aspx?whichtable=R5"
                X34.Text = tReqMisc5
                WhichCombo.Items.Add(X34)
            End If
            If Len(Trim(tReqMisc6)) > 0 Then
                Dim X35 As New RadComboBoxItem
                If TU(SelValue) = "R6" Then X35.Selected = True
                X35.Value = "Codes.aspx?whichtable=R6"
                X35.Text = tReqMisc6
                WhichCombo.Items.Add(X35)
            End If
            If Len(Trim(tReqMisc7)) > 0 Then
                Dim X36 As New RadComboBoxItem
                If TU(SelValue) = "R7" Then X36.Selected = True
                X36.Value = "Codes.aspx?whichtable=R7"
                X36.Text = tReqMisc7
                WhichCombo.Items.Add(X36)
            End If
            If Len(Trim(tReqMisc8)) > 0 Then
                Dim X37 As New RadComboBoxItem
                If TU(SelValue) = "R8" Then X37.Selected = True
                X37.Value = "Codes.aspx?whichtable=R8"
                X37.Text = tReqMisc8
                WhichCombo.Items.Add(X37)
            End If
            If Len(Trim(tReqMisc9)) > 0 Then
                Dim X38 As New RadComboBoxItem
                If TU(SelValue) = "R9" Then X38.Selected = True
                X38.Value = "Codes.aspx?whichtable=R9"
                X38.Text = tReqMisc9
                WhichCombo.Items.Add(X38)
            End If
            If Len(Trim(tReqMisc10)) > 0 Then
                Dim X39 As New RadComboBoxItem
                If TU(SelValue) = "R10" Then X39.Selected = True
                X39.Value = "Codes.aspx?whichtable=R10"
                X39.Text = tReqMisc10
                WhichCombo.Items.Add(X39)
            End If
            If Len(Trim(tReqMisc11)) > 0 Then
                Dim X40 As New RadComboBoxItem
                If TU(SelValue) = "R11" Then X40.Selected = True
                X40.Value = "Codes.aspx?whichtable=R11"
                X40.Text = tReqMisc11
                WhichCombo.Items.Add(X40)
            End If
            If Len(Trim(tReqMisc12)) > 0 Then
                Dim X41 As New RadComboBoxItem
                If TU(SelValue) = "R12" Then X41.Selected = True
                X41.Value = "Codes.aspx?whichtable=R12"
                X41.Text = tReqMisc12
                WhichCombo.Items.Add(X41)
            End If
            If Len(Trim(tReqMisc13)) > 0 Then
                Dim X42 As New RadComboBoxItem
                If TU(SelValue) = "R13" Then X42.Selected = True
                X42.Value = "Codes.aspx?whichtable=R13"
                X42.Text = tReqMisc13
                WhichCombo.Items.Add(X42)
            End If
            If Len(Trim(tReqMisc14)) > 0 Then
                Dim X43 As New RadComboBoxItem
                If TU(SelValue) = "R14" Then X43.Selected = True
                X43.Value = "Codes.aspx?whichtable=R14"
                X43.Text = tReqMisc14
                WhichCombo.Items.Add(X43)
            End If
            If Len(Trim(tReqMisc15)) > 0 Then
                Dim X44 As New RadComboBoxItem
                If TU(SelValue) = "R15" Then X44.Selected = True
                X44.Value = "Codes.aspx?whichtable=R15"
                X44.Text = tReqMisc15
                WhichCombo.Items.Add(X44)
            End If
            If Len(Trim(tReqMisc16)) > 0 Then
                Dim X45 As New RadComboBoxItem
                If TU(SelValue) = "R16" Then X45.Selected = True
                X45.Value = "Codes.aspx?whichtable=R16"
                X45.Text = tReqMisc16
                WhichCombo.Items.Add(X45)
            End If
            If Len(Trim(tReqMisc17)) > 0 Then
                Dim X46 As New RadComboBoxItem
                If TU(SelValue) = "R17" Then X46.Selected = True
                X46.Value = "Codes.aspx?whichtable=R17"
                X46.Text = tReqMisc17
                WhichCombo.Items.Add(X46)
            End If
            If Len(Trim(tReqMisc18)) > 0 Then
                Dim X47 As New RadComboBoxItem
                If TU(SelValue) = "R18" Then X47.Selected = True
                X47.Value = "Codes.aspx?whichtable=R18"
                X47.Text = tReqMisc18
                WhichCombo.Items.Add(X47)
            End If
            If Len(Trim(tReqMisc19)) > 0 Then
                Dim X48 As New RadComboBoxItem
                If TU(SelValue) = "R19" Then X48.Selected = True
                X48.Value = "Codes.aspx?whichtable=R19"
                X48.Text = tReqMisc19
                WhichCombo.Items.Add(X48)
            End If
            If Len(Trim(tReqMisc20)) > 0 Then
                Dim X49 As New RadComboBoxItem
                If TU(SelValue) = "R20" Then X49.Selected = True
                X49.Value = "Codes.aspx?whichtable=R20"
                X49.Text = tReqMisc20
                ' One item is added for each label that was set in the Applicant and Requisition
                ' blocks, so between 0 and 40 custom items come from the setup row.
                WhichCombo.Items.Add(X49)
            End If
            ' The rest of the fixed tables follow the custom fields. Their position in this
            ' sequence has no effect on the final order, because the list is sorted at the end.
            Dim X50 As New RadComboBoxItem
            If TU(SelValue) = "NT" Then X50.Selected = True
            ' NT and N2 open their own pages, so neither code appears in any Value. Only the
            ' SelValue test ties each code to its item. For example, a SelValue that gives N2
            ' after TU selects the item whose Value is "ReqNoteTypeCodes.aspx".
            X50.Value = "AppNoteTypeCodes.aspx"
            X50.Text = "Applicant Note Types"
            WhichCombo.Items.Add(X50)
            Dim X51 As New RadComboBoxItem
            If TU(SelValue) = "N2" Then X51.Selected = True
            X51.Value = "ReqNoteTypeCodes.aspx"
            X51.Text = "Requisition Note Types"
            WhichCombo.Items.Add(X51)
            Dim X52 As New RadComboBoxItem
            If TU(SelValue) = "FA" Then X52.Selected = True
            ' FA and FR both use Codes.aspx and differ only in the whichtable code. Most of the
            ' remaining fixed items follow the same pattern.
            X52.Value = "Codes.aspx?whichtable=FA"
            X52.Text = "Applicant Attachment Types"
            WhichCombo.Items.Add(X52)
            Dim X53 As New RadComboBoxItem
            If TU(SelValue) = "FR" Then X53.Selected = True
            X53.Value = "Codes.aspx?whichtable=FR"
            X53.Text = "Requisition Attachment Types"
            WhichCombo.Items.Add(X53)
            Dim X54 As New RadComboBoxItem
            If TU(SelValue) = "ORG" Then X54.Selected = True
            ' ORG opens CodesOrg.aspx, and PD on the next item opens PDCodes.aspx. In both cases
            ' the code is not part of Value.
            X54.Value = "CodesOrg.aspx"
            X54.Text = "Organizations"
            WhichCombo.Items.Add(X54)
            Dim X54b As New RadComboBoxItem
            If TU(SelValue) = "PD" Then X54b.Selected = True
            X54b.Value = "PDCodes.aspx"
            X54b.Text = "Positions Desired"
            WhichCombo.Items.Add(X54b)
            Dim X55 As New RadComboBoxItem
            If TU(SelValue) = "RFC" Then X55.Selected = True
            X55.Value = "Codes.aspx?whichtable=RFC"
            X55.Text = "Referral Categories"
            WhichCombo.Items.Add(X55)
            Dim X56 As New RadComboBoxItem
            ' RF opens ReferralCodes.aspx, while RFC and RFT go through Codes.aspx with their code
            ' in whichtable.
            If TU(SelValue) = "RF" Then X56.Selected = True
            X56.Value = "ReferralCodes.aspx"
            X56.Text = "Referral Sources"
            WhichCombo.Items.Add(X56)
            Dim X57 As New RadComboBoxItem
            If TU(SelValue) = "RC" Then X57.Selected = True
            X57.Value = "ReqCostCodes.aspx"
            X57.Text = "Requisition Costs"
            WhichCombo.Items.Add(X57)
            Dim X58 As New RadComboBoxItem
            If TU(SelValue) = "RT" Then X58.Selected = True
            X58.Value = "Codes.aspx?whichtable=RT"
            ' RT and FTPT are fixed requisition tables. They are listed whenever setup has a row,
            ' unlike the R1 to R20 items, which depend on their caption and type columns.
            X58.Text = "Requisition Types"
            WhichCombo.Items.Add(X58)
            Dim X59 As New RadComboBoxItem
            If TU(SelValue) = "FTPT" Then X59.Selected = True
            X59.Value = "Codes.aspx?whichtable=FTPT"
            X59.Text = "Requisition FT/PT"
            WhichCombo.Items.Add(X59)
            Dim X60 As New RadComboBoxItem
            If TU(SelValue) = "RFT" Then X60.Selected = True
            X60.Value = "Codes.aspx?whichtable=RFT"
            X60.Text = "Functional Titles"
            WhichCombo.Items.Add(X60)
            Dim X61 As New RadComboBoxItem
            If TU(SelValue) = "SG" Then X61.Selected = True
            ' SG, RS and SK each open their own page, like ST, NT, N2, ORG, PD, RF and RC. These
            ' ten codes therefore cannot be read back from the selected item's Value.
            X61.Value = "SGCodes.aspx"
            X61.Text = "Salary Grades"
            WhichCombo.Items.Add(X61)
            Dim X62 As New RadComboBoxItem
            If TU(SelValue) = "RS" Then X62.Selected = True
            X62.Value = "ReqStatusCodes.aspx"
            X62.Text = "Requisition Statuses"
            WhichCombo.Items.Add(X62)
            Dim X63 As New RadComboBoxItem
            If TU(SelValue) = "SL" Then X63.Selected = True
            X63.Value = "Codes.aspx?whichtable=SL"
            X63.Text = "Schools"
            WhichCombo.Items.Add(X63)
            Dim X63b As New RadComboBoxItem
            If TU(SelValue) = "SKCAT" Then X63b.Selected = True
            X63b.Value = "Codes.aspx?whichtable=SKCAT"
            X63b.Text = "Skill Categories"
            ' SKCAT and SK are separate items. SKCAT goes through Codes.aspx, while SK opens
            ' SkillCodes.aspx.
            WhichCombo.Items.Add(X63b)
            Dim X64 As New RadComboBoxItem
            If TU(SelValue) = "SK" Then X64.Selected = True
            X64.Value = "SkillCodes.aspx"
            X64.Text = "Skills"
            WhichCombo.Items.Add(X64)
            Dim X65 As New RadComboBoxItem
            If TU(SelValue) = "SC" Then X65.Selected = True
            X65.Value = "Codes.aspx?whichtable=SC"
            X65.Text = "States"
            WhichCombo.Items.Add(X65)
            Dim X66 As New RadComboBoxItem
            If TU(SelValue) = "CY" Then X66.Selected = True
            X66.Value = "Codes.aspx?whichtable=CY"
            X66.Text = "Countries"
            WhichCombo.Items.Add(X66)
            Dim X67 As New RadComboBoxItem
            If TU(SelValue) = "WO" Then X67.Selected = True
            X67.Value = "Codes.aspx?whichtable=WO"
            X67.Text = "Requisition Reasons"
            WhichCombo.Items.Add(X67)
            Dim X68 As New RadComboBoxItem
            If TU(SelValue) = "USWS" Then X68.Selected = True
            X68.Value = "Codes.aspx?whichtable=USWS"
            X68.Text = "US Work Statuses"
            ' This second group has twenty-one fixed items. Together with the first nine, thirty
            ' fixed items are added whenever setup has a row.
            WhichCombo.Items.Add(X68)
            ' DICETT is listed only when positions 73 and 74 of Memory both give "Y" after TU. It
            ' does not depend on any setup column, but it is still inside the setup row block.
            If TU(ReadMemory(Memory, 73)) = "Y" And TU(ReadMemory(Memory, 74)) = "Y" Then
                Dim X75 As New RadComboBoxItem
                If TU(SelValue) = "DICETT" Then X75.Selected = True
                X75.Value = "Codes.aspx?whichtable=DICETT"
                X75.Text = "Dice Tax Term"
                ' DICETT is the only item whose presence depends on Memory. Every other item
                ' depends on setup or setupsystem.
                WhichCombo.Items.Add(X75)
            End If
        End If
        ' The first reader must be closed before ExecuteReader runs again on the same connection.
        ' An open SqlDataReader blocks further commands on that connection unless multiple active
        ' result sets are enabled, so the setupsystem query would throw.
        DR.Close()
        ' The shared Applicant/Req fields come from setupsystem, not from setup. This query runs
        ' even when setup had no row. Only its first row is used.
        CMD = New SqlCommand("select armisc1type,armisc2type,armisc3type,armisc4type,armisc5type,armisc6type,armisc7type,armisc8type,armisc9type,armisc10type,armisc1,armisc2,armisc3,armisc4,armisc5,armisc6,armisc7,armisc8,armisc9,armisc10 from setupsystem", SQLconn)
        ' Unlike the setup query, this one names its columns. Every column FN reads below must be
        ' in this list; a name that is not listed, such as armisc11, is not in the result.
        DR = CMD.ExecuteReader
        ' If setupsystem returns no rows, no AR label is set and no AR item is added. The reader
        ' is still closed after the block.
        If DR.HasRows Then
            ' As with setup, this Read moves the reader onto the first row, and any further rows
            ' are ignored.
            DR.Read()
            ' Here the caption column is armisc1 itself, not a separate caption column as in
            ' setup. The type column must still give "Y" after TU. The label gets the suffix
            ' "(Applicant/Req MiscN)", e.g. "Region (Applicant/Req Misc3)".
            If Len(Trim(FN(DR, "armisc1"))) > 0 And TU(FN(DR, "armisc1type")) = "Y" Then
                ' Example: armisc1 "Team", with armisc1type giving "Y", yields "Team
                ' (Applicant/Req Misc1)". It is later added with Value
                ' "Codes.aspx?whichtable=AR1".
                tARMisc1 = Trim(FN(DR, "armisc1")) + " (Applicant/Req Misc1)"
            End If
            If Len(Trim(FN(DR, "armisc2"))) > 0 And TU(FN(DR, "armisc2type")) = "Y" Then
                tARMisc2 = Trim(FN(DR, "armisc2")) + " (Applicant/Req Misc2)"
            End If
            If Len(Trim(FN(DR, "armisc3"))) > 0 And TU(FN(DR, "armisc3type")) = "Y" Then
                tARMisc3 = Trim(FN(DR, "armisc3")) + " (Applicant/Req Misc3)"
            End If
            If Len(Trim(FN(DR, "armisc4"))) > 0 And TU(FN(DR, "armisc4type")) = "Y" Then
                tARMisc4 = Trim(FN(DR, "armisc4")) + " (Applicant/Req Misc4)"
            End If
            If Len(Trim(FN(DR, "armisc5"))) > 0 And TU(FN(DR, "armisc5type")) = "Y" Then
                tARMisc5 = Trim(FN(DR, "armisc5")) + " (Applicant/Req Misc5)"
            End If
            If Len(Trim(FN(DR, "armisc6"))) > 0 And TU(FN(DR, "armisc6type")) = "Y" Then
                tARMisc6 = Trim(FN(DR, "armisc6")) + " (Applicant/Req Misc6)"
            End If
            If Len(Trim(FN(DR, "armisc7"))) > 0 And TU(FN(DR, "armisc7type")) = "Y" Then
                tARMisc7 = Trim(FN(DR, "armisc7")) + " (Applicant/Req Misc7)"
            End If
            If Len(Trim(FN(DR, "armisc8"))) > 0 And TU(FN(DR, "armisc8type")) = "Y" Then
                tARMisc8 = Trim(FN(DR, "armisc8")) + " (Applicant/Req Misc8)"
            End If
            If Len(Trim(FN(DR, "armisc9"))) > 0 And TU(FN(DR, "armisc9type")) = "Y" Then
                tARMisc9 = Trim(FN(DR, "armisc9")) + " (Applicant/Req Misc9)"
            End If
            If Len(Trim(FN(DR, "armisc10"))) > 0 And TU(FN(DR, "armisc10type")) = "Y" Then
                ' Slot 10 is the last shared slot, and the select list above has no columns for
                ' higher slots.
                tARMisc10 = Trim(FN(DR, "armisc10")) + " (Applicant/Req Misc10)"
            End If
            ' Codes AR1 to AR10. These items are added last, but the sort below places them by
            ' their text.
            If Len(Trim(tARMisc1)) > 0 Then
                ' The item variables X100 to X190 step by ten. These names have no effect on order
                ' or selection.
                Dim X100 As New RadComboBoxItem
                If TU(SelValue) = "AR1" Then X100.Selected = True
                ' AR1 and A1 are different codes. A SelValue that gives AR1 after TU selects this
                ' item and never the Applicant Misc1 item, and the reverse holds for A1.
                X100.Value = "Codes.aspx?whichtable=AR1"
                X100.Text = tARMisc1
                WhichCombo.Items.Add(X100)
            End If
            If Len(Trim(tARMisc2)) > 0 Then
                Dim X110 As New RadComboBoxItem
                If TU(SelValue) = "AR2" Then X110.Selected = True
                X110.Value = "Codes.aspx?whichtable=AR2"
                X110.Text = tARMisc2
                WhichCombo.Items.Add(X110)
            End If
            If Len(Trim(tARMisc3)) > 0 Then
                Dim X120 As New RadComboBoxItem
                If TU(SelValue) = "AR3" Then X120.Selected = True
                X120.Value = "Codes.aspx?whichtable=AR3"
                X120.Text = tARMisc3
                WhichCombo.Items.Add(X120)
            End If
            If Len(Trim(tARMisc4)) > 0 Then
                Dim X130 As New RadComboBoxItem
                If TU(SelValue) = "AR4" Then X130.Selected = True
                X130.Value = "Codes.aspx?whichtable=AR4"
                X130.Text = tARMisc4
                WhichCombo.Items.Add(X130)
            End If
            If Len(Trim(tARMisc5)) > 0 Then
                Dim X140 As New RadComboBoxItem
                If TU(SelValue) = "AR5" Then X140.Selected = True
                X140.Value = "Codes.aspx?whichtable=AR5"
                X140.Text = tARMisc5
                WhichCombo.Items.Add(X140)
            End If
            If Len(Trim(tARMisc6)) > 0 Then
                Dim X150 As New RadComboBoxItem
                If TU(SelValue) = "AR6" Then X150.Selected = True
                X150.Value = "Codes.aspx?whichtable=AR6"
                X150.Text = tARMisc6
                WhichCombo.Items.Add(X150)
            End If
            If Len(Trim(tARMisc7)) > 0 Then
                Dim X160 As New RadComboBoxItem
                If TU(SelValue) = "AR7" Then X160.Selected = True
                X160.Value = "Codes.aspx?whichtable=AR7"
                X160.Text = tARMisc7
                WhichCombo.Items.Add(X160)
            End If
            If Len(Trim(tARMisc8)) > 0 Then
                Dim X170 As New RadComboBoxItem
                If TU(SelValue) = "AR8" Then X170.Selected = True
                X170.Value = "Codes.aspx?whichtable=AR8"
                X170.Text = tARMisc8
                WhichCombo.Items.Add(X170)
            End If
            If Len(Trim(tARMisc9)) > 0 Then
                Dim X180 As New RadComboBoxItem
                If TU(SelValue) = "AR9" Then X180.Selected = True
                X180.Value = "Codes.aspx?whichtable=AR9"
                X180.Text = tARMisc9
                WhichCombo.Items.Add(X180)
            End If
            If Len(Trim(tARMisc10)) > 0 Then
                Dim X190 As New RadComboBoxItem
                If TU(SelValue) = "AR10" Then X190.Selected = True
                X190.Value = "Codes.aspx?whichtable=AR10"
                X190.Text = tARMisc10
                WhichCombo.Items.Add(X190)
            End If
        End If
        ' The second reader is closed before the connection, in the same order as for the first
        ' reader.
        DR.Close()

        ' All readers are closed by this point. The sort below works only on the combo's items and
        ' needs no connection.
        SQLconn.Close()
        End Using
        ' The final order is by item text, ascending, not the order in which items were added.
        ' Selected is set on each item, so the selection moves with its item during the sort.
        WhichCombo.Sort = RadComboBoxSort.Ascending
        ' SortItems reorders Items at this point, so code that reads Items by index after this
        ' method sees the sorted order. With a setup row the call adds 30 fixed items, 0 to 40
        ' custom items, 0 or 1 DICETT item and 0 to 10 AR items, so between 30 and 81 in total.
        ' Without a setup row it adds between 0 and 10.
        WhichCombo.SortItems()
    End Sub

#End Region

End Class
