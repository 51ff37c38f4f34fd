''' <summary>
''' Checks that the parsing licence is refused. With a setupha row whose stored code isn't accepted,
''' SetAdvancedImportEnabled still returns True with an empty error and switches haenabled to N.
''' Once the database work fails, it returns False with an error starting with the registration
''' message. The registration calls return False for a key passed in, for one read from setupha, and
''' for an empty key.
''' </summary>
Public Class ParsingLicenceTests
    <Fact>
    Public Sub Advanced_import_is_switched_off_when_the_code_is_not_valid()
        Dim cs = NewDatabase(), err = ""
        Exec(cs, "insert setup(companyname) values('Acme')")
        Exec(cs, "insert setupha(haenabled,sovrencode) values('Y','QUJDREVGR0hJSktMTU5PUA==')")
        Assert.True(ParsingFunctions.SetAdvancedImportEnabled(cs, "jdoe", err))
        Assert.Equal("", err)
        Assert.Equal("N", Exec(cs, "select haenabled from setupha"))
        Exec(cs, "drop table setupha") ' the database work fails
        Assert.False(ParsingFunctions.SetAdvancedImportEnabled(cs, "jdoe", err))
        Assert.StartsWith("Error occurred while registering parsing software.", err)
    End Sub

    <Fact>
    Public Sub The_parser_licence_is_refused_from_every_source()
        Dim cs = NewDatabase(), web = "licence-from-web-config", none = ""
        Exec(cs, "insert setupha(sovrenkey) values('licence-from-setup')")
        Using c = Open(cs)
            Assert.False(ParsingFunctions.RegisterSovrenLicense(c, IO.Path.GetTempPath(), web))
            Assert.False(ParsingFunctions.RegisterSovrenLicenseFromSetupTable(c))
            Exec(cs, "update setupha set sovrenkey=''")
            Assert.False(ParsingFunctions.RegisterSovrenLicense(c, IO.Path.GetTempPath(), none))
        End Using
    End Sub
End Class
