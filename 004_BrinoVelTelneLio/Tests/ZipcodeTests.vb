Imports System.Configuration

' The tests of one class run one at a time, so the service address set here holds for each test.
Public Class ZipcodeTests
    ''' <summary>
    ''' The local HTTP server answers the zip service calls.
    ''' </summary>
    Private ReadOnly Service As String = "http://127.0.0.1:" & HttpPort & "/webservices/"
    ''' <summary>
    ''' A unique sender address lets SupportMail pick out this test's alerts from the shared mail
    ''' folder.
    ''' </summary>
    Private ReadOnly From As String = "hr-" & Guid.NewGuid().ToString("N") & "@test.example"

    ' Mono's settings provider reads only <entry assembly>.config, and the test host has no entry
    ' assembly, so App.config is not seen: the address is set on the settings object instead.
    Private Shared Sub UseService(ByVal url As String)
        ' Finds the Default settings instance by its type name through reflection.
        Dim s = GetType(Zipcodes).Assembly.GetType("BrinoVel.TelneLio.My.MySettings").GetProperty("Default").GetValue(Nothing)
        CType(s, SettingsBase)("ZipCodeServiceURL") = url
    End Sub

    ' A database whose setup row has the mail settings and the given zipcodekey.
    Private Function Setup(ByVal key As String) As String
        Dim cs = NewDatabase()
        UseTestMail(cs, From)
        Exec(cs, "update setup set zipcodekey=@p0", key)
        UseService(Service)
        Return cs
    End Function

    Private Function SupportMail() As List(Of String)
        Return MailTo("support@vendor.example").Where(Function(m) m.Contains(From)).ToList()
    End Function

    ''' <summary>
    ''' GetZipCodeList returns a success flag and fills the list and err ByRef; the helper joins
    ''' them as "flag:list", and the user jdoe is logged as JDOE.
    ''' </summary>
    Private Shared Function Zips(ByVal zip As String, ByVal radius As Integer, ByVal units As String, ByVal cs As String, Optional ByRef err As String = "") As String
        Dim list = ""
        Return Zipcodes.GetZipCodeList(zip, radius, units, list, err, cs, "jdoe") & ":" & list
    End Function

    <Fact>
    Public Sub Lists_codes_within_the_radius_with_the_setup_key()
        Dim cs = Setup(Guid.NewGuid().ToString("N")), err = "x"
        ' The zip is trimmed before the lookup, and err is cleared on success.
        Assert.Equal("True:10001,10016,07030,10002,10025,11201", Zips(" 10001 ", 5, "MILES", cs, err))
        Assert.Equal("", err)
        Assert.Empty(SupportMail()) ' one call used: no usage alert
    End Sub

    <Fact>
    Public Sub Radius_is_whole_miles_clamped_to_1_to_50()
        Dim cs = Setup(Guid.NewGuid().ToString("N"))
        ' A negative radius is raised to 1, and 500 is cut down to 50.
        Assert.Equal("True:10001", Zips("10001", -5, "MILES", cs))
        Assert.Equal("True:10001,10016,07030,10002,10025,11201,11215,10451,07102,10301,07601,11501,10601,08901,06901", Zips("10001", 500, "MILES", cs))
        ' 10 km is 6 miles; 10 miles reaches further
        Assert.Equal("True:10001,10016,07030,10002,10025,11201", Zips("10001", 10, "kilometers", cs))
        ' 10 km becomes 6 whole miles, which gives the same list as 5 miles.
        Assert.Equal("True:10001,10016,07030,10002,10025,11201,11215,10451,07102,10301,07601", Zips("10001", 10, "MILES", cs))
        ' 50 miles × 1.609344 = 80.4672 km, and 80 km × 0.621371192 = 49.70969536 miles.
        Assert.Equal(80.4672, Zipcodes.ConvertMilesToKilometers(50), 6)
        Assert.Equal(49.70969536, Zipcodes.ConvertKilometersToMiles(80), 6)
    End Sub

    <Fact>
    Public Sub An_unknown_code_returns_itself_and_the_service_text()
        Dim cs = Setup(Guid.NewGuid().ToString("N")), err = ""
        ' For an unknown code the flag is False, the list holds the code itself and err holds the
        ' service's message.
        Assert.Equal("False:99999", Zips("99999", 5, "MILES", cs, err))
        Assert.Equal("Zip code 99999 not found", err)
    End Sub

    <Fact>
    Public Sub Without_a_key_the_user_is_told_and_support_is_mailed()
        Dim cs = Setup(""), err = ""
        ' An empty key gives False with an empty list, a message for the user, an errorlog row
        ' under JDOE and one support mail.
        Assert.Equal("False:", Zips("10001", 5, "MILES", cs, err))
        Assert.StartsWith("Zip codes are updating", err)
        Assert.Equal("No license key found for zip codes. ", Exec(cs, "select errormessage from errorlog where userid='JDOE'"))
        Assert.Contains("No license key found for zip codes.", Assert.Single(SupportMail()))
    End Sub

    <Fact>
    Public Sub Support_is_mailed_when_usage_nears_the_limit()
        Dim key = Guid.NewGuid().ToString("N"), cs = Setup(key)
        Using w As New Net.WebClient
            ' 45 direct calls with the same key raise its usage count, so the helper's call is the
            ' 46th and triggers the near-limit alert.
            For i = 1 To 45
                w.DownloadString(Service & "radius.php?key=" & key & "&zip=10001&radius=1")
            Next
        End Using
        Assert.Equal("True:10001", Zips("10001", 1, "MILES", cs))
        Dim text = "Approaching Zipwise call limit. Calls used is: 46."
        Assert.Equal(text, Exec(cs, "select errormessage from errorlog"))
        Assert.Contains(text, Assert.Single(SupportMail()))
    End Sub

    <Fact>
    Public Sub A_failed_call_is_logged_and_mailed_to_support()
        Dim cs = Setup(Guid.NewGuid().ToString("N")), err = ""
        Try
            ' Port 1 refuses connections; Finally restores the service address so that the later
            ' tests still reach it.
            UseService("http://127.0.0.1:1/webservices/")
            Assert.Equal("False:", Zips("10001", 5, "MILES", cs, err))
        Finally
            UseService(Service)
        End Try
        Assert.StartsWith("Zip codes are updating", err)
        ' The logged text carries the connection error.
        Assert.Contains("Connection refused", CStr(Exec(cs, "select errormessage from errorlog")))
        Assert.Single(SupportMail())
    End Sub
End Class
