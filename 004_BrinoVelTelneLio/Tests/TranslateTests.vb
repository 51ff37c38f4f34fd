' Stored codes turned into display text or values.
Public Class TranslateTests
    <Fact>
    Public Sub Codes_turn_into_labels_numbers_and_dates()
        Assert.Equal("Sunday", AllCRFunctions.TransDOW(0))
        ' 45 is read as minutes and 2 as hours, while 90 gets no label and comes back unchanged.
        Assert.Equal("45 Minutes", AllCRFunctions.TransDuration("45"))
        Assert.Equal("2 Hours", AllCRFunctions.TransDuration("2"))
        ' TransYN trims and ignores case: n gives No, x gives Withheld, and other codes give an
        ' empty string.
        Assert.Equal("Withheld", AllCRFunctions.TransYN("x"))
        Assert.Equal("No", AllCRFunctions.TransYN(" n "))
        Assert.Equal(-5, AllCRFunctions.TransTZ("eastern"))
        ' PopStuff has its own TransTZ and TransRange, checked alongside the module's versions.
        Assert.Equal(-10, BrinoVel.PopStuff.TransTZ("HAWAII"))
        Assert.Equal("Internally/Externally", AllCRFunctions.TransPosted("e"))
        ' TransRange counts back from today: 3W is 21 days, 6m is 183 days and 0D is today, while
        ' ALL or a blank gives 1/1/1900.
        Assert.Equal(Today.AddDays(-21), AllCRFunctions.TransRange("3W"))
        Assert.Equal(Today.AddDays(-183), BrinoVel.PopStuff.TransRange("6m"))
        Assert.Equal(Today, BrinoVel.PopStuff.TransRange("0D"))
        Assert.True(AllCRFunctions.HasAllOrAny("skill"))
    End Sub

    <Fact>
    Public Sub Unknown_codes_fall_back()
        Assert.Equal("", AllCRFunctions.TransDOW(7))
        Assert.Equal("90", AllCRFunctions.TransDuration("90"))
        Assert.Equal("", AllCRFunctions.TransYN("Q"))
        Assert.Equal(0, AllCRFunctions.TransTZ(""))
        Assert.Equal("", AllCRFunctions.TransPosted("Z"))
        Assert.Equal(#1/1/1900#, AllCRFunctions.TransRange("ALL"))
        Assert.Equal(#1/1/1900#, BrinoVel.PopStuff.TransRange(""))
        Assert.False(AllCRFunctions.HasAllOrAny("status"))
    End Sub

    <Fact>
    Public Sub WhatType_reads_misc_field_types_from_setup()
        Dim cs = NewDatabase()
        Using c = Open(cs)
            ' With no setup row WhatType gives Nothing. The misc types come from amiscNtype, where
            ' y means a list (LST) and N plain text, and fixed fields have fixed types.
            Assert.Null(AllCRFunctions.WhatType("misc1", c))
            Exec(cs, "insert setup(amisc1type,amisc2type) values('y','N')")
            Assert.Equal("LST", AllCRFunctions.WhatType("MISC1", c))
            Assert.Equal("TXT", AllCRFunctions.WhatType("misc2", c))
            Assert.Equal("TXT", AllCRFunctions.WhatType("firstname", c))
            Assert.Equal("DATE", AllCRFunctions.WhatType("appdates", c))
            Assert.Equal("LST", AllCRFunctions.WhatType("status", c))
        End Using
    End Sub
End Class
