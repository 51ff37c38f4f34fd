Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

''' <summary>Shared by the G13-G19 tests: rows the tests make, and lists shown as "value=text|...".</summary>
Friend Module ListData
    Public Sub Code(cs As String, wtable As String, code As String, descr As String, Optional inactive As String = Nothing, Optional c1 As String = Nothing, Optional n1 As String = Nothing)
        Exec(cs, "insert codetables(wtable,code,descr,inactive,c1,n1) values(@p0,@p1,@p2,@p3,@p4,@p5)", wtable, code, descr, If(inactive, DBNull.Value), If(c1, DBNull.Value), If(n1, DBNull.Value))
    End Sub

    Public Sub User(cs As String, userid As String, name As String, Optional recruiter As String = "", Optional hm As String = "", Optional disabled As String = "", Optional group As String = "")
        Exec(cs, "insert login(userid,username,recruiter,hiringmanager,disabled,logingroup) values(@p0,@p1,@p2,@p3,@p4,@p5)", userid, name, recruiter, hm, disabled, group)
    End Sub

    ''' <summary>The rows a query gives, fields joined by ":" and rows by "|".</summary>
    Public Function Rows(cs As String, sql As String, ParamArray values() As Object) As String
        Dim found As New List(Of String)
        Using c = Open(cs)
            Dim cmd As New SqlClient.SqlCommand(sql, c)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Using r = cmd.ExecuteReader()
                While r.Read()
                    found.Add(String.Join(":", Enumerable.Range(0, r.FieldCount).Select(Function(f) Convert.ToString(r(f)))))
                End While
            End Using
        End Using
        Return String.Join("|", found)
    End Function

    Public Function L(items As ListItemCollection) As String
        Return String.Join("|", items.Cast(Of ListItem).Select(Function(i) i.Value & "=" & i.Text))
    End Function

    Public Function L(items As List(Of RadComboBoxItem)) As String
        Return String.Join("|", items.Select(Function(i) i.Value & "=" & i.Text))
    End Function
End Module

Public Class ListTests
    <Fact>
    Public Sub PopCombo_lists_active_codes_by_descr_after_a_blank()
        Dim cs = NewDatabase()
        Code(cs, "ST", "b", "Beta") : Code(cs, "ST", "a", "Alpha", "N") : Code(cs, "ST", "z", "Old", "Y") : Code(cs, "RT", "x", "Other")
        Dim dd As New DropDownList
        dd.Items.Add("kept")
        AllCRFunctions.PopCombo(dd, "ST", cs)
        Assert.Equal("kept=kept|=|A=Alpha|B=Beta", L(dd.Items))
        Assert.Equal(0, dd.SelectedIndex)
        dd = New DropDownList
        AllCRFunctions.PopCombo(dd, "ST", cs, "CODE", "BOTH", False)
        Assert.Equal("A=a: Alpha|B=b: Beta", L(dd.Items))
        dd = New DropDownList
        AllCRFunctions.PopCombo(dd, "ST", cs, "DESCR", "CODE", True)
        Assert.Equal("=|A=a|B=b", L(dd.Items))
    End Sub

    <Fact>
    Public Sub Referral_sources_merge_codes_and_agencies_by_key()
        Dim cs = NewDatabase()
        Code(cs, "RF", "web", "Website", c1:="ONLINE") : Code(cs, "RF", "acme", "Acme code") : Code(cs, "RF", "gone", "Gone", "Y", "ONLINE")
        Exec(cs, "insert agencies(agencyname) values('Acme'),('Bolt Staffing')")
        Using con = Open(cs)
            Dim dd As New DropDownList
            AllCRFunctions.PopCombo(dd, "rf", con)
            Assert.Equal("=|ACME=Acme code|BOLT STAFFING=Bolt Staffing|WEB=Website", L(dd.Items))
            dd = New DropDownList
            AllCRFunctions.PopComboWithInactive(dd, "RF", con)
            Assert.Equal("=|ACME=Acme code|BOLT STAFFING=Bolt Staffing|GONE=Gone|WEB=Website", L(dd.Items))
            dd = New DropDownList
            AllCRFunctions.PopReferralCombo(dd, "online", con)
            Assert.Equal("=|WEB=Website", L(dd.Items))
            ' a stored value no longer listed is kept under the separator, named by FD
            dd = New DropDownList
            AllCRFunctions.PopReferralCombo(dd, "online", con, "gone")
            Assert.Equal("=|WEB=Website|=----------- Inactive -----------|gone=Gone", L(dd.Items))
            dd = New DropDownList
            AllCRFunctions.PopReferralCombo(dd, "", con, "web")
            Assert.Equal("=|ACME=Acme code|BOLT STAFFING=Bolt Staffing|WEB=Website", L(dd.Items))
            ' the module copy adds nothing for a blank ChosenOne
            dd = New DropDownList
            BrinoVel.ListExtensions.PopReferralCombo(dd, "online", con, "")
            Assert.Equal("=|WEB=Website", L(dd.Items))
        End Using
    End Sub

    <Fact>
    Public Sub Inactive_codes_follow_one_separator()
        Dim cs = NewDatabase()
        Code(cs, "ST", "b", "Beta", "Y", "HR") : Code(cs, "ST", "a", "Alpha", Nothing, "HR") : Code(cs, "ST", "c", "Gamma", "N", "IT")
        Using con = Open(cs)
            Dim dd As New DropDownList
            AllCRFunctions.PopComboWithInactive(dd, "ST", con)
            Assert.Equal("=|A=Alpha|C=Gamma|=----------- Inactive -----------|B=Beta", L(dd.Items))
            dd = New DropDownList
            AllCRFunctions.PopOrgComboWithInactive(dd, "ST", "hr", con)
            Assert.Equal("=|A=Alpha|=----------- Inactive -----------|B=Beta", L(dd.Items))
            dd = New DropDownList
            AllCRFunctions.PopOrgCombo(dd, "ST", "hr", con)
            Assert.Equal("=|A=Alpha", L(dd.Items))
            dd = New DropDownList
            AllCRFunctions.PopOrgCombo(dd, "ST", " it ", cs)
            Assert.Equal("=|C=Gamma", L(dd.Items))
            Dim lb As New ListBox
            AllCRFunctions.PopListWithInactive(lb, "ST", con)
            Assert.Equal("=|A=Alpha|C=Gamma|=----------- Inactive -----------|B=Beta", L(lb.Items))
            lb = New ListBox
            AllCRFunctions.PopListCon(lb, "ST", con)
            Assert.Equal("=|A=Alpha|C=Gamma", L(lb.Items))
            Assert.Equal(0, lb.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub Application_statuses_follow_the_role_flags()
        Dim cs = NewDatabase()
        ' n1: 1 recruiter, 2 hiring manager, 4 evaluator, sums for several; c1 Y for the overall list
        Code(cs, "ST", "rec", "Screened", n1:="1", c1:="Y") : Code(cs, "ST", "hm", "Interview", n1:="2.00")
        Code(cs, "ST", "ev", "Evaluated", n1:="6") : Code(cs, "ST", "all", "Hired", n1:="7", c1:="Y")
        Code(cs, "ST", "old", "Archived", "Y", n1:="7") : Code(cs, "ST", "none", "Nobody", n1:="8")
        Using con = Open(cs)
            Dim dd As New DropDownList
            AllCRFunctions.PopAppStatusCombo(dd, con, "y", "N", "N", False)
            Assert.Equal("=|ALL=Hired|REC=Screened", L(dd.Items))
            dd = New DropDownList
            AllCRFunctions.PopAppStatusCombo(dd, con, "N", "Y", "N", False)
            Assert.Equal("=|EV=Evaluated|ALL=Hired|HM=Interview", L(dd.Items))
            dd = New DropDownList
            AllCRFunctions.PopAppStatusCombo(dd, con, "Y", "Y", "Y", True)
            Assert.Equal("=|ALL=Hired|REC=Screened", L(dd.Items))
            dd = New DropDownList
            AllCRFunctions.PopAppStatusCombo(dd, con, "N", "N", "N", False)
            Assert.Equal("=", L(dd.Items))
            Dim lb As New ListBox
            AllCRFunctions.PopAppStatusListWithInactive(lb, con, "N", "N", "Y", False)
            Assert.Equal("=|EV=Evaluated|ALL=Hired|=----------- Inactive -----------|OLD=Archived", L(lb.Items))
            Assert.Equal(-1, lb.SelectedIndex)
        End Using
        Dim lst As New ListBox
        AllCRFunctions.PopAppStatusList(lst, cs, "N", "N", "Y", False)
        Assert.Equal("=|EV=Evaluated|ALL=Hired", L(lst.Items))
        Assert.Equal(-1, lst.SelectedIndex)
    End Sub

    <Fact>
    Public Sub User_lists_pick_by_type_and_skip_admin_and_disabled()
        Dim cs = NewDatabase()
        User(cs, "ann", "Ann Rec", recruiter:="Y", group:="SALES") : User(cs, "bob", "Bob Boss", hm:="Y")
        User(cs, "cy", "Cy Clerk", group:="sales") : User(cs, "dee", "Dee Gone", recruiter:="Y", disabled:="Y")
        User(cs, "admin ", "Admin", recruiter:="Y", hm:="Y")
        Using con = Open(cs)
            Dim dd As New DropDownList
            AllCRFunctions.PopUserCombo(dd, "r", con)
            Assert.Equal("=|ANN=Ann Rec", L(dd.Items))
            dd = New DropDownList
            AllCRFunctions.PopUserCombo(dd, "sales", con)
            Assert.Equal("=|ANN=Ann Rec|CY=Cy Clerk", L(dd.Items))
            dd = New DropDownList
            AllCRFunctions.PopUserCombo(dd, "S", con, True)
            Assert.Equal("=All Users|BOB=Bob Boss", L(dd.Items))
            Dim lb As New ListBox
            AllCRFunctions.PopUserList(lb, "B", con)
            Assert.Equal("=|ANN=Ann Rec|BOB=Bob Boss", L(lb.Items))
            lb = New ListBox
            AllCRFunctions.PopUserList(lb, "A", con, False)
            Assert.Equal("=|ANN=Ann Rec|BOB=Bob Boss|CY=Cy Clerk", L(lb.Items))
            Assert.Equal(-1, lb.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub Requisitions_attachments_and_job_board_accounts_fill_lists()
        Dim cs = NewDatabase()
        Exec(cs, "insert requisition(code,descr,status) values('r2','Welder ','O'),('r1','Clerk','C'),('r3','Baker','H')")
        Exec(cs, "insert setupattachments(filename) values('b.pdf'),('a.pdf')")
        Exec(cs, "insert setup(ofccprs) values(NULL)")
        Using con = Open(cs)
            Dim dd As New DropDownList
            AllCRFunctions.PopSReq(dd, con)
            Assert.Equal("=|R3=R3: Baker|R1=R1: Clerk|R2=R2: Welder", L(dd.Items))
            Exec(cs, "update setup set ofccprs='O,C'")
            dd = New DropDownList
            AllCRFunctions.PopSReq(dd, con)
            Assert.Equal("=|R1=R1: Clerk|R2=R2: Welder", L(dd.Items))
            Dim lb As New ListBox
            AllCRFunctions.PopAttachments(lb, con)
            Assert.Equal("=|2=a.pdf|1=b.pdf", L(lb.Items))
            Exec(cs, "create table jbacct(seq int identity(1,1) primary key, name varchar(50))")
            Exec(cs, "insert jbacct(name) values('Zeta'),('Alpha')")
            dd = New DropDownList
            AllCRFunctions.PopJBAccount(dd, "jbacct", con)
            Assert.Equal("=|2=Alpha|1=Zeta", L(dd.Items))
        End Using
    End Sub

    <Fact>
    Public Sub Column_pickers_take_captions_from_setup()
        Dim cs = NewDatabase()
        Exec(cs, "insert setup(org1,org3,reqsupervisorcaption,rmisc2caption,amisc4caption) values('Division',' ','Manager','Region','Shift')")
        Using con = Open(cs)
            Dim dd As New DropDownList
            AllCRFunctions.PopReqListCombo(dd, con)
            Dim t = L(dd.Items)
            Assert.StartsWith("=|ROUTINGS=# of Routings|APPHIRED=Applicant Hired|", t)
            Assert.Contains("OLEVEL1=Division|", t)
            Assert.Contains("OLEVEL3=Org Level3|", t)
            Assert.Contains("SUPER=Manager|", t)
            Assert.Contains("MISC2=Region (Misc2)|", t)
            Assert.DoesNotContain("MISC1=", t)
            Assert.Equal(33, dd.Items.Count)
            dd = New DropDownList
            AllCRFunctions.PopInboxCombo(dd, con)
            t = L(dd.Items)
            Assert.StartsWith("=|APPDATE=Application Date|STATUS=Overall Status|RESUME=Resume|NOTES=Notes|", t)
            Assert.Contains("|MISC4=Shift (Misc4)|STATUSACTION=Status Action|", t)
            Assert.EndsWith("|ETHNIC=Ethnic Origin|GENDER=Gender", t)
            ' the module copy also offers the LinkedIn column
            dd = New DropDownList
            BrinoVel.ListExtensions.PopInboxCombo(dd, con)
            Assert.EndsWith("|GENDER=Gender|LIURL=LinkedIn URL", L(dd.Items))
        End Using
    End Sub

    <Fact>
    Public Sub PopCodeTablesDropDown_lists_pages_sorted_with_the_selection()
        Dim cs = NewDatabase()
        Dim rc As New RadComboBox
        ' without a setup row only the Applicant/Req fields of setupsystem are listed
        Exec(cs, "insert setupsystem(armisc2,armisc2type,armisc3,armisc3type) values('Region','y','Unused','N')")
        AllCRFunctions.PopCodeTablesDropDown(rc, cs, "ar2", "")
        Assert.Equal("Codes.aspx?whichtable=AR2=Region (Applicant/Req Misc2)", L(rc.Items))
        Assert.True(rc.Items(0).Selected)
        Exec(cs, "insert setup(amisc1caption,amisc1type,rmisc5caption,rmisc5type,amisc2caption) values(' Shift ','Y','Band','Y','Hidden')")
        rc = New RadComboBox
        AllCRFunctions.PopCodeTablesDropDown(rc, cs, "dg", New String("N"c, 72) & "YY")
        Dim t = L(rc.Items)
        Assert.StartsWith("Codes.aspx?whichtable=FA=Applicant Attachment Types|AppNoteTypeCodes.aspx=Applicant Note Types|Codes.aspx?whichtable=RANK=Applicant Rankings|AppStatusCodes.aspx=Applicant Statuses|Codes.aspx?whichtable=R5=Band (Requisition Misc5)|", t)
        Assert.Contains("|Codes.aspx?whichtable=DICETT=Dice Tax Term|", t)
        Assert.Contains("|Codes.aspx?whichtable=A1=Shift (Applicant Misc1)|", t)
        Assert.DoesNotContain("Hidden", t)
        Assert.Equal({"Degrees"}, rc.Items.Where(Function(i) i.Selected).Select(Function(i) i.Text))
        rc = New RadComboBox
        AllCRFunctions.PopCodeTablesDropDown(rc, cs, "", "")
        Assert.DoesNotContain("DICETT", L(rc.Items))
        Assert.Empty(rc.Items.Where(Function(i) i.Selected))
    End Sub

    <Fact>
    Public Sub Fixed_lists_hold_their_choices()
        Dim dd As New DropDownList
        AllCRFunctions.PopYesNo(dd)
        Assert.Equal("=|N=No|Y=Yes", L(dd.Items))
        dd = New DropDownList
        AllCRFunctions.PopYesNo(dd, False)
        Assert.Equal("=|N=No|Y=Yes|X=Info Withheld", L(dd.Items))
        dd = New DropDownList
        AllCRFunctions.PopGender(dd)
        Assert.Equal("=|M=Male|F=Female|X=Info Withheld", L(dd.Items))
        dd = New DropDownList
        AllCRFunctions.PopTZ(dd)
        Assert.Equal(10, dd.Items.Count)
        Assert.Equal(-5, AllCRFunctions.TransTZ(dd.Items(2).Value))
        dd = New DropDownList
        AllCRFunctions.PopRange(dd)
        Assert.Equal("=|1D=Last Day|2D=Last 2 Days", String.Join("|", L(dd.Items).Split("|"c).Take(3)))
        Assert.Equal(Today.AddDays(-21), AllCRFunctions.TransRange(dd.Items(6).Value))
        Assert.EndsWith("|ALL=Forever", L(dd.Items))
        dd = New DropDownList
        AllCRFunctions.PopSSSetupTypes(dd)
        Assert.Equal(26, dd.Items.Count)
        Assert.Equal("SSAddInfo.aspx=Additional Info", L(dd.Items).Split("|"c)(0))
        dd = New DropDownList
        AllCRFunctions.PopJobBoardCodeTypes(dd)
        Assert.Equal("Codes.aspx?whichtable=DICETT", dd.Items.FindByText("Dice").Value)
        Dim rc As New RadComboBox
        AllCRFunctions.PopWebsiteTypes(rc, "1")
        Assert.Equal("CareersMain.aspx=Career Portal|OLGeneral.aspx=E-Offer Letter", L(rc.Items))
        rc = New RadComboBox
        AllCRFunctions.PopWebsiteTypes(rc, "2")
        Assert.Equal(7, rc.Items.Count)
        rc = New RadComboBox
        AllCRFunctions.PopLinkDD(rc, "y")
        Assert.Contains("|HASetup.aspx=Advanced Applicant Import|", L(rc.Items))
        rc = New RadComboBox
        AllCRFunctions.PopLinkDD(rc, "N")
        Assert.Contains("|SVSetup.aspx=Advanced Applicant Import|", L(rc.Items))
        rc = New RadComboBox
        AllCRFunctions.PopPBTypes(rc)
        Assert.Equal(17, rc.Items.Count)
        Assert.Equal(2, rc.Items.Where(Function(i) i.Value = "").Count)
        rc = New RadComboBox
        AllCRFunctions.PopSecurityDD(rc)
        AllCRFunctions.PopProcessesDD(rc)
        Assert.Equal(15, rc.Items.Count)
        Assert.Equal("UserMaintenance.aspx=Users|CopyCodeTable.aspx=Copy Code Table", L(rc.Items).Split("|"c)(5) & "|" & L(rc.Items).Split("|"c)(6))
    End Sub

    <Fact>
    Public Sub AddPI_and_AddMenuItem_add_child_links()
        Dim panel As New RadPanelItem
        AllCRFunctions.AddPI("Help", "help.aspx", panel, True)
        AllCRFunctions.AddPI("Home", "home.aspx", panel, False)
        Assert.Equal("Help help.aspx _blank|Home home.aspx ", String.Join("|", panel.Items.Select(Function(i) i.Text & " " & i.NavigateUrl & " " & i.Target)))
        Dim menu As New RadMenuItem
        AllCRFunctions.AddMenuItem(" Reports ", " rep.aspx ", menu, 1)
        AllCRFunctions.AddMenuItem("Sub", "sub.aspx", menu, 2, True)
        AllCRFunctions.AddMenuItem("Top", "top.aspx", menu, 0, False)
        Dim m = menu.Items
        Assert.Equal({"Reports rep.aspx", "Sub sub.aspx _blank", "Top top.aspx"}, m.Select(Function(i) Trim(i.Text & " " & i.NavigateUrl & " " & i.Target)))
        Assert.Equal({"", "Child2MenuItem Child2MenuItemOver Child2MenuItemClicked", "ChildMenuItem ChildMenuItemOver ChildMenuItemClicked"}, m.Select(Function(i) Trim(i.CssClass & " " & i.FocusedCssClass & " " & i.ClickedCssClass)))
    End Sub
End Class
