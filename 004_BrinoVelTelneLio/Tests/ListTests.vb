Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

''' <summary>Shared by the list tests: rows the tests make, and lists shown as "value=text|... @selected index".</summary>
Friend Module ListData
    ''' <summary>
    ''' Omitted optional columns are written as NULL through DBNull.Value, so a NULL inactive or c1
    ''' differs from a set one.
    ''' </summary>
    Public Sub Code(cs As String, wtable As String, code As String, descr As String, Optional inactive As String = Nothing, Optional c1 As String = Nothing, Optional n1 As String = Nothing)
        Exec(cs, "insert codetables(wtable,code,descr,inactive,c1,n1) values(@p0,@p1,@p2,@p3,@p4,@p5)", wtable, code, descr, If(inactive, DBNull.Value), If(c1, DBNull.Value), If(n1, DBNull.Value))
    End Sub

    ''' <summary>
    ''' Unlike Code, omitted optional columns are written as "", not NULL.
    ''' </summary>
    Public Sub User(cs As String, userid As String, name As String, Optional recruiter As String = "", Optional hm As String = "", Optional disabled As String = "", Optional group As String = "")
        Exec(cs, "insert login(userid,username,recruiter,hiringmanager,disabled,logingroup) values(@p0,@p1,@p2,@p3,@p4,@p5)", userid, name, recruiter, hm, disabled, group)
    End Sub

    ''' <summary>The rows a query gives, fields joined by ":" and rows by "|".</summary>
    Public Function RowText(cs As String, sql As String, ParamArray values() As Object) As String
        ' Pipes inside each row string become ':' so that '|' marks only the boundaries between
        ' rows.
        Return String.Join("|", Rows(cs, sql, values).Select(Function(r) r.Replace("|", ":")))
    End Function

    Public Function L(c As ListControl) As String
        Return String.Join("|", c.Items.Cast(Of ListItem).Select(Function(i) i.Value & "=" & i.Text)) & " @" & c.SelectedIndex
    End Function

    ''' <summary>
    ''' Marks each selected item with a trailing "*" instead of giving an index.
    ''' </summary>
    Public Function L(items As List(Of RadComboBoxItem)) As String
        Return String.Join("|", items.Select(Function(i) i.Value & "=" & i.Text & If(i.Selected, "*", "")))
    End Function

    ''' <summary>
    ''' A new DropDownList per call means each expected string holds only what the fill added.
    ''' </summary>
    Public Function DD(fill As Action(Of DropDownList)) As String
        Dim d As New DropDownList
        fill(d)
        Return L(d)
    End Function

    Public Function LB(fill As Action(Of ListBox)) As String
        Dim d As New ListBox
        fill(d)
        Return L(d)
    End Function
End Module

Public Class ListTests
    <Fact>
    Public Sub PopCombo_lists_active_codes_by_descr_after_a_blank()
        Dim cs = NewDatabase()
        ' b is active; a has inactive 'N' and still counts as active. z has 'Y' and is left out,
        ' and x belongs to another table.
        Code(cs, "ST", "b", "Beta") : Code(cs, "ST", "a", "Alpha", "N") : Code(cs, "ST", "z", "Old", "Y") : Code(cs, "RT", "x", "Other")
        ' Items already present stay first. PopCombo appends a blank item, then the active codes
        ' with uppercased values in descr order.
        Assert.Equal("kept=kept|=|A=Alpha|B=Beta @0", DD(Sub(d)
                                                            d.Items.Add("kept")
                                                            AllCRFunctions.PopCombo(d, "ST", cs)
                                                        End Sub))
        ' With these arguments no blank is added and the text shows "code: descr".
        Assert.Equal("A=a: Alpha|B=b: Beta @0", DD(Sub(d) AllCRFunctions.PopCombo(d, "ST", cs, "CODE", "BOTH", False)))
    End Sub

    <Fact>
    Public Sub Referral_sources_merge_codes_and_agencies_by_key()
        Dim cs = NewDatabase()
        ' web and gone carry c1 ONLINE and gone is inactive. The code acme shares its uppercased
        ' key with an agency.
        Code(cs, "RF", "web", "Website", c1:="ONLINE") : Code(cs, "RF", "acme", "Acme code") : Code(cs, "RF", "gone", "Gone", "Y", "ONLINE")
        Exec(cs, "insert agencies(agencyname) values('Acme'),('Bolt Staffing')")
        Using con = Open(cs)
            ' For "rf", codes and agencies merge by uppercased key. The shared key is listed once
            ' with the code's descr and the other agency follows. The inactive gone is left out
            ' until PopComboWithInactive lists it in order, without a separator.
            Assert.Equal("=|ACME=Acme code|BOLT STAFFING=Bolt Staffing|WEB=Website @0", DD(Sub(d) AllCRFunctions.PopCombo(d, "rf", con)))
            Assert.Equal("=|ACME=Acme code|BOLT STAFFING=Bolt Staffing|GONE=Gone|WEB=Website @0", DD(Sub(d) AllCRFunctions.PopComboWithInactive(d, "RF", con)))
            ' A non-blank filter keeps only codes with that c1, matched regardless of case, and
            ' drops the agencies.
            Assert.Equal("=|WEB=Website @0", DD(Sub(d) AllCRFunctions.PopReferralCombo(d, "online", con)))
            ' a stored value no longer listed is kept under the separator, named by FD
            Assert.Equal("=|WEB=Website|=----------- Inactive -----------|gone=Gone @0", DD(Sub(d) AllCRFunctions.PopReferralCombo(d, "online", con, "gone")))
            ' A ChosenOne already in the list adds nothing, and a blank filter lists everything as
            ' PopCombo does.
            Assert.Equal("=|ACME=Acme code|BOLT STAFFING=Bolt Staffing|WEB=Website @0", DD(Sub(d) AllCRFunctions.PopReferralCombo(d, "", con, "web")))
            Assert.Equal("=|WEB=Website @0", DD(Sub(d) AllCRFunctions.PopReferralCombo(d, "online", con, "")))
            ' an agency name already listed is not repeated under the separator
            Assert.Equal("=|ACME=Acme code|BOLT STAFFING=Bolt Staffing|WEB=Website @0", DD(Sub(d) AllCRFunctions.PopReferralCombo(d, "", con, "bolt staffing")))
            Assert.Equal("=|ACME=Acme code|BOLT STAFFING=Bolt Staffing|WEB=Website @0", DD(Sub(d) BrinoVel.ListExtensions.PopReferralCombo(d, "", con, "bolt staffing")))
            ' the module copy adds nothing for a blank ChosenOne
            Assert.Equal("=|WEB=Website @0", DD(Sub(d) BrinoVel.ListExtensions.PopReferralCombo(d, "online", con, "")))
        End Using
    End Sub

    <Fact>
    Public Sub Inactive_codes_follow_one_separator()
        Dim cs = NewDatabase()
        ' b is inactive in HR, a is active (NULL) in HR, and c is active ('N') in IT.
        Code(cs, "ST", "b", "Beta", "Y", "HR") : Code(cs, "ST", "a", "Alpha", Nothing, "HR") : Code(cs, "ST", "c", "Gamma", "N", "IT")
        Const sep = "=----------- Inactive -----------"
        Using con = Open(cs)
            ' Active codes come first, then one separator item with a blank value, then the
            ' inactive codes.
            Assert.Equal("=|A=Alpha|C=Gamma|" & sep & "|B=Beta @0", DD(Sub(d) AllCRFunctions.PopComboWithInactive(d, "ST", con)))
            ' The org variants filter by c1. The "hr" filter keeps a and b, and PopOrgCombo drops
            ' the inactive b.
            Assert.Equal("=|A=Alpha|" & sep & "|B=Beta @0", DD(Sub(d) AllCRFunctions.PopOrgComboWithInactive(d, "ST", "hr", con)))
            Assert.Equal("=|A=Alpha @0", DD(Sub(d) AllCRFunctions.PopOrgCombo(d, "ST", "hr", con)))
            ' The org text is trimmed and matched regardless of case, and the connection-string
            ' overload gives the same list.
            Assert.Equal("=|C=Gamma @0", DD(Sub(d) AllCRFunctions.PopOrgCombo(d, "ST", " it ", cs)))
            ' The ListBox versions give the same items.
            Assert.Equal("=|A=Alpha|C=Gamma|" & sep & "|B=Beta @0", LB(Sub(d) AllCRFunctions.PopListWithInactive(d, "ST", con)))
            Assert.Equal("=|A=Alpha|C=Gamma @0", LB(Sub(d) AllCRFunctions.PopListCon(d, "ST", con)))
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
            ' The recruiter role keeps n1 values with bit 1: rec (1) and all (7), sorted by descr
            ' as Hired, Screened.
            Assert.Equal("=|ALL=Hired|REC=Screened @0", DD(Sub(d) AllCRFunctions.PopAppStatusCombo(d, con, "y", "N", "N", False)))
            ' The hiring-manager role keeps n1 values with bit 2: hm ("2.00" read as 2), ev (6)
            ' and all (7). none (8) has no role bit and never appears.
            Assert.Equal("=|EV=Evaluated|ALL=Hired|HM=Interview @0", DD(Sub(d) AllCRFunctions.PopAppStatusCombo(d, con, "N", "Y", "N", False)))
            ' With the last argument True, only statuses with c1 'Y' are listed, whatever the role
            ' flags.
            Assert.Equal("=|ALL=Hired|REC=Screened @0", DD(Sub(d) AllCRFunctions.PopAppStatusCombo(d, con, "Y", "Y", "Y", True)))
            ' No role gives only the blank item.
            Assert.Equal("= @0", DD(Sub(d) AllCRFunctions.PopAppStatusCombo(d, con, "N", "N", "N", False)))
            ' The evaluator role (bit 4) keeps ev and all, then lists the inactive old after the
            ' separator. The listbox has nothing selected.
            Assert.Equal("=|EV=Evaluated|ALL=Hired|=----------- Inactive -----------|OLD=Archived @-1", LB(Sub(d) AllCRFunctions.PopAppStatusListWithInactive(d, con, "N", "N", "Y", False)))
        End Using
        Assert.Equal("=|EV=Evaluated|ALL=Hired @-1", LB(Sub(d) AllCRFunctions.PopAppStatusList(d, cs, "N", "N", "Y", False)))
        ' an active status late in the alphabet still comes before the separator
        Code(cs, "ST", "z", "Zero", n1:="4")
        Using con = Open(cs)
            Assert.Equal("=|EV=Evaluated|ALL=Hired|Z=Zero|=----------- Inactive -----------|OLD=Archived @-1", LB(Sub(d) AllCRFunctions.PopAppStatusListWithInactive(d, con, "N", "N", "Y", False)))
            Assert.Equal("=|EV=Evaluated|ALL=Hired|Z=Zero|=----------- Inactive -----------|OLD=Archived @-1", LB(Sub(d) BrinoVel.ListExtensions.PopAppStatusListWithInactive(d, con, "N", "N", "Y", False)))
        End Using
    End Sub

    <Fact>
    Public Sub User_lists_pick_by_type_and_skip_admin_and_disabled()
        Dim cs = NewDatabase()
        ' ann is a recruiter in group SALES and bob a hiring manager. cy is in group sales, dee is
        ' a disabled recruiter, and "admin " has both roles.
        User(cs, "ann", "Ann Rec", recruiter:="Y", group:="SALES") : User(cs, "bob", "Bob Boss", hm:="Y")
        User(cs, "cy", "Cy Clerk", group:="sales") : User(cs, "dee", "Dee Gone", recruiter:="Y", disabled:="Y")
        User(cs, "admin ", "Admin", recruiter:="Y", hm:="Y")
        Using con = Open(cs)
            ' "r" gives recruiters only: dee is disabled, and the admin login is skipped despite
            ' its trailing space.
            Assert.Equal("=|ANN=Ann Rec @0", DD(Sub(d) AllCRFunctions.PopUserCombo(d, "r", con)))
            ' An argument that is not a type letter matches logingroup regardless of case.
            Assert.Equal("=|ANN=Ann Rec|CY=Cy Clerk @0", DD(Sub(d) AllCRFunctions.PopUserCombo(d, "sales", con)))
            ' "S" gives hiring managers, and True labels the blank item "All Users".
            Assert.Equal("=All Users|BOB=Bob Boss @0", DD(Sub(d) AllCRFunctions.PopUserCombo(d, "S", con, True)))
            ' "B" lists recruiters and hiring managers. "A" with False lists every enabled
            ' non-admin user, cy included, with nothing selected.
            Assert.Equal("=|ANN=Ann Rec|BOB=Bob Boss @0", LB(Sub(d) AllCRFunctions.PopUserList(d, "B", con)))
            Assert.Equal("=|ANN=Ann Rec|BOB=Bob Boss|CY=Cy Clerk @-1", LB(Sub(d) AllCRFunctions.PopUserList(d, "A", con, False)))
        End Using
    End Sub

    <Fact>
    Public Sub Requisitions_attachments_and_job_board_accounts_fill_lists()
        Dim cs = NewDatabase()
        ' The requisitions have statuses O, C and H, and descr "Welder " has a trailing space.
        Exec(cs, "insert requisition(code,descr,status) values('r2','Welder ','O'),('r1','Clerk','C'),('r3','Baker','H')")
        Exec(cs, "insert setupattachments(filename) values('b.pdf'),('a.pdf')")
        Exec(cs, "insert setup(ofccprs) values(NULL)")
        Exec(cs, "create table jbacct(seq int identity(1,1) primary key, name varchar(50))")
        Exec(cs, "insert jbacct(name) values('Zeta'),('Alpha')")
        Using con = Open(cs)
            ' Items are "CODE: descr" with uppercased code values, in descr order. With ofccprs
            ' NULL every status is listed.
            Assert.Equal("=|R3=R3: Baker|R1=R1: Clerk|R2=R2: Welder @0", DD(Sub(d) AllCRFunctions.PopSReq(d, con)))
            ' Setting ofccprs to 'O,C' drops R3, whose status is H.
            Exec(cs, "update setup set ofccprs='O,C'")
            Assert.Equal("=|R1=R1: Clerk|R2=R2: Welder @0", DD(Sub(d) AllCRFunctions.PopSReq(d, con)))
            ' Attachments use seq as the value and sort by text, so a.pdf (seq 2) comes before
            ' b.pdf.
            Assert.Equal("=|2=a.pdf|1=b.pdf @-1", LB(Sub(d) AllCRFunctions.PopAttachments(d, con)))
            ' The table name is passed in, which is why the account table is created above with
            ' seq and name.
            Assert.Equal("=|2=Alpha|1=Zeta @0", DD(Sub(d) AllCRFunctions.PopJBAccount(d, "jbacct", con)))
        End Using
    End Sub

    <Fact>
    Public Sub Column_pickers_take_captions_from_setup()
        Dim cs = NewDatabase()
        ' org1 has a caption, org3 is blank and org2 is never set. Supervisor and misc captions
        ' are set too.
        Exec(cs, "insert setup(org1,org3,reqsupervisorcaption,rmisc2caption,amisc4caption) values('Division',' ','Manager','Region','Shift')")
        Using con = Open(cs)
            Dim t = DD(Sub(d) AllCRFunctions.PopReqListCombo(d, con))
            Assert.StartsWith("=|ROUTINGS=# of Routings|APPHIRED=Applicant Hired|", t)
            ' A set caption replaces the default, and a blank or NULL org caption gives "Org
            ' LevelN". Misc captions show as "caption (MiscN)", and the supervisor caption is used
            ' as it is.
            Assert.Contains("|OLEVEL1=Division|", t)
            Assert.Contains("|OLEVEL2=Org Level2|OLEVEL3=Org Level3|", t)
            Assert.Contains("|MISC2=Region (Misc2)|", t)
            Assert.Contains("|SUPER=Manager|", t)
            ' 33 pieces: the blank item plus 32 columns, the last piece carrying " @0".
            Assert.Equal(33, t.Split("|"c).Length)
            t = DD(Sub(d) AllCRFunctions.PopInboxCombo(d, con))
            Assert.StartsWith("=|APPDATE=Application Date|STATUS=Overall Status|RESUME=Resume|NOTES=Notes|", t)
            Assert.Contains("|MISC4=Shift (Misc4)|STATUSACTION=Status Action|", t)
            Assert.EndsWith("|ETHNIC=Ethnic Origin|GENDER=Gender @0", t)
            ' the module copy also offers the LinkedIn column
            Assert.EndsWith("|GENDER=Gender|LIURL=LinkedIn URL @0", DD(Sub(d) BrinoVel.ListExtensions.PopInboxCombo(d, con)))
        End Using
    End Sub

    <Fact>
    Public Sub PopCodeTablesDropDown_lists_pages_sorted_with_the_selection()
        Dim cs = NewDatabase()
        Dim rc As New RadComboBox
        ' without a setup row only the Applicant/Req fields of setupsystem are listed
        Exec(cs, "insert setupsystem(armisc2,armisc2type,armisc3,armisc3type) values('Region','y','Unused','N')")
        AllCRFunctions.PopCodeTablesDropDown(rc, cs, "ar2", "")
        ' The single item is marked selected because "ar2" matches AR2 regardless of case.
        Assert.Equal("Codes.aspx?whichtable=AR2=Region (Applicant/Req Misc2)*", L(rc.Items))
        ' The amisc1 caption has surrounding spaces and type Y, and rmisc5 has type Y. amisc2 has
        ' no type, so it stays hidden.
        Exec(cs, "insert setup(amisc1caption,amisc1type,rmisc5caption,rmisc5type,amisc2caption) values(' Shift ','Y','Band','Y','Hidden')")
        rc = New RadComboBox
        ' A 74-character flag string ending in "YY" brings in job-board entries such as DICETT,
        ' which "" leaves out. "dg" selects the Degrees entry.
        AllCRFunctions.PopCodeTablesDropDown(rc, cs, "dg", New String("N"c, 72) & "YY")
        Dim t = L(rc.Items)
        ' Items sort by text, so captioned misc entries such as "Band (Requisition Misc5)" fall
        ' among the fixed ones, with the caption trimmed.
        Assert.StartsWith("Codes.aspx?whichtable=FA=Applicant Attachment Types|AppNoteTypeCodes.aspx=Applicant Note Types|Codes.aspx?whichtable=RANK=Applicant Rankings|AppStatusCodes.aspx=Applicant Statuses|Codes.aspx?whichtable=R5=Band (Requisition Misc5)|", t)
        Assert.Contains("|Codes.aspx?whichtable=DICETT=Dice Tax Term|", t)
        Assert.Contains("|Codes.aspx?whichtable=A1=Shift (Applicant Misc1)|", t)
        Assert.DoesNotContain("Hidden", t)
        ' Exactly one item is selected.
        Assert.Equal(1, t.Split("*"c).Length - 1)
        Assert.Contains("=Degrees*|", t)
        rc = New RadComboBox
        AllCRFunctions.PopCodeTablesDropDown(rc, cs, "", "")
        Assert.DoesNotContain("DICETT", L(rc.Items))
        Assert.DoesNotContain("*", L(rc.Items))
    End Sub

    <Fact>
    Public Sub Fixed_lists_hold_their_choices()
        ' Each call appends to the same list. PopYesNo gives blank, No, Yes, and with False it
        ' also adds Info Withheld. PopGender gives blank, Male, Female, Info Withheld.
        Assert.Equal("=|N=No|Y=Yes|=|N=No|Y=Yes|X=Info Withheld|=|M=Male|F=Female|X=Info Withheld @0", DD(Sub(d)
                                                                                                           AllCRFunctions.PopYesNo(d)
                                                                                                           AllCRFunctions.PopYesNo(d, False)
                                                                                                           AllCRFunctions.PopGender(d)
                                                                                                       End Sub))
        Dim dl As New DropDownList
        AllCRFunctions.PopTZ(dl)
        ' Ten time zones whose values TransTZ turns into hour offsets: 0, then -4 down to -10.
        Assert.Equal({0, -4, -5, -5, -6, -7, -7, -8, -9, -10}, dl.Items.Cast(Of ListItem).Select(Function(i) AllCRFunctions.TransTZ(i.Value)))
        dl = New DropDownList
        AllCRFunctions.PopRange(dl)
        ' The range values are a blank, then day, week, month and year spans, then ALL.
        Assert.Equal({"", "1D", "2D", "3D", "5D", "2W", "3W", "1M", "2M", "3M", "4M", "6M", "1Y", "2Y", "ALL"}, dl.Items.Cast(Of ListItem).Select(Function(i) i.Value))
        dl = New DropDownList
        AllCRFunctions.PopSSSetupTypes(dl)
        AllCRFunctions.PopJobBoardCodeTypes(dl)
        ' The two calls together give 31 items, and entries can be found by text.
        Assert.Equal(31, dl.Items.Count)
        Assert.Equal("Codes.aspx?whichtable=DICETT", dl.Items.FindByText("Dice").Value)
        Dim rc As New RadComboBox
        AllCRFunctions.PopWebsiteTypes(rc, "1")
        ' Type "1" lists only two sites.
        Assert.Equal("CareersMain.aspx=Career Portal|OLGeneral.aspx=E-Offer Letter", L(rc.Items))
        AllCRFunctions.PopWebsiteTypes(rc, "")
        AllCRFunctions.PopLinkDD(rc, "y")
        AllCRFunctions.PopLinkDD(rc, "N")
        AllCRFunctions.PopPBTypes(rc)
        AllCRFunctions.PopSecurityDD(rc)
        AllCRFunctions.PopProcessesDD(rc)
        ' Items build up over all the calls. The first call adds 2, a blank type adds 7, and each
        ' PopLinkDD call adds 17. The last three calls add 17, 6 and 9.
        Assert.Equal(2 + 7 + 17 + 17 + 17 + 6 + 9, rc.Items.Count)
        ' Two items share this text with different pages, so text alone does not identify an item.
        Assert.Equal({"HASetup.aspx", "SVSetup.aspx"}, rc.Items.Where(Function(i) i.Text = "Advanced Applicant Import").Select(Function(i) i.Value))
    End Sub

    <Fact>
    Public Sub AddPI_and_AddMenuItem_add_child_links()
        Dim panel As New RadPanelItem
        ' True sets Target to "_blank"; False leaves it empty.
        AllCRFunctions.AddPI("Help", "help.aspx", panel, True)
        AllCRFunctions.AddPI("Home", "home.aspx", panel, False)
        Assert.Equal({"Help help.aspx _blank", "Home home.aspx"}, panel.Items.Select(Function(i) Trim(i.Text & " " & i.NavigateUrl & " " & i.Target)))
        Dim menu As New RadMenuItem
        ' Text and URL are trimmed. Level 1 gets no CSS classes, level 2 the Child2MenuItem set
        ' and level 0 the ChildMenuItem set. True opens the link in "_blank".
        AllCRFunctions.AddMenuItem(" Reports ", " rep.aspx ", menu, 1)
        AllCRFunctions.AddMenuItem("Sub", "sub.aspx", menu, 2, True)
        AllCRFunctions.AddMenuItem("Top", "top.aspx", menu, 0, False)
        Assert.Equal({"Reports rep.aspx", "Sub sub.aspx _blank Child2MenuItem Child2MenuItemOver Child2MenuItemClicked", "Top top.aspx ChildMenuItem ChildMenuItemOver ChildMenuItemClicked"},
                     menu.Items.Select(Function(i) Trim(Replace(i.Text & " " & i.NavigateUrl & " " & i.Target & " " & i.CssClass & " " & i.FocusedCssClass & " " & i.ClickedCssClass, "  ", " "))))
    End Sub
End Class
