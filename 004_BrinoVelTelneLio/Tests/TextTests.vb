' Normalising and formatting text values.
Public Class TextTests
    <Fact>
    Public Sub Text_values_are_normalised()
        ' FBN strips currency and grouping characters, FBD wraps a date in single quotes, and
        ' FixPhone formats by digit count, with ten digits taking the area-code form and seven the
        ' short form.
        Assert.Equal("1234", AllCRFunctions.FBN("$1,234"))
        Assert.Equal("'7/4/2024'", AllCRFunctions.FBD("7/4/2024"))
        Assert.Equal("(555) 123-4567", AllCRFunctions.FixPhone("5551234567"))
        Assert.Equal("555-1234", AllCRFunctions.FixPhone("5551234"))
        Assert.Equal("123-45-6789", AllCRFunctions.FixSSN("123456789"))
        Assert.Equal("5551234567", AllCRFunctions.AllNumeric(" (555) 123-4567"))
        ' FL and ReqTrun trim the value before cutting it to the given length, and ZeroPad pads on
        ' the left up to the width.
        Assert.Equal("abc", AllCRFunctions.FL("  abcdef  ", 3))
        Assert.Equal("00042", AllCRFunctions.ZeroPad("42", 5))
        Assert.Equal("07", AllCRFunctions.Make2("7"))
        Assert.Equal("abc", AllCRFunctions.ReqTrun(" abcdef ", 3))
        Assert.Equal("Jobs", AllCRFunctions.FindDBase("Server=s;Database=Jobs;User ID=u"))
        ' URLEncode turns a space into + and < into %3C.
        Assert.Equal("a+b%3Cc", AllCRFunctions.URLEncode("a b<c"))
        ' MakeFileName upper-cases the prefix and puts 7 to 12 digits before the extension.
        Assert.Matches("^AB\d{7,12}\.pdf$", AllCRFunctions.MakeFileName("ab", "pdf"))
        Assert.Equal("Y", AllCRFunctions.FixCheckBox(New System.Web.UI.WebControls.CheckBox With {.Checked = True}))
    End Sub

    <Fact>
    Public Sub Blank_bad_or_odd_sized_values_fall_back()
        ' Blank or non-numeric input gives 0 from FBN, and blank or invalid dates give null from
        ' FBD.
        Assert.Equal("0", AllCRFunctions.FBN(""))
        Assert.Equal("0", AllCRFunctions.FBN("12a"))
        Assert.Equal("null", AllCRFunctions.FBD(" "))
        Assert.Equal("null", AllCRFunctions.FBD("13/45/2024"))
        ' Other digit counts come back unchanged, while a blank phone comes back empty.
        Assert.Equal("12345", AllCRFunctions.FixPhone("12345"))
        Assert.Equal("", AllCRFunctions.FixPhone(" "))
        Assert.Equal("1234", AllCRFunctions.FixSSN("1234"))
        ' A value longer than the width is left as it is, and width 0 only trims the value.
        Assert.Equal("123456", AllCRFunctions.ZeroPad("123456", 5))
        Assert.Equal("abc", AllCRFunctions.ZeroPad(" abc ", 0))
        ' Make2 turns a blank into 00 and keeps only the first two characters of longer input;
        ' ReqTrun returns the whole trimmed value when the length is 0 or larger than the value.
        Assert.Equal("00", AllCRFunctions.Make2(""))
        Assert.Equal("12", AllCRFunctions.Make2("123"))
        Assert.Equal("abcdef", AllCRFunctions.ReqTrun(" abcdef ", 999))
        Assert.Equal("abcdef", AllCRFunctions.ReqTrun(" abcdef ", 0))
        ' This string, which has no User ID part, gives Nothing.
        Assert.Null(AllCRFunctions.FindDBase("Server=s;Database=Jobs"))
        ' For the zip extension the name carries no dot at all.
        Assert.DoesNotMatch("\.", AllCRFunctions.MakeFileName("ab", "zip"))
    End Sub

    <Fact>
    Public Sub Character_checks_and_counts()
        Assert.True(AllCRFunctions.HasValidCharacters("a b", "ab"))
        Assert.False(AllCRFunctions.HasValidCharacters("abd", "abc"))
        Assert.True(AllCRFunctions.HasSpace("a b"))
        ' HasSpace looks only inside the trimmed value, so outer spaces do not count.
        Assert.False(AllCRFunctions.HasSpace(" ab "))
        Assert.Equal(" ab c", AllCRFunctions.AllLetters(" a1b2 c"))
        ' CountStrings takes a regular expression, hence the escaped dot; "a.b.c" has two matches.
        Assert.Equal(2, AllCRFunctions.CountStrings("a.b.c", "\."))
    End Sub

    <Fact>
    Public Sub FindWord_marks_each_match_and_turns_each_line_break_into_one_BR()
        Dim mark = "<FONT FACE=Arial,Helvetica,sans-serif SIZE=2 COLOR=#ff0000><B>JAVA</B></font>"
        Assert.Equal("I know " & mark & "<BR>and " & mark & " too",
                     AllCRFunctions.FindWord("I know java" & vbCrLf & "and Java too", "java", "red"))
        ' A run of line breaks collapses into one <BR>; red maps to #ff0000 while an unknown
        ' colour such as teal gives #000000, and a blank search word leaves the text as it is.
        Assert.Equal("a<BR>b", AllCRFunctions.FindWord("a" & vbCrLf & vbCrLf & vbCrLf & "b", "x", "blue"))
        Assert.Contains("COLOR=#000000", AllCRFunctions.FindWord("java", "java", "teal"))
        Assert.Equal(" as is ", AllCRFunctions.FindWord(" as is ", " ", "red"))
    End Sub
End Class
