' User (login) fields, e-mail and rights; the per-user memory string.
Public Class UserLookupTests
    ''' <summary>
    ''' JSMITH is stored with a trailing space and an e-mail field holding two addresses, and only
    ''' JSMITH has a memory string.
    ''' </summary>
    Private Shared Function UserDatabase() As String
        Dim cs = NewDatabase()
        ' createreqforms is a slash-separated list; "a//b/" counts as 2 and "x/y/z/" as 3, so
        ' empty entries are not counted.
        Exec(cs, "insert logingroup(groupname,printapp,createreqforms) values('G1','Y','a//b/')")
        Exec(cs, "insert logingroup(groupname,printapp,createreqforms) values('G2','N','x/y/z/')")
        Exec(cs, "insert login(userid,username,email,logingroup,memory) values('JSMITH ','Jane Smith','jane@example.com;boss@example.com','G1','YN')")
        Exec(cs, "insert login(userid,username,email,logingroup) values('BOB','Bob Jones','bob@example.com','G2')")
        Return cs
    End Function

    <Fact>
    Public Sub User_fields_email_and_rights_come_from_login()
        Dim cs = UserDatabase()
        Exec(cs, "insert links(linkname,link) values('Intranet','http://intra')")
        Exec(cs, "insert linksecurity(linkseq,userid) values(1,'jsmith')")
        Exec(cs, "insert equestusers(cruser,equser) values('JSMITH','jane-eq')")
        ' User ids match whatever their case and outer spaces, as " jsmith" and "JSmith" show.
        Assert.Equal("Jane Smith", AllCRFunctions.FUF("username", " jsmith", cs))
        ' LinkAvail gives Y only where linksecurity has a row for that user and link number.
        Assert.Equal("Y", AllCRFunctions.LinkAvail("JSmith", "1", cs))
        Assert.Equal("N", AllCRFunctions.LinkAvail("bob", "1", cs))
        ' UserNameHT is keyed by the upper-case user id.
        Assert.Equal("Bob Jones", AllCRFunctions.UserNameHT(cs)("BOB"))
        Using c = Open(cs)
            Assert.Equal("bob@example.com", AllCRFunctions.FUFCon("email", "bob", c))
            Assert.Equal("jane@example.com;boss@example.com", AllCRFunctions.FindUserEmail("jsmith", c))
            ' FindUserFromEmail returns only the first address in the list, and
            ' FindUserNameByEmail matches the whole list whatever its case.
            Assert.Equal("jane@example.com", AllCRFunctions.FindUserFromEmail("jsmith", c))
            Assert.Equal("Jane Smith", AllCRFunctions.FindUserNameByEmail("JANE@example.com;boss@example.com", c))
            ' FindSecurity reads the named column from the row of the user's logingroup.
            Assert.Equal("Y", AllCRFunctions.FindSecurity("printapp", "jsmith", c))
            Assert.Equal("N", AllCRFunctions.FindSecurity("printapp", "bob", c))
            Assert.Equal("jane-eq", AllCRFunctions.FindeQuestUserField("jsmith", "equser", c))
            Assert.Equal("Jane Smith", AllCRFunctions.UserNameHTCon(c)("JSMITH"))
            ' The data set has a Sec table of group rights and a Link table of the user's links.
            Dim ds = AllCRFunctions.MakeUserDSCon("jsmith", c)
            Assert.Equal("Y", ds.Tables("Sec").Rows(0)("printapp"))
            Assert.Equal("Intranet", ds.Tables("Link").Rows(0)("linkname"))
            Assert.Equal(2, AllCRFunctions.CountMyCreateReqTemplates("jsmith", c))
            Assert.Equal(3, AllCRFunctions.CountMyCreateReqTemplates("bob", c))
        End Using
    End Sub

    <Fact>
    Public Sub Unknown_user_gives_empty_values()
        Dim cs = UserDatabase()
        ' An unknown user gives empty strings, zero counts and an empty Sec table rather than an
        ' error.
        Assert.Equal("", AllCRFunctions.FUF("username", "nobody", cs))
        Using c = Open(cs)
            Assert.Equal("", AllCRFunctions.FindUserEmail("nobody", c))
            Assert.Equal("", AllCRFunctions.FindUserFromEmail("nobody", c))
            Assert.Equal("", AllCRFunctions.FindSecurity("printapp", "nobody", c))
            Assert.Equal(0, AllCRFunctions.CountMyCreateReqTemplates("nobody", c))
            Assert.Equal(0, AllCRFunctions.MakeUserDSCon("nobody", c).Tables("Sec").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Memory_flag_is_read_and_written_at_its_position()
        Dim cs = UserDatabase()
        ' Positions count from 1: a position past the end of the string but within 200 reads as a
        ' space, and one beyond 200 reads as empty.
        Assert.Equal("N", AllCRFunctions.ReadMemory("YN", 2))
        Assert.Equal(" ", AllCRFunctions.ReadMemory("YN", 5))
        Assert.Equal("", AllCRFunctions.ReadMemory("YN", 201))
        Using c = Open(cs)
            ' WriteMemoryCon pads the string to 200 characters, puts the value at the position,
            ' saves it to the user's memory and returns it.
            Dim saved = AllCRFunctions.WriteMemoryCon("YN", "y", 5, c, "jsmith")
            Assert.Equal(200, saved.Length)
            Assert.Equal("YN  y", saved.TrimEnd())
            ' The saved value reads back without its trailing padding.
            Assert.Equal("YN  y", AllCRFunctions.FUFCon("memory", "jsmith", c))
        End Using
    End Sub

    <Fact>
    Public Sub Memory_positions_hold_on_blank_or_short_strings()
        ' WriteMemoryNoSave builds the same 200-character string without saving it. Only the
        ' value's first character is written, a blank value writes a space, and position 201
        ' leaves the content as it was.
        Dim fresh = AllCRFunctions.WriteMemoryNoSave("", "Y", 5)
        Assert.Equal("Y", AllCRFunctions.ReadMemory(fresh, 5))
        Assert.Equal(" ", AllCRFunctions.ReadMemory(fresh, 1))
        Assert.Equal("YYY", AllCRFunctions.WriteMemoryNoSave("YNY", "Yes", 2).TrimEnd())
        Assert.Equal("Y Y", AllCRFunctions.WriteMemoryNoSave("YNY", "", 2).TrimEnd())
        Assert.Equal("YNY", AllCRFunctions.WriteMemoryNoSave("YNY", "N", 201).TrimEnd())
        Assert.Equal(200, AllCRFunctions.WriteMemoryNoSave("YNY", "N", 201).Length)
    End Sub
End Class
