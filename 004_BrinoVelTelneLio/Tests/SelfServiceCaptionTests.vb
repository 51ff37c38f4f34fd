Imports System.Collections.Generic

Public Class SelfServiceCaptionTests
    ''' <summary>
    ''' Returns the caption and required flag of one field on one page, joined by "|"; the tests
    ''' expect Nothing when no row matches.
    ''' </summary>
    Private Shared Function Caption(ByVal con As String, ByVal field As String, ByVal page As String) As String
        Return Exec(con, "select caption+'|'+required from setupselfservicecaptions where fieldname=@p0 and setuppage=@p1", field, page)
    End Function

    <Fact>
    Public Sub Saves_and_loads_captions_and_required_flags()
        Dim cs = NewDatabase(), cap = "Home phone", list = "", req = "", found = "", required = False
        Using c = Open(cs)
            ' The trailing True stores required Y. Saving the same field and page again replaces
            ' its row rather than adding another, as the list check below shows.
            SSSetup.SaveFieldAttribs("HOMEPHONE", cap, "contactinfo", c, True)
            cap = "Cell" : SSSetup.SaveFieldAttribs("CELL", cap, "contactinfo", c, True)
            cap = "Mobile" : SSSetup.SaveFieldAttribs("CELL", cap, "contactinfo", c) ' the 4-argument overload stores required N
            cap = "Personal" : SSSetup.SaveFieldAttribs("HDRPERSONAL", cap, "personalinfo", c)
            Assert.Equal("Mobile|N", Caption(cs, "CELL", "contactinfo"))
            SSSetup.LoadFieldList(list, "contactinfo", c)
            SSSetup.LoadRequiredList(req, "contactinfo", c)
            ' Lists the page's fields in saving order, separated by "/"; the personalinfo header
            ' is absent because it belongs to another page.
            Assert.Equal("HOMEPHONE/CELL", list)
            ' CELL left the required list once its last save stored N.
            Assert.Equal("HOMEPHONE", req)
            ' The caption and required flag come back through the found and required arguments.
            SSSetup.LoadFieldAttribs("HOMEPHONE", found, "contactinfo", required, c)
            Assert.Equal("Home phone", found)
            Assert.True(required)
            Assert.Equal("Mobile", SSSetup.GetFieldCaption("CELL", "contactinfo", c))
            ' Captions are kept per page, and CELL has none on general.
            Assert.Equal("", SSSetup.GetFieldCaption("CELL", "general", c))
            ' contactinfo holds HOMEPHONE and CELL, while personalinfo holds only HDRPERSONAL. ANY
            ' is true for personalinfo because that page has a row. NOHEADERS is true for
            ' contactinfo and false for personalinfo, whose only row is the header.
            Assert.Equal({True, False, True, True, False}, {CBool(SSSetup.FieldExists("CELL", "contactinfo", c)), CBool(SSSetup.FieldExists("CELL", "personalinfo", c)),
                CBool(SSSetup.FieldExists("ANY", "personalinfo", c)), CBool(SSSetup.FieldExists("NOHEADERS", "contactinfo", c)), CBool(SSSetup.FieldExists("NOHEADERS", "personalinfo", c))})
            ' The table holds only this page's two rows, and a lookup of an absent field returns
            ' an empty string.
            Dim t = SSSetup.CreateCaptionsDataTable(c, "contactinfo")
            Assert.Equal(2, t.Rows.Count)
            Assert.Equal("Mobile", SSSetup.GetCaptionFromTable("CELL", t))
            Assert.Equal("Y", SSSetup.GetRequiredFromTable("HOMEPHONE", t))
            Assert.Equal("", SSSetup.GetRequiredFromTable("FAX", t))
        End Using
    End Sub

    <Fact>
    Public Sub A_blank_caption_deletes_the_field_and_clearing_empties_only_that_page()
        Dim cs = NewDatabase(), cap = "Cell"
        Using c = Open(cs)
            SSSetup.SaveFieldAttribs("CELL", cap, "contactinfo", c)
            SSSetup.SaveFieldAttribs("CELL", cap, "general", c)
            SSSetup.SaveFieldAttribs("FAX", cap, "contactinfo", c)
            ' A caption of a single space counts as blank.
            cap = " "
            ' The blank caption deletes CELL on contactinfo only; the general row stays.
            SSSetup.SaveFieldAttribs("CELL", cap, "contactinfo", c)
            SSSetup.SaveFieldAttribs("PAGER", cap, "contactinfo", c) ' no row and no caption: nothing saved
            Assert.Equal(2, CInt(Exec(cs, "select count(*) from setupselfservicecaptions")))
            Assert.Null(Caption(cs, "CELL", "contactinfo"))
            ' Clearing contactinfo removes FAX, and clearing with an empty page name removes
            ' nothing, so only the general CELL row survives.
            SSSetup.ClearSSCaptionTable("contactinfo", c)
            SSSetup.ClearSSCaptionTable("", c)
        End Using
        Assert.Equal(1, CInt(Exec(cs, "select count(*) from setupselfservicecaptions")))
        Assert.Equal("Cell|N", Caption(cs, "CELL", "general"))
    End Sub

    <Fact>
    Public Sub Control_labels_default_blank_general_captions()
        Dim cs = NewDatabase(), cap = "", req = ""
        ' EMAIL has a blank caption on general and CELL has a blank caption on contactinfo; CELL's
        ' lower-case y is read back below.
        Exec(cs, "insert setupselfservicecaptions(fieldname,caption,required,setuppage) values('EMAIL','','Y','general'),('YES','Sure','N','general'),('CELL','','y','contactinfo')")
        Dim labels As New Dictionary(Of String, String)
        SSSetup.FillControlLabels(labels, cs)
        ' A blank general caption is replaced by a built-in label, while a set caption such as
        ' Sure is kept. contactinfo rows never enter this string dictionary.
        Assert.Equal("Email Address|Sure", labels("EMAIL") & "|" & labels("YES"))
        Assert.False(labels.ContainsKey("CELL"))
        Dim d As New Dictionary(Of String, SSSetup.clsControlCaption)
        SSSetup.FillControlLabels(d, cs)
        ' Lookups ignore case and default to the general page.
        Assert.Equal("Email Address|Sure", SSSetup.GetControlLabel(d, "email") & "|" & SSSetup.GetControlLabel(d, "YES", "General"))
        Assert.Equal("", SSSetup.GetControlLabel(d, "Cell", "ContactInfo")) ' blank captions on other pages stay blank
        ' An unknown field returns its own name as the label.
        Assert.Equal("NoSuch", SSSetup.GetControlLabel(d, "NoSuch"))
        ' Caption and required come back through the arguments, with y upper-cased to Y.
        SSSetup.LoadFieldAttribs(d, "cell", cap, "contactinfo", req)
        Assert.Equal("|Y", cap & "|" & req)
        ' A field missing from the dictionary gives an empty caption and N.
        SSSetup.LoadFieldAttribs(d, "FAX", cap, "contactinfo", req)
        Assert.Equal("|N", cap & "|" & req)
    End Sub

    <Fact>
    Public Sub General_captions_are_created_only_where_missing()
        Dim cs = NewDatabase(), empty = NewDatabase()
        Exec(cs, "insert setupselfservicecaptions(fieldname,caption,required,setuppage) values('EMAIL','Mail me','N','general')")
        ' Running it twice shows rows are added only where missing. The existing EMAIL caption
        ' keeps its text and flag, and the total ends at 88.
        SSSetup.CreateGeneralCaptions(cs)
        SSSetup.CreateGeneralCaptions(cs)
        Assert.Equal("Mail me|N", Caption(cs, "EMAIL", "general"))
        Assert.Equal("Email and Confirm Email do not match|Y", Caption(cs, "CONFIRMEMAILERROR", "general"))
        Assert.Equal("Show Non-Open Jobs|Y", Caption(cs, "SHOWALLNONOPENJOBS", "general"))
        Assert.Equal(88, CInt(Exec(cs, "select count(*) from setupselfservicecaptions")))
        ' loading labels from an empty table seeds the general captions, for the next load
        Dim d As New Dictionary(Of String, SSSetup.clsControlCaption)
        SSSetup.FillControlLabels(d, empty)
        Assert.Empty(d)
        Assert.Equal("Yes|Y", Caption(empty, "YES", "general"))
    End Sub

    <Fact>
    Public Sub Availability_is_switched_off_for_pages_without_fields()
        Dim cs = NewDatabase(), err = ""
        Exec(cs, "insert setupselfservice(contactinfo,contactinfoemp,availpersonalinfo,availpersonalinfoemp,availskills,availnp) values('Y','Y','Y','Y','Y','Y')")
        Exec(cs, "insert setupselfservicecaptions(fieldname,caption,setuppage) values('CELL','Cell','contactinfo'),('HDRPERSONAL','Personal','personalinfo')")
        ' contactinfo has a non-header field, so both of its flags stay Y. personalinfo holds only
        ' a header, and skills and np have no rows, so their four flags are switched to N.
        SSSetup.UpdateSSAvailability(cs)
        Assert.Equal("YYNNNN", String.Concat({"contactinfo", "contactinfoemp", "availpersonalinfo", "availpersonalinfoemp", "availskills", "availnp"}.Select(Function(f) Exec(cs, "select " & f & " from setupselfservice"))))
        ' On success err is set to empty. An unknown column puts the field name and the SQL Server
        ' message in err instead of throwing.
        SSSetup.UpdateSelfServiceSetupField("availskills", "Y", cs, err)
        Assert.Equal("", err)
        Assert.Equal("Y", Exec(cs, "select availskills from setupselfservice"))
        SSSetup.UpdateSelfServiceSetupField("nosuchfield", "Y", cs, err)
        Assert.StartsWith("Unable to update setupselfservice field: nosuchfield Invalid column name", err)
    End Sub
End Class
