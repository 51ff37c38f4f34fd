Imports System.Security.Cryptography
Imports System.Text

' Encryption, hashes, scrambling and random keys; self-service passwords; licence fields.
Public Class CryptoTests
    <Fact>
    Public Sub Text_encrypts_hashes_and_scrambles_reversibly()
        Dim secret = AllCRFunctions.EncryptString("secret pw", CSKey)
        Assert.NotEqual("secret pw", secret)
        ' Encryption with CSKey round-trips to the original text.
        Assert.Equal("secret pw", AllCRFunctions.DecryptString(secret, CSKey))
        ' HashString equals the Base64 SHA-1 of the text's UTF-16 bytes.
        Assert.Equal(Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.Unicode.GetBytes("abc"))), AllCRFunctions.HashString("abc"))
        Dim scrambled = AllCRFunctions.Scramble("Hello1")
        ' Scrambled text is digits only. It unscrambles to the uppercased original, so letter case
        ' is lost.
        Assert.Matches("^\d+$", scrambled)
        Assert.Equal("HELLO1", AllCRFunctions.UnScramble(scrambled))
        Assert.Equal(24, AllCRFunctions.CreateRandomKey(24).Length)
        ' Random keys use uppercase letters and digits and random numbers use only digits, each of
        ' the requested length.
        Assert.Matches("^[A-Z0-9]{8}$", AllCRFunctions.CreateRandomKey(8))
        Assert.Matches("^\d{6}$", AllCRFunctions.CreateRandomNumber(6))
    End Sub

    <Fact>
    Public Sub Wrong_key_or_bad_text_fails()
        Dim secret = AllCRFunctions.EncryptString("secret pw", CSKey)
        ' A different key makes decryption throw a CryptographicException or a subclass.
        ' UnScramble of text holding a non-digit returns a fixed marker instead of throwing.
        Assert.ThrowsAny(Of CryptographicException)(Function() AllCRFunctions.DecryptString(secret, "another-key-0123456789ab"))
        Assert.Equal("THISPASSWORDHASLETTERSINIT", AllCRFunctions.UnScramble("12x"))
    End Sub

    <Fact>
    Public Sub SelfService_password_follows_the_setupcareers_scheme()
        Dim cs = NewDatabase()
        ' Without a setupcareers row the password is a six-digit number.
        Assert.Matches("^\d{6}$", AllCRFunctions.CreateSSPassword(cs, "Ann", "Lee", "123456789", "PA", "19103"))
        Exec(cs, "insert setupcareers(sspwdscheme) values(@p0)", "{FirstName}-{LastName}-{FirstInitial}-{Last4SSN}-{Random#2}-{Random#4}-{Random8}-{HomeState}-{HomeZip} x")
        ' Traced tokens: FirstName and LastName are uppercased with the apostrophe removed.
        ' FirstInitial keeps the given case ("a") and Last4SSN is "6789". Random#2 and Random#4
        ' are digits, Random8 is eight uppercase letters or digits, and state and zip are as
        ' given. The space before "x" is dropped.
        Dim pattern = "^ANN-ONEIL-a-6789-\d{2}-\d{4}-[A-Z0-9]{8}-PA-19103x$"
        Assert.Matches(pattern, AllCRFunctions.CreateSSPassword(cs, "ann", "O'Neil", "123456789", "PA", "19103"))
        Using c = Open(cs)
            Assert.Matches(pattern, AllCRFunctions.CreateSSPasswordCon(c, "ann", "O'Neil", "123456789", "PA", "19103"))
        End Using
    End Sub

    <Fact>
    Public Sub Licence_fields_are_empty_without_a_valid_licence()
        ' The licence check stays in force: text not made with the licence key gives "".
        For Each licence In {AllCRFunctions.EncryptString("Acme*GOLD*SUITE", CSKey), "not a licence", ""}
            ' Text encrypted with CSKey, plain text and "" all give "" from every licence field.
            Assert.Equal("", AllCRFunctions.FindVSLCompany(licence))
            Assert.Equal("", AllCRFunctions.FindVSLLevel(licence))
            Assert.Equal("", AllCRFunctions.FindVSLProduct(licence))
        Next
    End Sub
End Class
