Imports System.Data.SqlClient

''' <summary>
''' Fills merge placeholders in letter and e-mail text, such as {FirstName} or {ReqCode}, with
''' values read from the applicant, requisition, offer and interview tables, and blanks them out
''' when no record is found. Each Replace method copies its input, runs a parameterized query, reads
''' the first row and chains Replace calls that swap each known placeholder for a column value.
''' Methods given only a connection string open and close their own SqlConnection. The six-argument
''' ReplaceAppFields and ReplaceReqFields overloads also open their own connection and never read
''' the one passed in. ReplaceAppReqFields, ReplaceReqFieldsOnly and the seq-based
''' ReplaceOfferFields run on the connection handed in, which must already be open. Several methods
''' fill the same placeholder, such as {MiscN} or {OfferReq}, so the one that runs first on a text
''' decides its value; the Contains methods let callers test for a family before querying, and the
''' BlankOut methods remove a family without touching the database.
''' </summary>
Public Class MergeFunctions

    ''' <summary>
    ''' Passed to EncryptString together with FindDBase's result whenever a link needs a dbase
    ''' parameter; each link builder in this class uses this same value.
    ''' </summary>
    Private Const sKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

    ''' <summary>
    ''' Convenience overload: opens a connection from pConString, calls the full overload with
    ''' ReplaceCRWithBR False, and closes it afterward. The full overload opens a second connection
    ''' of its own for all its queries, so conX here is only opened and closed.
    ''' </summary>
    Public Shared Function ReplaceAppFields(ByVal InitText As String, ByVal Applnum As String, ByVal CRLink As String, ByVal UserID As String, ByVal pConString As String) As String
        Dim rString As String = ""
        Dim conX As New SqlConnection(pConString)
        conX.Open()
        rString = ReplaceAppFields(InitText, Applnum, CRLink, UserID, pConString, conX, False)
        ' This Close is not in a Finally block; it is reached because the full overload catches
        ' its own exceptions, so only an exception from its logging call or its own Open would
        ' skip it.
        conX.Close()
        Return rString
    End Function
    'ReplaceAppFields adds the Apllicant Merge fields they need the app data for
    Public Shared Function ReplaceAppFields(ByVal InitText As String, ByVal Applnum As String, ByVal CRLink As String, ByVal UserID As String, ByVal ConString As String, ByRef conX As SqlConnection, Optional ByVal ReplaceCRWithBR As Boolean = False) As String
        ' CRString is the working copy that every Replace below feeds into the next, so the order
        ' of the Replace calls is the order in which placeholders are resolved.
        Dim CRString As String = InitText
        Dim cmdX As SqlCommand
        Dim dr As SqlDataReader
        Dim PrintApp As String
        Dim qKey As Byte()
        'Line added 1/5/17 to fix error when a merge field is not found
        Dim con As New SqlConnection(ConString)
        con.Open()
        Try
            ' PrintApp stays "N" for a blank or whitespace-only UserID, which later removes the
            ' {Application} link; otherwise it takes FindSecurity's result for "printapp", and any
            ' value other than exactly "N" shows that link.
            PrintApp = "N"
            If Len(Trim(UserID)) > 0 Then PrintApp = AllCRFunctions.FindSecurity("printapp", UserID, con)

            ' qKey is read once per call from the same connection and is used only to key the
            ' SecureQueryString built after a row is found.
            qKey = AllCRFunctions.FindQKey(con)

            'I changed this to a left outer join with deltekcostpoint 
            cmdX = New SqlCommand("select a.applnum,a.ssn,a.lastname,a.firstname,a.middlename,a.nickname,a.maidenname,a.homestreet1,a.homestreet2,a.homecity,a.homestate,a.homezip,a.homecountry,a.homephone,a.workphone,a.cellphone,a.fax,a.workext,a.email,a.workemail,a.primaryemail,a.gender,a.handicap,a.vietnamvet,a.medalvet,a.disvet,a.SpecialDisVet,a.ProtectedVeteran,a.othervet,a.vetsep,a.maritalstatus,a.birthdate,a.applicationdate,a.status,a.desiredsalary,a.statusdate,a.empref,a.pin,a.sslogin,a.resume,a.coverletter,a.resumefiletype,a.refcat,a.linkedinurl," & _
                  "ct.descr as StatusDescr, ct22.descr as ReferralDescr, ct23.descr as EthnicDescr, ct24.descr as PositionDesiredDescr, " & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct1.descr,''))))>0 THEN ct1.Descr ELSE a.Misc1 END as Misc1Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct2.descr,''))))>0 THEN ct2.Descr ELSE a.Misc2 END as Misc2Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct3.descr,''))))>0 THEN ct3.Descr ELSE a.Misc3 END as Misc3Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct4.descr,''))))>0 THEN ct4.Descr ELSE a.Misc4 END as Misc4Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct5.descr,''))))>0 THEN ct5.Descr ELSE a.Misc5 END as Misc5Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct6.descr,''))))>0 THEN ct6.Descr ELSE a.Misc6 END as Misc6Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct7.descr,''))))>0 THEN ct7.Descr ELSE a.Misc7 END as Misc7Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct8.descr,''))))>0 THEN ct8.Descr ELSE a.Misc8 END as Misc8Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct9.descr,''))))>0 THEN ct9.Descr ELSE a.Misc9 END as Misc9Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct10.descr,''))))>0 THEN ct10.Descr ELSE a.Misc10 END as Misc10Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct11.descr,''))))>0 THEN ct11.Descr ELSE a.Misc11 END as Misc11Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct12.descr,''))))>0 THEN ct12.Descr ELSE a.Misc12 END as Misc12Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct13.descr,''))))>0 THEN ct13.Descr ELSE a.Misc13 END as Misc13Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct14.descr,''))))>0 THEN ct14.Descr ELSE a.Misc14 END as Misc14Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct15.descr,''))))>0 THEN ct15.Descr ELSE a.Misc15 END as Misc15Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct16.descr,''))))>0 THEN ct16.Descr ELSE a.Misc16 END as Misc16Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct17.descr,''))))>0 THEN ct17.Descr ELSE a.Misc17 END as Misc17Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct18.descr,''))))>0 THEN ct18.Descr ELSE a.Misc18 END as Misc18Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct19.descr,''))))>0 THEN ct19.Descr ELSE a.Misc19 END as Misc19Descr," & _
                  "CASE WHEN len(rtrim(ltrim(isnull(ct20.descr,''))))>0 THEN ct20.Descr ELSE a.Misc20 END as Misc20Descr," & _
                  "d.employeeid,d.hiredate,d.employeetype,d.HourlySalary,d.homeorg,d.payrate,d.inunion,d.employeeclass,d.GeneralLaborCat,d.flsaexempt,d.LaborLocation,d.locator,d.DefaultOTState,d.paytype,d.workercomp,d.TimesheetCycle,d.leavecycle,d.homeref1,d.homeref2,d.TSAccount,d.TSOrg,d.TSProject,d.TSRef1,d.TSRef2,d.Company,d.AdjustedHireDate,d.SupervisorName,d.EligAutoPay,d.PRServEmpID,d.jobtitle,d.laborgroup,d.reason,d.secorgid,d.YearlyWorkHours,d.visatype,d.plc,d.seasonal,d.CorpOfficer,d.managername,d.HPhoneExt,d.TSDefGLC,d.TSDefLabLoc,d.hirereq " & _
                  "from applicant a left outer join deltekCostpoint d on a.applnum=d.applnum " & _
                  "left outer join codetables ct on a.status=ct.code and ct.wtable='ST' " & _
                  "left outer join codetables ct22 on a.referralsource=ct22.code and ct22.wtable='RF' " & _
                  "left outer join codetables ct23 on a.ethnic=ct23.code and ct23.wtable='ET' " & _
                  "left outer join codetables ct24 on a.positiondesired=ct24.code and ct24.wtable='PD' " & _
                  "left outer join codetables ct1 on a.misc1=ct1.code and ct1.wtable='A1' " & _
                  "left outer join codetables ct2 on a.misc2=ct2.code and ct2.wtable='A2' " & _
                  "left outer join codetables ct3 on a.misc3=ct3.code and ct3.wtable='A3' " & _
                  "left outer join codetables ct4 on a.misc4=ct4.code and ct4.wtable='A4' " & _
                  "left outer join codetables ct5 on a.misc5=ct5.code and ct5.wtable='A5' " & _
                  "left outer join codetables ct6 on a.misc6=ct6.code and ct6.wtable='A6' " & _
                  "left outer join codetables ct7 on a.misc7=ct7.code and ct7.wtable='A7' " & _
                  "left outer join codetables ct8 on a.misc8=ct8.code and ct8.wtable='A8' " & _
                  "left outer join codetables ct9 on a.misc9=ct9.code and ct9.wtable='A9' " & _
                  "left outer join codetables ct10 on a.misc10=ct10.code and ct10.wtable='A10' " & _
                  "left outer join codetables ct11 on a.misc11=ct11.code and ct11.wtable='A11' " & _
                  "left outer join codetables ct12 on a.misc12=ct12.code and ct12.wtable='A12' " & _
                  "left outer join codetables ct13 on a.misc13=ct13.code and ct13.wtable='A13' " & _
                  "left outer join codetables ct14 on a.misc14=ct14.code and ct14.wtable='A14' " & _
                  "left outer join codetables ct15 on a.misc15=ct15.code and ct15.wtable='A15' " & _
                  "left outer join codetables ct16 on a.misc16=ct16.code and ct16.wtable='A16' " & _
                  "left outer join codetables ct17 on a.misc17=ct17.code and ct17.wtable='A17' " & _
                  "left outer join codetables ct18 on a.misc18=ct18.code and ct18.wtable='A18' " & _
                  "left outer join codetables ct19 on a.misc19=ct19.code and ct19.wtable='A19' " & _
                  "left outer join codetables ct20 on a.misc20=ct20.code and ct20.wtable='A20' " & _
                  "where a.applnum=@applnum", con)
            ' The query above uses left outer joins throughout, so an applicant with no
            ' employee-system row or no matching code entries still returns one row, with NULLs in
            ' those columns. Each MiscNDescr prefers the description from code table AN and falls
            ' back to the raw misc value when that description is NULL or blank: misc3 "X7" with
            ' an A3 description "Engineering" gives "Engineering", and with no A3 row gives "X7".
            ' The applicant number passes through FBN before binding.
            cmdX.Parameters.AddWithValue("@applnum", FBN(Applnum))
            ' HasRows guards the single Read, so only the first matching row is used and a number
            ' that matches nothing skips every replacement below.
            dr = cmdX.ExecuteReader()
            If dr.HasRows Then
                dr.Read()
                ' dbq collects the applicant number and user id, each URL-encoded; its ToString
                ' text becomes the adata parameter of the resume-file and print links, and it is
                ' built even when CRLink is blank and no link uses it.
                Dim dbq As New TSHAK.Components.SecureQueryString(qKey)
                dbq("applnum") = System.Web.HttpUtility.UrlEncode(FBN(FN(dr, "applnum")))
                dbq("userid") = System.Web.HttpUtility.UrlEncode(TU(UserID))
                ' The CRLF to <BR/> conversion runs before any value is inserted, so only line
                ' breaks typed into the template are converted; line breaks inside inserted values
                ' stay as they are, apart from resume and cover-letter text, which convert their
                ' own.
                If ReplaceCRWithBR = True Then
                    CRString = Replace(CRString, vbCrLf, "<BR/>")
                End If
                ' Each Replace swaps every occurrence of its placeholder, braces included, and the
                ' braces keep one name from matching inside another: "{Country}" is not a
                ' substring of "{HomeCountry}", so both can be filled independently.
                CRString = Replace(CRString, "{Applnum}", FN(dr, "applnum"))
                CRString = Replace(CRString, "{LastName}", FN(dr, "lastname"))
                CRString = Replace(CRString, "{FirstName}", FN(dr, "firstname"))
                CRString = Replace(CRString, "{MiddleName}", FN(dr, "middlename"))
                CRString = Replace(CRString, "{NickName}", FN(dr, "nickname"))
                CRString = Replace(CRString, "{MaidenName}", FN(dr, "maidenname"))
                ' Composite fields join parts with fixed separators and no trimming: a last name L
                ' with an empty first name gives "L, " for {LastFirst} and " L" for {FirstLast}.
                CRString = Replace(CRString, "{LastFirst}", FN(dr, "lastname") & ", " & FN(dr, "firstname"))
                CRString = Replace(CRString, "{FirstLast}", FN(dr, "firstname") & " " & FN(dr, "lastname"))
                ' {Address} joins both street lines with one space, leaving a trailing space when
                ' the second line is empty.
                CRString = Replace(CRString, "{Address}", FN(dr, "homestreet1") & " " & FN(dr, "homestreet2"))
                CRString = Replace(CRString, "{HomeStreet1}", FN(dr, "homestreet1"))
                CRString = Replace(CRString, "{HomeStreet2}", FN(dr, "homestreet2"))
                ' {CityStZip} always includes its comma and space, so with city, state and zip all
                ' empty it becomes a comma followed by two spaces.
                CRString = Replace(CRString, "{CityStZip}", FN(dr, "homecity") & ", " & FN(dr, "homestate") & " " & FN(dr, "homezip"))
                CRString = Replace(CRString, "{HomeCity}", FN(dr, "homecity"))
                CRString = Replace(CRString, "{HomeState}", FN(dr, "homestate"))
                CRString = Replace(CRString, "{HomeZip}", FN(dr, "homezip"))
                CRString = Replace(CRString, "{Country}", FN(dr, "homecountry"))
                CRString = Replace(CRString, "{HomeCountry}", FN(dr, "homecountry"))
                ' Each phone number has a short and a long alias; both aliases pass the stored
                ' value through FixPhone, which is called once per alias.
                CRString = Replace(CRString, "{HPhone}", FixPhone(FN(dr, "homephone")))
                CRString = Replace(CRString, "{HomePhone}", FixPhone(FN(dr, "homephone")))
                CRString = Replace(CRString, "{WPhone}", FixPhone(FN(dr, "workphone")))
                CRString = Replace(CRString, "{WorkPhone}", FixPhone(FN(dr, "workphone")))
                CRString = Replace(CRString, "{CPhone}", FixPhone(FN(dr, "cellphone")))
                CRString = Replace(CRString, "{CellPhone}", FixPhone(FN(dr, "cellphone")))
                CRString = Replace(CRString, "{Fax}", FixPhone(FN(dr, "fax")))
                ' The extension is inserted as stored, without going through FixPhone.
                CRString = Replace(CRString, "{WorkExt}", FN(dr, "workext"))
                ' {WEmail} always uses the work address, which appears both as the mailto target,
                ' after "mailto: " with its space, and as the link text.
                CRString = Replace(CRString, "{WEmail}", "<A href=""mailto: " & FN(dr, "workemail") & """>" & FN(dr, "workemail") & "</A>")
                ' {Email} follows primaryemail: when TU of it equals "W" the work address is used,
                ' and any other value, blank included, falls back to the email column.
                If TU(FN(dr, "primaryemail")) = "W" Then
                    CRString = Replace(CRString, "{Email}", "<A href=""mailto: " & FN(dr, "workemail") & """>" & FN(dr, "workemail") & "</A>")
                Else
                    CRString = Replace(CRString, "{Email}", "<A href=""mailto: " & FN(dr, "email") & """>" & FN(dr, "email") & "</A>")
                End If



                ' A non-blank profile URL becomes a link whose href is HTML-attribute-encoded and
                ' whose text is fixed; a blank or whitespace-only value removes the placeholder
                ' instead of leaving an empty link.
                If Len(Trim(FN(dr, "linkedinurl"))) > 0 Then CRString = Replace(CRString, "{LinkedInURL}", "<A href=""" & System.Web.HttpUtility.HtmlAttributeEncode(FN(dr, "linkedinurl")) & """>LinkedIn Profile</A>") Else CRString = Replace(CRString, "{LinkedInURL}", "")
                ' Dates and amounts are inserted as FN gives them, with no date or number
                ' formatting here, unlike the offer start date in ReplaceOfferFields.
                CRString = Replace(CRString, "{AppDate}", FN(dr, "applicationdate"))
                CRString = Replace(CRString, "{ApplicationDate}", FN(dr, "applicationdate"))
                CRString = Replace(CRString, "{DesiredSalary}", FN(dr, "DesiredSalary"))
                ' {PositionDesired} takes the PD code-table description, not the stored code, so
                ' an unmatched code gives FN's result for a NULL column.
                CRString = Replace(CRString, "{PositionDesired}", FN(dr, "PositionDesiredDescr"))
                ' Three aliases share the status description from the ST code table; {StatusDate}
                ' below takes the date column directly.
                CRString = Replace(CRString, "{AppStatus}", FN(dr, "statusdescr"))
                CRString = Replace(CRString, "{OverallStatus}", FN(dr, "statusdescr"))
                CRString = Replace(CRString, "{Status}", FN(dr, "statusdescr"))
                CRString = Replace(CRString, "{StatusDate}", FN(dr, "statusdate"))
                ' The SSN is inserted only after FixSSN; {PIN} and {SSLogin} below are inserted as
                ' stored.
                CRString = Replace(CRString, "{SSN}", FixSSN(FN(dr, "ssn")))

                CRString = Replace(CRString, "{PIN}", FN(dr, "PIN"))
                CRString = Replace(CRString, "{SSLogin}", FN(dr, "sslogin"))
                ' Both referral aliases take the RF code-table description, while {SourceDetails}
                ' and {RefCat} take raw columns.
                CRString = Replace(CRString, "{RefSource}", FN(dr, "referraldescr"))
                CRString = Replace(CRString, "{ReferralSource}", FN(dr, "referraldescr"))
                CRString = Replace(CRString, "{SourceDetails}", FN(dr, "empref"))
                CRString = Replace(CRString, "{RefCat}", FN(dr, "refcat"))
                ' HtmlEncode runs before the newline swap, so the <BR> tags added afterward
                ' survive while any markup typed into the resume shows as text; trimming first
                ' drops leading and trailing blank lines.
                CRString = Replace(CRString, "{Resume}", Replace(System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "resume"))), vbNewLine, "<BR>"))
                CRString = Replace(CRString, "{CoverLetter}", Replace(System.Web.HttpUtility.HtmlEncode(Trim(FN(dr, "coverletter"))), vbNewLine, "<BR>"))
                CRString = Replace(CRString, "{Gender}", FN(dr, "gender"))
                ' {Ethnic} takes the ET code-table description; gender and marital status are
                ' inserted as stored codes.
                CRString = Replace(CRString, "{Ethnic}", FN(dr, "ethnicdescr"))
                CRString = Replace(CRString, "{MaritalStatus}", FN(dr, "maritalstatus"))
                CRString = Replace(CRString, "{BirthDate}", FN(dr, "birthdate"))
                ' The disability and veteran flags each pass through TransYN rather than being
                ' inserted raw.
                CRString = Replace(CRString, "{Disabled}", TransYN(FN(dr, "handicap")))
                CRString = Replace(CRString, "{VietnamVet}", TransYN(FN(dr, "vietnamvet")))
                CRString = Replace(CRString, "{MedalVet}", TransYN(FN(dr, "medalvet")))
                CRString = Replace(CRString, "{DisVet}", TransYN(FN(dr, "disvet")))
                CRString = Replace(CRString, "{ProtectedVeteran}", TransYN(FN(dr, "ProtectedVeteran")))
                CRString = Replace(CRString, "{SpecialDisVet}", TransYN(FN(dr, "SpecialDisVet")))
                CRString = Replace(CRString, "{VetSep}", TransYN(FN(dr, "vetsep")))
                CRString = Replace(CRString, "{OtherVet}", TransYN(FN(dr, "othervet")))
                ' For N from 1 to 20, both {AMiscN} and {MiscN} take MiscNDescr, and the closing
                ' brace keeps {Misc1} from matching inside {Misc10}. ReplaceReqFields fills
                ' {MiscN} too, from RMiscNDescr, so whichever of the two runs first on a text
                ' decides what {MiscN} shows.
                For IX = 1 To 20
                    CRString = Replace(CRString, "{AMisc" & IX.ToString & "}", FN(dr, "Misc" & IX.ToString & "Descr"))
                    CRString = Replace(CRString, "{Misc" & IX.ToString & "}", FN(dr, "Misc" & IX.ToString & "Descr"))
                Next

                ' Links are produced only when CRLink is non-blank. CRLink is prepended as given,
                ' directly before the page name, so it needs its own trailing separator. With a
                ' blank CRLink the three link placeholders are removed.
                If Len(Trim(CRLink)) > 0 Then
                    ' The resume-file link appears only when resumefiletype is non-empty; its
                    ' dbase value is FindDBase(ConString) encrypted with sKey and URL-encoded, and
                    ' its adata is dbq's text URL-encoded.
                    If Len(TU(FN(dr, "resumefiletype"))) > 0 Then
                        CRString = Replace(CRString, "{ResumeFile}", "<a href=""" & CRLink & "AppResumeFileRemote.aspx?dbase=" & System.Web.HttpUtility.UrlEncode(AllCRFunctions.EncryptString(FindDBase(ConString), sKey)) & "&adata=" & System.Web.HttpUtility.UrlEncode(dbq.ToString) & """>Click here to view this applicant's formatted resume</A>")
                    Else
                        CRString = Replace(CRString, "{ResumeFile}", "")
                    End If
                    ' PrintApp of exactly "N", including the blank-UserID default, removes
                    ' {Application}; any other value shows a print link that opens in a new
                    ' window.
                    If PrintApp = "N" Then
                        CRString = Replace(CRString, "{Application}", "")
                    Else
                        CRString = Replace(CRString, "{Application}", "<a href=""" & CRLink & "AppPrint.aspx?dbase=" & System.Web.HttpUtility.UrlEncode(AllCRFunctions.EncryptString(FindDBase(ConString), sKey)) & "&adata=" & System.Web.HttpUtility.UrlEncode(dbq.ToString) & """ target=""_blank"">Print Application</A>")
                    End If
                    ' {ScoreReport} does not use dbq: it passes the applicant number as plain text
                    ' next to the encrypted dbase, with the two parameters separated by &amp;
                    ' inside the href.
                    CRString = Replace(CRString, "{ScoreReport}", "<a href=""" & CRLink & "ScoreReport.aspx?dbase=" & System.Web.HttpUtility.UrlEncode(AllCRFunctions.EncryptString(FindDBase(ConString), sKey)) & "&amp;applnum=" & FBN(FN(dr, "applnum")) & """ target=""_blank"">Print Score Report</A>")

                Else
                    CRString = Replace(CRString, "{ResumeFile}", "")
                    CRString = Replace(CRString, "{Application}", "")
                    CRString = Replace(CRString, "{ScoreReport}", "")

                End If
                ' These employee-system fields come from the left-joined table, so for an
                ' applicant without such a row each placeholder receives FN's result for a NULL
                ' column.
                CRString = Replace(CRString, "{CPEmpID}", FN(dr, "employeeid"))
                CRString = Replace(CRString, "{CPHireDate}", FN(dr, "hiredate"))
                CRString = Replace(CRString, "{CPEmpType}", FN(dr, "employeetype"))
                CRString = Replace(CRString, "{CPHS}", FN(dr, "HourlySalary"))
                CRString = Replace(CRString, "{CPHomeOrg}", FN(dr, "homeorg"))
                CRString = Replace(CRString, "{CPPayRate}", FN(dr, "payrate"))
                CRString = Replace(CRString, "{CPUnion}", FN(dr, "inunion"))
                CRString = Replace(CRString, "{CPEmpClass}", FN(dr, "EmployeeClass"))
                CRString = Replace(CRString, "{CPGLC}", FN(dr, "GeneralLaborCat"))

                CRString = Replace(CRString, "{CPFLSAExempt}", FN(dr, "FLSAExempt"))
                CRString = Replace(CRString, "{CPLabLoc}", FN(dr, "laborlocation"))
                CRString = Replace(CRString, "{CPLocator}", FN(dr, "Locator"))
                CRString = Replace(CRString, "{CPDefOTState}", FN(dr, "DefaultOTState"))
                CRString = Replace(CRString, "{CPPayType}", FN(dr, "paytype"))
                CRString = Replace(CRString, "{CPWorkComp}", FN(dr, "WorkerComp"))
                CRString = Replace(CRString, "{CPTSCycle}", FN(dr, "TimesheetCycle"))
                CRString = Replace(CRString, "{CPLeaveCycle}", FN(dr, "leavecycle"))
                CRString = Replace(CRString, "{CPHomeRef1}", FN(dr, "HomeRef1"))
                CRString = Replace(CRString, "{CPHomeRef2}", FN(dr, "HomeRef2"))
                CRString = Replace(CRString, "{CPTSAccount}", FN(dr, "TSAccount"))
                CRString = Replace(CRString, "{CPTSOrg}", FN(dr, "tsorg"))
                CRString = Replace(CRString, "{CPTSProject}", FN(dr, "tsproject"))
                CRString = Replace(CRString, "{CPTSRef1}", FN(dr, "tsref1"))
                CRString = Replace(CRString, "{CPTSRef2}", FN(dr, "tsref2"))
                CRString = Replace(CRString, "{CPCompany}", FN(dr, "company"))
                ' The adjusted hire date and the supervisor and manager names are inserted as
                ' stored, with no lookup against the login table.
                CRString = Replace(CRString, "{CPAdjHireDate}", FN(dr, "AdjustedHireDate"))
                CRString = Replace(CRString, "{CPSupervisor}", FN(dr, "SupervisorName"))
                CRString = Replace(CRString, "{CPEligAutoPay}", FN(dr, "EligAutoPay"))
                CRString = Replace(CRString, "{CPPRServEmpID}", FN(dr, "PRServEmpID"))
                CRString = Replace(CRString, "{CPJobTitle}", FN(dr, "jobtitle"))
                CRString = Replace(CRString, "{CPLaborGroup}", FN(dr, "LaborGroup"))
                CRString = Replace(CRString, "{CPReason}", FN(dr, "reason"))
                CRString = Replace(CRString, "{CPSecOrgID}", FN(dr, "SecOrgID"))
                CRString = Replace(CRString, "{CPYearlyWorkHours}", FN(dr, "YearlyWorkHours"))
                CRString = Replace(CRString, "{CPVisaType}", FN(dr, "visatype"))
                CRString = Replace(CRString, "{CPPLC}", FN(dr, "plc"))
                CRString = Replace(CRString, "{CPSeasonal}", FN(dr, "Seasonal"))
                CRString = Replace(CRString, "{CPCorpOfficer}", FN(dr, "CorpOfficer"))
                CRString = Replace(CRString, "{CPManager}", FN(dr, "managername"))

            End If
            ' dr is closed here only on the success path; after an exception the reader is still
            ' open and is closed along with con below.
            dr.Close()
        Catch ex As Exception
            ' Errors are logged under "SYSTEM" on con and not rethrown, so the caller gets back
            ' the text with whatever replacements were made before the failure and no signal that
            ' one occurred.
            Call WriteLogCon(FixEx(ex), "SYSTEM", con)
        End Try
        'Addded 1/5/17 to fix merge error
        con.Close()
        ' con has been closed before this point, on both the success path and the caught-error
        ' path.
        Return CRString
    End Function
    ''' <summary>
    ''' Convenience overload: opens a connection from pConString around a call to the full overload,
    ''' which itself runs every query on a separate connection it opens from the same string.
    ''' </summary>
    Public Shared Function ReplaceReqFields(ByVal InitText As String, ByVal Req As String, ByVal CRLink As String, ByVal UserID As String, ByVal pConString As String) As String
        Dim rString As String = ""
        Dim conX As New SqlConnection(pConString)
        conX.Open()
        rString = ReplaceReqFields(InitText, Req, CRLink, UserID, pConString, conX)
        conX.Close()
        Return rString
    End Function
    'ReplaceReqFields adds the merge fields they need the Req Data for
    Public Shared Function ReplaceReqFields(ByVal InitText As String, ByVal Req As String, ByVal CRLink As String, ByVal UserID As String, ByVal ConString As String, ByRef conX As SqlConnection) As String
        Dim CRString As String = InitText
        Dim cmdX As SqlCommand
        Dim dr As SqlDataReader
        Dim PrintPage As String
        Dim NoReq As Boolean
        Dim qKey As Byte()
        'Line added 1/5/17 to fix error when a merge field is not found
        Dim con As New SqlConnection(ConString)
        con.Open()
        Try
            'Figure Print Page
            PrintPage = FindSetupField("reqprintpage", "setupsystem", con, "")
            ' NoReq records whether a row was found so that both outcomes can wait until dr is
            ' closed; the note commands below need the connection free of the open reader.
            NoReq = False
            qKey = AllCRFunctions.FindQKey(con)
            cmdX = New SqlCommand("select r.code,r.descr,r.applytourl, r.postdate,r.dateneeded,r.RealOpenings,r.FromSalary,r.statusdate,r.ToSalary,r.PostInternalUntil,r.PostExternal,r.PostUntil,r.Direct,r.Exempt,r.olevel1,r.olevel2,r.olevel3,r.olevel4,r.olevel5, " &
                                  "cto1.descr as OLevel1Descr,cto2.descr as OLevel2Descr,cto3.descr as OLevel3Descr,cto4.descr as OLevel4Descr, cto5.descr as OLevel5Descr, " &
                                  "r.employeereplacing,r.jobdesc,r.jobdescpublic,r.ksa,r.otherdesc,r.recruiter,r.supervisor,lr.username as RecruiterName,ls.username as SupervisorName, lc.username as CreatedByName, " &
                                  "ct21.descr as WhyOpenDescr, ct22.descr as SalaryGradeDescr, ct23.descr as FTPTDescr, ct24.descr as EEODescr, ct25.descr as FTDescr, ct26.descr as ReqStatusDescr, ct27.descr as ReqTypeDescr, " &
                                 "CASE WHEN len(rtrim(ltrim(isnull(ctr1.descr,''))))>0 THEN ctr1.Descr ELSE r.Misc1 END as RMisc1Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr2.descr,''))))>0 THEN ctr2.Descr ELSE r.Misc2 END as RMisc2Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr3.descr,''))))>0 THEN ctr3.Descr ELSE r.Misc3 END as RMisc3Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr4.descr,''))))>0 THEN ctr4.Descr ELSE r.Misc4 END as RMisc4Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr5.descr,''))))>0 THEN ctr5.Descr ELSE r.Misc5 END as RMisc5Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr6.descr,''))))>0 THEN ctr6.Descr ELSE r.Misc6 END as RMisc6Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr7.descr,''))))>0 THEN ctr7.Descr ELSE r.Misc7 END as RMisc7Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr8.descr,''))))>0 THEN ctr8.Descr ELSE r.Misc8 END as RMisc8Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr9.descr,''))))>0 THEN ctr9.Descr ELSE r.Misc9 END as RMisc9Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr10.descr,''))))>0 THEN ctr10.Descr ELSE r.Misc10 END as RMisc10Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr11.descr,''))))>0 THEN ctr11.Descr ELSE r.Misc11 END as RMisc11Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr12.descr,''))))>0 THEN ctr12.Descr ELSE r.Misc12 END as RMisc12Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr13.descr,''))))>0 THEN ctr13.Descr ELSE r.Misc13 END as RMisc13Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr14.descr,''))))>0 THEN ctr14.Descr ELSE r.Misc14 END as RMisc14Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr15.descr,''))))>0 THEN ctr15.Descr ELSE r.Misc15 END as RMisc15Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr16.descr,''))))>0 THEN ctr16.Descr ELSE r.Misc16 END as RMisc16Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr17.descr,''))))>0 THEN ctr17.Descr ELSE r.Misc17 END as RMisc17Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr18.descr,''))))>0 THEN ctr18.Descr ELSE r.Misc18 END as RMisc18Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr19.descr,''))))>0 THEN ctr19.Descr ELSE r.Misc19 END as RMisc19Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr20.descr,''))))>0 THEN ctr20.Descr ELSE r.Misc20 END as RMisc20Descr " &
                                  "from requisition r left outer join login lr on r.recruiter=lr.userid " &
                                  "left outer join login ls on r.supervisor=ls.userid " &
                                  "left outer join login lc on r.createdby=lc.userid " &
                                  "left outer join codetables ctr1 on r.misc1=ctr1.code and ctr1.wtable='R1' " &
                                  "left outer join codetables ctr2 on r.misc2=ctr2.code and ctr2.wtable='R2' " &
                                  "left outer join codetables ctr3 on r.misc3=ctr3.code and ctr3.wtable='R3' " &
                                  "left outer join codetables ctr4 on r.misc4=ctr4.code and ctr4.wtable='R4' " &
                                  "left outer join codetables ctr5 on r.misc5=ctr5.code and ctr5.wtable='R5' " &
                                  "left outer join codetables ctr6 on r.misc6=ctr6.code and ctr6.wtable='R6' " &
                                  "left outer join codetables ctr7 on r.misc7=ctr7.code and ctr7.wtable='R7' " &
                                  "left outer join codetables ctr8 on r.misc8=ctr8.code and ctr8.wtable='R8' " &
                                  "left outer join codetables ctr9 on r.misc9=ctr9.code and ctr9.wtable='R9' " &
                                  "left outer join codetables ctr10 on r.misc10=ctr10.code and ctr10.wtable='R10' " &
                                  "left outer join codetables ctr11 on r.misc11=ctr11.code and ctr11.wtable='R11' " &
                                  "left outer join codetables ctr12 on r.misc12=ctr12.code and ctr12.wtable='R12' " &
                                  "left outer join codetables ctr13 on r.misc13=ctr13.code and ctr13.wtable='R13' " &
                                  "left outer join codetables ctr14 on r.misc14=ctr14.code and ctr14.wtable='R14' " &
                                  "left outer join codetables ctr15 on r.misc15=ctr15.code and ctr15.wtable='R15' " &
                                  "left outer join codetables ctr16 on r.misc16=ctr16.code and ctr16.wtable='R16' " &
                                  "left outer join codetables ctr17 on r.misc17=ctr17.code and ctr17.wtable='R17' " &
                                  "left outer join codetables ctr18 on r.misc18=ctr18.code and ctr18.wtable='R18' " &
                                  "left outer join codetables ctr19 on r.misc19=ctr19.code and ctr19.wtable='R19' " &
                                  "left outer join codetables ctr20 on r.misc20=ctr20.code and ctr20.wtable='R20' " &
                                  "left outer join codetables ct21 on r.whyopen=ct21.code and ct21.wtable='WO' " &
                                  "left outer join codetables ct22 on r.salarygrade=ct22.code and ct22.wtable='SG' " &
                                  "left outer join codetables ct23 on r.ftpt=ct23.code and ct23.wtable='FTPT' " &
                                  "left outer join codetables ct24 on r.eeo=ct24.code and ct24.wtable='EE' " &
                                  "left outer join codetables ct25 on r.functionaltitle=ct25.code and ct25.wtable='RFT' " &
                                  "left outer join codetables ct26 on r.status=ct26.code and ct26.wtable='RS' " &
                                  "left outer join codetables ct27 on r.jobtype=ct27.code and ct27.wtable='RT' " &
                                  "left outer join codetables cto1 on r.olevel1=cto1.code and cto1.wtable='O1' " &
                                  "left outer join codetables cto2 on r.olevel2=cto2.code and cto2.wtable='O2' " &
                                  "left outer join codetables cto3 on r.olevel3=cto3.code and cto3.wtable='O3' " &
                                  "left outer join codetables cto4 on r.olevel4=cto4.code and cto4.wtable='O4' " &
                                  "left outer join codetables cto5 on r.olevel5=cto5.code and cto5.wtable='O5' " &
                                  "where rtrim(upper(r.code))=@reqcode", con)
            ' SQL right-trims and upper-cases the stored code before comparing it with TU(Req);
            ' leading spaces in the stored code are not removed by this.
            cmdX.Parameters.AddWithValue("@reqcode", TU(Req))
            dr = cmdX.ExecuteReader()
            ' Only the first matching row is read.
            If dr.HasRows Then
                dr.Read()
                ' Several placeholders are aliases for one column: {Req}, {ReqCode} and
                ' {PositionCode} all take the code, and {ReqDescr} and {Position} both take the
                ' description.
                CRString = Replace(CRString, "{Req}", FN(dr, "code"))
                CRString = Replace(CRString, "{ReqCode}", FN(dr, "code"))
                CRString = Replace(CRString, "{PositionCode}", FN(dr, "code"))
                CRString = Replace(CRString, "{ReqDescr}", FN(dr, "descr"))
                CRString = Replace(CRString, "{Position}", FN(dr, "descr"))
                ' Supervisor and recruiter names come from the login join and are NULL when the
                ' stored user id has no login row; the ID placeholders take the raw ids instead.
                CRString = Replace(CRString, "{ReqSup}", FN(dr, "supervisorname"))
                CRString = Replace(CRString, "{Supervisor}", FN(dr, "supervisorname"))
                CRString = Replace(CRString, "{SupervisorID}", FN(dr, "supervisor"))
                CRString = Replace(CRString, "{ReqRec}", FN(dr, "recruitername"))
                CRString = Replace(CRString, "{Recruiter}", FN(dr, "recruitername"))
                CRString = Replace(CRString, "{RecruiterID}", FN(dr, "recruiter"))
                ' Org-level placeholders take the descriptions from code tables O1 to O5, and the
                ' {OfferReqOrgN} aliases repeat the same five values.
                CRString = Replace(CRString, "{ReqOrg1}", FN(dr, "olevel1descr"))
                CRString = Replace(CRString, "{ReqOrg2}", FN(dr, "olevel2descr"))
                CRString = Replace(CRString, "{ReqOrg3}", FN(dr, "olevel3descr"))
                CRString = Replace(CRString, "{ReqOrg4}", FN(dr, "olevel4descr"))
                CRString = Replace(CRString, "{ReqOrg5}", FN(dr, "olevel5descr"))
                CRString = Replace(CRString, "{OfferReqOrg1}", FN(dr, "olevel1descr"))
                CRString = Replace(CRString, "{OfferReqOrg2}", FN(dr, "olevel2descr"))
                CRString = Replace(CRString, "{OfferReqOrg3}", FN(dr, "olevel3descr"))
                CRString = Replace(CRString, "{OfferReqOrg4}", FN(dr, "olevel4descr"))
                CRString = Replace(CRString, "{OfferReqOrg5}", FN(dr, "olevel5descr"))
                CRString = Replace(CRString, "{ReqStatus}", FN(dr, "ReqStatusDescr"))
                CRString = Replace(CRString, "{ReqStatusDate}", FN(dr, "StatusDate"))
                ' The date placeholders take their columns as FN gives them; note that
                ' {DatePostedInternally} reads PostInternalUntil and {RemoveDate} reads PostUntil.
                CRString = Replace(CRString, "{ReqOpenDate}", FN(dr, "PostDate"))
                CRString = Replace(CRString, "{DateNeeded}", FN(dr, "DateNeeded"))
                CRString = Replace(CRString, "{DatePostedInternally}", FN(dr, "PostInternalUntil"))
                CRString = Replace(CRString, "{DatePostedExternally}", FN(dr, "PostExternal"))
                CRString = Replace(CRString, "{RemoveDate}", FN(dr, "PostUntil"))
                CRString = Replace(CRString, "{Openings}", FN(dr, "realopenings"))
                CRString = Replace(CRString, "{ReqType}", FN(dr, "ReqTypeDescr"))
                CRString = Replace(CRString, "{WhyOpen}", FN(dr, "WhyOpenDescr"))
                CRString = Replace(CRString, "{EmployeeReplacing}", FN(dr, "employeereplacing"))
                CRString = Replace(CRString, "{EmpRep}", FN(dr, "employeereplacing"))
                CRString = Replace(CRString, "{SalGrade}", FN(dr, "SalaryGradeDescr"))
                CRString = Replace(CRString, "{ReqSG}", FN(dr, "SalaryGradeDescr"))
                ' Direct and exempt flags pass through TransYN, and each has a Req-prefixed and a
                ' plain alias.
                CRString = Replace(CRString, "{ReqDirect}", TransYN(FN(dr, "direct")))
                CRString = Replace(CRString, "{Direct}", TransYN(FN(dr, "direct")))
                CRString = Replace(CRString, "{ReqExempt}", TransYN(FN(dr, "exempt")))
                CRString = Replace(CRString, "{Exempt}", TransYN(FN(dr, "exempt")))
                CRString = Replace(CRString, "{ReqFromSal}", FN(dr, "FromSalary"))
                CRString = Replace(CRString, "{FromSal}", FN(dr, "FromSalary"))
                CRString = Replace(CRString, "{ReqToSal}", FN(dr, "ToSalary"))
                CRString = Replace(CRString, "{ToSal}", FN(dr, "ToSalary"))
                CRString = Replace(CRString, "{ReqEEO}", FN(dr, "EEODescr"))
                CRString = Replace(CRString, "{ReqFTPT}", FN(dr, "FTPTDescr"))
                CRString = Replace(CRString, "{FTPT}", FN(dr, "FTPTDescr"))
                CRString = Replace(CRString, "{ReqFT}", FN(dr, "FTDescr"))
                CRString = Replace(CRString, "{ReqFuncTitle}", FN(dr, "FTDescr"))
                CRString = Replace(CRString, "{CreatedBy}", FN(dr, "CreatedByName"))
                ' The public and self-service job links are built by plain concatenation of
                ' applytourl, a fixed slash-led page path and the stored code, so applytourl is
                ' followed directly by a slash and the code goes in unencoded.
                CRString = Replace(CRString, "{PublicJobPage}", FN(dr, "applytourl") & "/careers.aspx?req=" & FN(dr, "code"))
                CRString = Replace(CRString, "{SSJobPage}", FN(dr, "applytourl") & "/appselfservice.aspx?req=" & FN(dr, "code"))

                ' {OfferReq} here gets the requisition code. ReplaceOfferFields fills the same
                ' placeholder from the offer letter, so in ReplaceOfferFieldsAndReq, where the
                ' offer step runs first, this line finds nothing left to replace.
                CRString = Replace(CRString, "{OfferReq}", FN(dr, "code"))
                CRString = Replace(CRString, "{OfferReqDescr}", FN(dr, "descr"))
                CRString = Replace(CRString, "{OfferReqRec}", FN(dr, "recruitername"))
                CRString = Replace(CRString, "{OfferReqSup}", FN(dr, "supervisorname"))
                CRString = Replace(CRString, "{OfferReqSG}", FN(dr, "salarygradedescr"))
                CRString = Replace(CRString, "{OfferReqFuncTitle}", FN(dr, "FTDescr"))
                CRString = Replace(CRString, "{OfferReqFTPT}", FN(dr, "FTPTDescr"))
                CRString = Replace(CRString, "{OfferReqExempt}", TransYN(FN(dr, "exempt")))

                ' RMiscNDescr comes from code tables R1 to R20 with the raw misc value as
                ' fallback; both {RMiscN} and {MiscN} take it, and {MiscN} here competes with
                ' ReplaceAppFields for the same placeholder.
                For IX = 1 To 20
                    CRString = Replace(CRString, "{RMisc" & IX.ToString & "}", FN(dr, "RMisc" & IX.ToString & "Descr"))
                    CRString = Replace(CRString, "{Misc" & IX.ToString & "}", FN(dr, "RMisc" & IX.ToString & "Descr"))
                Next

                ' The long-text fields only have CRLF turned into <BR/>, with no HTML encoding,
                ' unlike the applicant resume, so markup stored in them is inserted as markup.
                CRString = Replace(CRString, "{ReqJD}", Replace(FN(dr, "jobdesc"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqKSA}", Replace(FN(dr, "ksa"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqJDPublic}", Replace(FN(dr, "jobdescpublic"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqPublicJD}", Replace(FN(dr, "jobdescpublic"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqJDP}", Replace(FN(dr, "jobdescpublic"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqPJD}", Replace(FN(dr, "jobdescpublic"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqOtherJD}", Replace(FN(dr, "otherdesc"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqOther}", Replace(FN(dr, "otherdesc"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{PositionJD}", Replace(FN(dr, "jobdesc"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{PositionJDP}", Replace(FN(dr, "jobdescpublic"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{PositionKSA}", Replace(FN(dr, "ksa"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{PositionOther}", Replace(FN(dr, "otherdesc"), vbCrLf, "<BR/>"))
                ' dbq carries the code and the user id, each through TU and URL encoding, and its
                ' text becomes the adata parameter of the print link.
                Dim dbq As New TSHAK.Components.SecureQueryString(qKey)
                dbq("req") = System.Web.HttpUtility.UrlEncode(TU(FN(dr, "code")))
                dbq("userid") = System.Web.HttpUtility.UrlEncode(TU(UserID))
                ' With CRLink non-blank, {PrintReq} links to the configured print page, or
                ' ReqPrint.aspx when that setting is blank; here adata comes before dbase, the
                ' reverse of the applicant links. With a blank CRLink the placeholder is removed.
                If Len(Trim(CRLink)) > 0 Then
                    If Len(Trim(PrintPage)) > 0 Then
                        CRString = Replace(CRString, "{PrintReq}", "<a href=""" & CRLink & PrintPage & "?adata=" & System.Web.HttpUtility.UrlEncode(dbq.ToString) & "&dbase=" & System.Web.HttpUtility.UrlEncode(AllCRFunctions.EncryptString(FindDBase(ConString), sKey)) & """ target=""_blank"">Print Requisition</A>")
                    Else
                        CRString = Replace(CRString, "{PrintReq}", "<a href=""" & CRLink & "ReqPrint.aspx?adata=" & System.Web.HttpUtility.UrlEncode(dbq.ToString) & "&dbase=" & System.Web.HttpUtility.UrlEncode(AllCRFunctions.EncryptString(FindDBase(ConString), sKey)) & """ target=""_blank"">Print Requisition</A>")
                    End If
                Else
                    CRString = Replace(CRString, "{PrintReq}", "")
                End If

            Else
                NoReq = True
            End If
            dr.Close()
            ' When no requisition matched, the requisition placeholders are blanked and the note
            ' step is skipped, so any {ReqNote:...} placeholders stay in the text.
            If NoReq = True Then
                CRString = BlankOutReqFields(CRString)
            Else
                Dim dtNotes As New DataTable
                ' Note types are the N2 code-table rows, ordered by description, and each one
                ' drives a lookup of the newest note of that type for this requisition.
                Dim cmdNotes As New SqlCommand("select code,descr from codetables where wtable='N2' order by descr", con)
                Dim daNotes As New SqlDataAdapter
                daNotes.SelectCommand = cmdNotes
                daNotes.Fill(dtNotes)
                ' With no N2 rows the loop never runs and any {ReqNote:...} placeholders stay
                ' unreplaced.
                If dtNotes.Rows.Count > 0 Then
                    For Each rowNote As DataRow In dtNotes.Rows
                        ' A new command per note type returns only the highest-seq note (top 1,
                        ' order by seq desc). The type code is bound as FN gives it, but the
                        ' placeholder uses its trimmed form: type code "HR " fills {ReqNote:HR}.
                        Dim cmdNote As New SqlCommand("select top 1 Note from reqnote where rtrim(upper(code))=@reqcode and rtrim(upper(NoteType))=@notetype order by seq desc", con)
                        cmdNote.Parameters.AddWithValue("@reqcode", TU(Req))
                        cmdNote.Parameters.AddWithValue("@notetype", FN(rowNote, "code"))
                        Dim drNote As SqlDataReader = cmdNote.ExecuteReader
                        ' A found note has its CRLF turned into <BR/>; a type with no note for
                        ' this requisition has its placeholder removed.
                        If drNote.HasRows Then
                            drNote.Read()
                            CRString = Replace(CRString, "{ReqNote:" & Trim(FN(rowNote, "code")) & "}", FN(drNote, "note").Replace(vbCrLf, "<BR/>"))
                        Else
                            CRString = Replace(CRString, "{ReqNote:" & Trim(FN(rowNote, "code")) & "}", "")
                        End If
                        ' Each note reader is closed before the next pass, so the next
                        ' ExecuteReader on the same connection does not meet an open reader.
                        drNote.Close()
                    Next
                End If
                dtNotes = Nothing
            End If
        Catch ex As Exception
            ' Logged and not rethrown, as in the applicant overload; a failure partway through the
            ' notes loop leaves the later note placeholders unreplaced.
            Call WriteLogCon(FixEx(ex), "SYSTEM", con)
        End Try
        'Addded 1/5/17 to fix merge error
        con.Close()
        Return CRString
    End Function
    'Added 4/11/17
    Public Shared Function ReplaceAppReqFields(ByVal InitText As String, ByVal pApplnum As String, ByVal pReq As String, ByRef con As SqlConnection) As String
        Dim myDateStr As String = ""
        If pApplnum = "" Or pReq = "" Then Return InitText
        Dim ReturnString As String = InitText
        Try
            Dim cmdX As SqlCommand = New SqlCommand()
            With cmdX
                .Connection = con
                .CommandType = CommandType.Text
                ' reqcode is bound through TU and applnum as given, and this SQL applies no
                ' trimming or case folding to either column, unlike the requisition lookups.
                .CommandText = "select assigndate from appreq where reqcode=@reqcode and applnum=@applnum"
                .Parameters.AddWithValue("@applnum", pApplnum)
                .Parameters.AddWithValue("@reqcode", TU(pReq))
            End With
            Dim dr As SqlDataReader = cmdX.ExecuteReader
            ' If several appreq rows match, only the first returned is used; with no order by,
            ' which row comes first is not fixed.
            If dr.HasRows() Then
                dr.Read()
                myDateStr = FN(dr, "assigndate")
            End If
            dr.Close()
            ' Replace runs on InitText rather than ReturnString; both hold the same text at this
            ' point.
            ReturnString = Replace(InitText, "{AssignDate}", myDateStr)
        Catch ex As Exception
            ' After an error the original text is returned, since ReturnString is reassigned only
            ' once the query succeeds.
            Call WriteLogCon(FixEx(ex), "SYSTEM", con)
        End Try
        Return ReturnString
    End Function
    ''' <summary>
    ''' Performs the same requisition fills as ReplaceReqFields, but on the caller's connection,
    ''' which must be open and which it leaves open, with no second connection. It does not touch
    ''' {OfferReq}, {OfferReqDescr}, {OfferReqRec} or {OfferReqSup}, so those stay for
    ''' ReplaceOfferFields or BlankOutReqFields; the SG, FuncTitle, FTPT and Exempt offer aliases
    ''' are still filled.
    ''' </summary>
    Public Shared Function ReplaceReqFieldsOnly(ByVal InitText As String, ByVal Req As String, ByVal CRLink As String, ByVal UserID As String, ByVal ConString As String, ByRef con As SqlConnection) As String
        Dim CRString As String = InitText
        Dim cmdX As SqlCommand
        Dim dr As SqlDataReader
        Dim PrintPage As String
        Dim NoReq As Boolean
        Dim qKey As Byte()
        Try
            'Figure Print Page
            PrintPage = FindSetupField("reqprintpage", "setupsystem", con, "")
            NoReq = False
            qKey = AllCRFunctions.FindQKey(con)
            cmdX = New SqlCommand("select r.code,r.descr,r.applytourl, r.postdate,r.dateneeded,r.RealOpenings,r.FromSalary,r.statusdate,r.ToSalary,r.PostInternalUntil,r.PostExternal,r.PostUntil,r.Direct,r.Exempt,r.olevel1,r.olevel2,r.olevel3,r.olevel4,r.olevel5, " &
                                  "cto1.descr as OLevel1Descr,cto2.descr as OLevel2Descr,cto3.descr as OLevel3Descr,cto4.descr as OLevel4Descr, cto5.descr as OLevel5Descr, " &
                                  "r.employeereplacing,r.jobdesc,r.jobdescpublic,r.ksa,r.otherdesc,r.recruiter,r.supervisor,lr.username as RecruiterName,ls.username as SupervisorName, lc.username as CreatedByName, " &
                                  "ct21.descr as WhyOpenDescr, ct22.descr as SalaryGradeDescr, ct23.descr as FTPTDescr, ct24.descr as EEODescr, ct25.descr as FTDescr, ct26.descr as ReqStatusDescr, ct27.descr as ReqTypeDescr, " &
                                 "CASE WHEN len(rtrim(ltrim(isnull(ctr1.descr,''))))>0 THEN ctr1.Descr ELSE r.Misc1 END as RMisc1Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr2.descr,''))))>0 THEN ctr2.Descr ELSE r.Misc2 END as RMisc2Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr3.descr,''))))>0 THEN ctr3.Descr ELSE r.Misc3 END as RMisc3Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr4.descr,''))))>0 THEN ctr4.Descr ELSE r.Misc4 END as RMisc4Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr5.descr,''))))>0 THEN ctr5.Descr ELSE r.Misc5 END as RMisc5Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr6.descr,''))))>0 THEN ctr6.Descr ELSE r.Misc6 END as RMisc6Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr7.descr,''))))>0 THEN ctr7.Descr ELSE r.Misc7 END as RMisc7Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr8.descr,''))))>0 THEN ctr8.Descr ELSE r.Misc8 END as RMisc8Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr9.descr,''))))>0 THEN ctr9.Descr ELSE r.Misc9 END as RMisc9Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr10.descr,''))))>0 THEN ctr10.Descr ELSE r.Misc10 END as RMisc10Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr11.descr,''))))>0 THEN ctr11.Descr ELSE r.Misc11 END as RMisc11Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr12.descr,''))))>0 THEN ctr12.Descr ELSE r.Misc12 END as RMisc12Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr13.descr,''))))>0 THEN ctr13.Descr ELSE r.Misc13 END as RMisc13Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr14.descr,''))))>0 THEN ctr14.Descr ELSE r.Misc14 END as RMisc14Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr15.descr,''))))>0 THEN ctr15.Descr ELSE r.Misc15 END as RMisc15Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr16.descr,''))))>0 THEN ctr16.Descr ELSE r.Misc16 END as RMisc16Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr17.descr,''))))>0 THEN ctr17.Descr ELSE r.Misc17 END as RMisc17Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr18.descr,''))))>0 THEN ctr18.Descr ELSE r.Misc18 END as RMisc18Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr19.descr,''))))>0 THEN ctr19.Descr ELSE r.Misc19 END as RMisc19Descr," &
                                  "CASE WHEN len(rtrim(ltrim(isnull(ctr20.descr,''))))>0 THEN ctr20.Descr ELSE r.Misc20 END as RMisc20Descr " &
                                  "from requisition r left outer join login lr on r.recruiter=lr.userid " &
                                  "left outer join login ls on r.supervisor=ls.userid " &
                                  "left outer join login lc on r.createdby=lc.userid " &
                                  "left outer join codetables ctr1 on r.misc1=ctr1.code and ctr1.wtable='R1' " &
                                  "left outer join codetables ctr2 on r.misc2=ctr2.code and ctr2.wtable='R2' " &
                                  "left outer join codetables ctr3 on r.misc3=ctr3.code and ctr3.wtable='R3' " &
                                  "left outer join codetables ctr4 on r.misc4=ctr4.code and ctr4.wtable='R4' " &
                                  "left outer join codetables ctr5 on r.misc5=ctr5.code and ctr5.wtable='R5' " &
                                  "left outer join codetables ctr6 on r.misc6=ctr6.code and ctr6.wtable='R6' " &
                                  "left outer join codetables ctr7 on r.misc7=ctr7.code and ctr7.wtable='R7' " &
                                  "left outer join codetables ctr8 on r.misc8=ctr8.code and ctr8.wtable='R8' " &
                                  "left outer join codetables ctr9 on r.misc9=ctr9.code and ctr9.wtable='R9' " &
                                  "left outer join codetables ctr10 on r.misc10=ctr10.code and ctr10.wtable='R10' " &
                                  "left outer join codetables ctr11 on r.misc11=ctr11.code and ctr11.wtable='R11' " &
                                  "left outer join codetables ctr12 on r.misc12=ctr12.code and ctr12.wtable='R12' " &
                                  "left outer join codetables ctr13 on r.misc13=ctr13.code and ctr13.wtable='R13' " &
                                  "left outer join codetables ctr14 on r.misc14=ctr14.code and ctr14.wtable='R14' " &
                                  "left outer join codetables ctr15 on r.misc15=ctr15.code and ctr15.wtable='R15' " &
                                  "left outer join codetables ctr16 on r.misc16=ctr16.code and ctr16.wtable='R16' " &
                                  "left outer join codetables ctr17 on r.misc17=ctr17.code and ctr17.wtable='R17' " &
                                  "left outer join codetables ctr18 on r.misc18=ctr18.code and ctr18.wtable='R18' " &
                                  "left outer join codetables ctr19 on r.misc19=ctr19.code and ctr19.wtable='R19' " &
                                  "left outer join codetables ctr20 on r.misc20=ctr20.code and ctr20.wtable='R20' " &
                                  "left outer join codetables ct21 on r.whyopen=ct21.code and ct21.wtable='WO' " &
                                  "left outer join codetables ct22 on r.salarygrade=ct22.code and ct22.wtable='SG' " &
                                  "left outer join codetables ct23 on r.ftpt=ct23.code and ct23.wtable='FTPT' " &
                                  "left outer join codetables ct24 on r.eeo=ct24.code and ct24.wtable='EE' " &
                                  "left outer join codetables ct25 on r.functionaltitle=ct25.code and ct25.wtable='RFT' " &
                                  "left outer join codetables ct26 on r.status=ct26.code and ct26.wtable='RS' " &
                                  "left outer join codetables ct27 on r.jobtype=ct27.code and ct27.wtable='RT' " &
                                  "left outer join codetables cto1 on r.olevel1=cto1.code and cto1.wtable='O1' " &
                                  "left outer join codetables cto2 on r.olevel2=cto2.code and cto2.wtable='O2' " &
                                  "left outer join codetables cto3 on r.olevel3=cto3.code and cto3.wtable='O3' " &
                                  "left outer join codetables cto4 on r.olevel4=cto4.code and cto4.wtable='O4' " &
                                  "left outer join codetables cto5 on r.olevel5=cto5.code and cto5.wtable='O5' " &
                                  "where rtrim(upper(r.code))=@reqcode", con)
            cmdX.Parameters.AddWithValue("@reqcode", TU(Req))
            ' Uses the same normalized code match as ReplaceReqFields, and only the first row is
            ' read.
            dr = cmdX.ExecuteReader()
            If dr.HasRows Then
                dr.Read()
                CRString = Replace(CRString, "{Req}", FN(dr, "code"))
                CRString = Replace(CRString, "{ReqCode}", FN(dr, "code"))
                CRString = Replace(CRString, "{PositionCode}", FN(dr, "code"))
                CRString = Replace(CRString, "{ReqDescr}", FN(dr, "descr"))
                CRString = Replace(CRString, "{Position}", FN(dr, "descr"))
                CRString = Replace(CRString, "{ReqSup}", FN(dr, "supervisorname"))
                CRString = Replace(CRString, "{Supervisor}", FN(dr, "supervisorname"))
                CRString = Replace(CRString, "{SupervisorID}", FN(dr, "supervisor"))
                CRString = Replace(CRString, "{ReqRec}", FN(dr, "recruitername"))
                CRString = Replace(CRString, "{Recruiter}", FN(dr, "recruitername"))
                CRString = Replace(CRString, "{RecruiterID}", FN(dr, "recruiter"))
                CRString = Replace(CRString, "{ReqOrg1}", FN(dr, "olevel1descr"))
                CRString = Replace(CRString, "{ReqOrg2}", FN(dr, "olevel2descr"))
                CRString = Replace(CRString, "{ReqOrg3}", FN(dr, "olevel3descr"))
                CRString = Replace(CRString, "{ReqOrg4}", FN(dr, "olevel4descr"))
                CRString = Replace(CRString, "{ReqOrg5}", FN(dr, "olevel5descr"))
                CRString = Replace(CRString, "{OfferReqOrg1}", FN(dr, "olevel1descr"))
                CRString = Replace(CRString, "{OfferReqOrg2}", FN(dr, "olevel2descr"))
                CRString = Replace(CRString, "{OfferReqOrg3}", FN(dr, "olevel3descr"))
                CRString = Replace(CRString, "{OfferReqOrg4}", FN(dr, "olevel4descr"))
                CRString = Replace(CRString, "{OfferReqOrg5}", FN(dr, "olevel5descr"))
                CRString = Replace(CRString, "{ReqStatus}", FN(dr, "ReqStatusDescr"))
                CRString = Replace(CRString, "{ReqStatusDate}", FN(dr, "StatusDate"))
                CRString = Replace(CRString, "{ReqOpenDate}", FN(dr, "PostDate"))
                CRString = Replace(CRString, "{DateNeeded}", FN(dr, "DateNeeded"))
                CRString = Replace(CRString, "{DatePostedInternally}", FN(dr, "PostInternalUntil"))
                CRString = Replace(CRString, "{DatePostedExternally}", FN(dr, "PostExternal"))
                CRString = Replace(CRString, "{RemoveDate}", FN(dr, "PostUntil"))
                CRString = Replace(CRString, "{Openings}", FN(dr, "realopenings"))
                CRString = Replace(CRString, "{ReqType}", FN(dr, "ReqTypeDescr"))
                CRString = Replace(CRString, "{WhyOpen}", FN(dr, "WhyOpenDescr"))
                CRString = Replace(CRString, "{EmployeeReplacing}", FN(dr, "employeereplacing"))
                CRString = Replace(CRString, "{EmpRep}", FN(dr, "employeereplacing"))
                CRString = Replace(CRString, "{SalGrade}", FN(dr, "SalaryGradeDescr"))
                CRString = Replace(CRString, "{ReqSG}", FN(dr, "SalaryGradeDescr"))
                CRString = Replace(CRString, "{ReqDirect}", TransYN(FN(dr, "direct")))
                CRString = Replace(CRString, "{Direct}", TransYN(FN(dr, "direct")))
                CRString = Replace(CRString, "{ReqExempt}", TransYN(FN(dr, "exempt")))
                CRString = Replace(CRString, "{Exempt}", TransYN(FN(dr, "exempt")))
                CRString = Replace(CRString, "{ReqFromSal}", FN(dr, "FromSalary"))
                CRString = Replace(CRString, "{FromSal}", FN(dr, "FromSalary"))
                CRString = Replace(CRString, "{ReqToSal}", FN(dr, "ToSalary"))
                CRString = Replace(CRString, "{ToSal}", FN(dr, "ToSalary"))
                CRString = Replace(CRString, "{ReqEEO}", FN(dr, "EEODescr"))
                CRString = Replace(CRString, "{ReqFTPT}", FN(dr, "FTPTDescr"))
                CRString = Replace(CRString, "{FTPT}", FN(dr, "FTPTDescr"))
                CRString = Replace(CRString, "{ReqFT}", FN(dr, "FTDescr"))
                CRString = Replace(CRString, "{ReqFuncTitle}", FN(dr, "FTDescr"))
                CRString = Replace(CRString, "{CreatedBy}", FN(dr, "CreatedByName"))
                CRString = Replace(CRString, "{PublicJobPage}", FN(dr, "applytourl") & "/careers.aspx?req=" & FN(dr, "code"))
                CRString = Replace(CRString, "{SSJobPage}", FN(dr, "applytourl") & "/appselfservice.aspx?req=" & FN(dr, "code"))

                ' These are the only offer-requisition aliases this method fills.
                CRString = Replace(CRString, "{OfferReqSG}", FN(dr, "salarygradedescr"))
                CRString = Replace(CRString, "{OfferReqFuncTitle}", FN(dr, "FTDescr"))
                CRString = Replace(CRString, "{OfferReqFTPT}", FN(dr, "FTPTDescr"))
                CRString = Replace(CRString, "{OfferReqExempt}", TransYN(FN(dr, "exempt")))

                For IX = 1 To 20
                    CRString = Replace(CRString, "{RMisc" & IX.ToString & "}", FN(dr, "RMisc" & IX.ToString & "Descr"))
                    CRString = Replace(CRString, "{Misc" & IX.ToString & "}", FN(dr, "RMisc" & IX.ToString & "Descr"))
                Next

                CRString = Replace(CRString, "{ReqJD}", Replace(FN(dr, "jobdesc"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqKSA}", Replace(FN(dr, "ksa"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqJDPublic}", Replace(FN(dr, "jobdescpublic"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqPublicJD}", Replace(FN(dr, "jobdescpublic"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqJDP}", Replace(FN(dr, "jobdescpublic"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqPJD}", Replace(FN(dr, "jobdescpublic"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqOtherJD}", Replace(FN(dr, "otherdesc"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{ReqOther}", Replace(FN(dr, "otherdesc"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{PositionJD}", Replace(FN(dr, "jobdesc"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{PositionJDP}", Replace(FN(dr, "jobdescpublic"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{PositionKSA}", Replace(FN(dr, "ksa"), vbCrLf, "<BR/>"))
                CRString = Replace(CRString, "{PositionOther}", Replace(FN(dr, "otherdesc"), vbCrLf, "<BR/>"))
                ' dbq carries the code and user id, each through TU and URL encoding, for the
                ' adata parameter.
                Dim dbq As New TSHAK.Components.SecureQueryString(qKey)
                dbq("req") = System.Web.HttpUtility.UrlEncode(TU(FN(dr, "code")))
                dbq("userid") = System.Web.HttpUtility.UrlEncode(TU(UserID))
                ' As in ReplaceReqFields, a blank CRLink removes {PrintReq}, and a blank
                ' print-page setting falls back to ReqPrint.aspx.
                If Len(Trim(CRLink)) > 0 Then
                    If Len(Trim(PrintPage)) > 0 Then
                        CRString = Replace(CRString, "{PrintReq}", "<a href=""" & CRLink & PrintPage & "?adata=" & System.Web.HttpUtility.UrlEncode(dbq.ToString) & "&dbase=" & System.Web.HttpUtility.UrlEncode(EncryptString(FindDBase(ConString), sKey)) & """ target=""_blank"">Print Requisition</A>")
                    Else
                        CRString = Replace(CRString, "{PrintReq}", "<a href=""" & CRLink & "ReqPrint.aspx?adata=" & System.Web.HttpUtility.UrlEncode(dbq.ToString) & "&dbase=" & System.Web.HttpUtility.UrlEncode(EncryptString(FindDBase(ConString), sKey)) & """ target=""_blank"">Print Requisition</A>")
                    End If
                Else
                    CRString = Replace(CRString, "{PrintReq}", "")
                End If

            Else
                NoReq = True
            End If
            ' The reader is closed before the note commands run, because this method has only the
            ' caller's connection to run them on.
            dr.Close()
            If NoReq = True Then
                ' A requisition that is not found blanks the requisition placeholders without any
                ' note handling.
                CRString = BlankOutReqFields(CRString)
            Else
                Dim dtNotes As New DataTable
                Dim cmdNotes As New SqlCommand("select code,descr from codetables where wtable='N2' order by descr", con)
                Dim daNotes As New SqlDataAdapter
                daNotes.SelectCommand = cmdNotes
                daNotes.Fill(dtNotes)
                If dtNotes.Rows.Count > 0 Then
                    For Each rowNote As DataRow In dtNotes.Rows
                        Dim cmdNote As New SqlCommand("select top 1 Note from reqnote where rtrim(upper(code))=@reqcode and rtrim(upper(NoteType))=@notetype order by seq desc", con)
                        cmdNote.Parameters.AddWithValue("@reqcode", TU(Req))
                        cmdNote.Parameters.AddWithValue("@notetype", FN(rowNote, "code"))
                        ' The newest note of each N2 type fills its {ReqNote:CODE} placeholder,
                        ' and a type with no note for this requisition clears it.
                        Dim drNote As SqlDataReader = cmdNote.ExecuteReader
                        If drNote.HasRows Then
                            drNote.Read()
                            CRString = Replace(CRString, "{ReqNote:" & Trim(FN(rowNote, "code")) & "}", FN(drNote, "note").Replace(vbCrLf, "<BR/>"))
                        Else
                            CRString = Replace(CRString, "{ReqNote:" & Trim(FN(rowNote, "code")) & "}", "")
                        End If
                        drNote.Close()
                    Next
                End If
                dtNotes = Nothing
            End If
        Catch ex As Exception
            ' Errors are logged on the caller's connection and not rethrown, returning the text as
            ' replaced so far.
            Call WriteLogCon(FixEx(ex), "SYSTEM", con)
        End Try
        Return CRString
    End Function
    'ReplaceOfferFields adds the merge fields they need the Offer Data for
    'ReplaceOfferFields redone to accept a Letter Sequence number, not a req Code
    'Changed 4/11/17
    Public Shared Function ReplaceOfferFields(ByVal InitText As String, ByVal Applnum As String, ByVal ReqCode As String, ByVal CRLink As String, ByVal UserID As String, ByVal pConString As String) As String
        Dim offerSeq As String = ""
        Dim ReturnString As String = ""
        Dim conX As New SqlConnection(pConString)
        ' Opened before the Try, so a failed Open reaches the caller with nothing left to close.
        conX.Open()
        Try
        Dim cmdX As New SqlCommand
        With cmdX
            .Connection = conX
            .CommandType = CommandType.Text
            ' Ordering by seq descending and reading one row picks the most recent letter; ReqCode
            ' is bound as given, with no trimming or case change.
            .CommandText = "select seq from offerletter where applnum = @applnum and offerreq=@offerreq order by seq desc"
            .Parameters.AddWithValue("@applnum", Applnum)
            .Parameters.AddWithValue("@offerreq", ReqCode)
        End With
        Dim dr As SqlDataReader = cmdX.ExecuteReader
        If dr.HasRows Then
            'Return into offerSeq
            dr.Read()
            ' offerSeq stays "" when no letter exists, and that selects the blank-out branch
            ' below.
            offerSeq = FN(dr, "seq")
        End If
        dr.Close()
        If offerSeq = "" Then
            ReturnString = BlankOutOfferFields(InitText)
        Else
            ReturnString = ReplaceOfferFields(InitText, offerSeq, CRLink, UserID, conX)
        End If
        Finally
            conX.Close()
        End Try
        Return ReturnString
    End Function
    'This overload just replaces with offer and req fields, all other fields are expected to be handled somewhere else
    Public Shared Function ReplaceOfferFieldsAndReq(ByVal InitText As String, ByVal OfferSeq As String, ByVal CRLink As String, ByVal UserID As String, ByVal pConString As String) As String
        ' rString receives the letter's offerreq and stays "" when the seq has no row.
        Dim rString As String = "", ReturnString As String = ""
        Dim conX As New SqlConnection(pConString)
        conX.Open()
        Dim cmdX As New SqlCommand
        With cmdX
            .Connection = conX
            .CommandType = CommandType.Text
            ' The seq is bound as given; a seq with no row leaves rString empty, so the
            ' requisition step below is skipped.
            .CommandText = "select offerreq from offerletter where seq=@seq"
            .Parameters.AddWithValue("@seq", OfferSeq)
        End With
        Dim dr As SqlDataReader = cmdX.ExecuteReader
        If dr.HasRows Then
            'Return into rString
            dr.Read()
            rString = FN(dr, "offerreq")
        End If
        dr.Close()
        ' The offer step runs first, so {OfferReq} takes the offer letter's value and the
        ' requisition step later finds it already replaced. ReplaceOfferFields works on conX,
        ' which is open at this point.
        ReturnString = ReplaceOfferFields(InitText, OfferSeq, CRLink, UserID, conX)
        If rString <> "" Then
            ' ReplaceReqFields receives conX but opens its own connection from pConString; with no
            ' offerreq this call is skipped and the requisition placeholders stay in the text.
            ReturnString = ReplaceReqFields(ReturnString, rString, CRLink, UserID, pConString, conX)
        End If
        ' This method has no Try, so an exception from the offerreq lookup reaches the caller
        ' before this Close runs.
        conX.Close()
        Return ReturnString
    End Function
    ''' <summary>
    ''' Fills offer placeholders from the offerletter row whose seq matches, on the caller's open
    ''' connection, which stays open. A blank or whitespace-only seq returns the text untouched. A
    ''' seq with no row still replaces {OfferReq}, {OfferExpires}, {OfferSal}, {OfferNote} and the
    ''' start-date placeholders, all with empty strings. {OfferReqDescr}, {OfferReqRec} and
    ''' {OfferReqSup} are not handled here.
    ''' </summary>
    Public Shared Function ReplaceOfferFields(ByVal InitText As String, ByVal offerSeq As String, ByVal CRLink As String, ByVal UserID As String, ByRef con As SqlConnection) As String
        Dim CRString As String = InitText
        Dim eDate As String = "", sdate As String = "", pReq As String = "", ssal As String = "", pOfferNote As String = ""
        Try
            If Trim(offerSeq) <> "" Then
                Dim X5 As New SqlCommand
                Dim D5 As SqlDataReader
                With X5
                    .Connection = con
                    .CommandType = CommandType.Text
                    ' Select * depends on offerletter having the expires, startdate, startingsal,
                    ' offernote and offerreq columns read below.
                    .CommandText = "Select * from offerletter where seq = @seq"
                    .Parameters.AddWithValue("@seq", offerSeq)
                End With
                D5 = X5.ExecuteReader
                If D5.HasRows Then
                    D5.Read()
                    eDate = FN(D5, "expires")
                    sdate = FN(D5, "startdate")
                    ssal = FN(D5, "startingsal")
                    pOfferNote = FN(D5, "offernote")
                    pReq = FN(D5, "offerreq")
                End If
                ' The reader is closed before any replacement, and the five values keep "" when no
                ' row was read.
                D5.Close()
                CRString = Replace(CRString, "{OfferReq}", pReq)
                CRString = Replace(CRString, "{OfferExpires}", eDate)
                ' IsDate is False for an empty start date too, so both blank the placeholders.
                If IsDate(sdate) Then
                    ' {OfferStart} keeps the stored text, while the Short and Long forms come from
                    ' FormatDateTime and so follow the machine's regional date settings, and CDate
                    ' parses with the same current culture that IsDate checked. The DOW form
                    ' passes DayOfWeek, numbered Sunday as 0 through Saturday as 6, to TransDOW.
                    CRString = Replace(CRString, "{OfferStart}", sdate)
                    CRString = Replace(CRString, "{OfferStartShort}", FormatDateTime(CDate(sdate), DateFormat.ShortDate))
                    CRString = Replace(CRString, "{OfferStartLong}", FormatDateTime(CDate(sdate), DateFormat.LongDate))
                    CRString = Replace(CRString, "{OfferStartDOW}", TransDOW(CDate(sdate).DayOfWeek))
                Else
                    CRString = Replace(CRString, "{OfferStart}", "")
                    CRString = Replace(CRString, "{OfferStartShort}", "")
                    CRString = Replace(CRString, "{OfferStartLong}", "")
                    CRString = Replace(CRString, "{OfferStartDOW}", "")
                End If
                CRString = Replace(CRString, "{OfferSal}", ssal)
                CRString = Replace(CRString, "{OfferNote}", pOfferNote)
            End If
        Catch ex As Exception
            ' Logged and not rethrown; a failure before the Replace steps leaves the text
            ' unchanged.
            Call WriteLogCon(FixEx(ex), "SYSTEM", con)
        End Try
        Return CRString
    End Function
    ''' <summary>
    ''' Fills interview placeholders from the applicant's newest invite (highest seq), joined to the
    ''' requisition description and the interviewer's login name, then builds evaluation-form links.
    ''' With no invite row the data placeholders become empty strings, but {IntEvalLink} and
    ''' {EvalLink} still get links whose dbq holds empty values. UserID is not used.
    ''' </summary>
    Public Shared Function ReplaceInviteFields(ByVal InitText As String, ByVal Applnum As String, ByVal CRLink As String, ByVal UserID As String, ByVal pConString As String) As String
        Dim CRString As String = InitText
        Dim iDate As String = "", iTime As String = "", Interviewer As String = "", iDuration As String = "", iLoc As String = "", iTo As String = "", iReq As String = "", iReqDescr As String = "", iRequestedBy As String = ""
        Dim invNote As String = "", pApplnum As String = "", Seq As String = ""
        Dim conX As New SqlConnection(pConString)
        conX.Open()
        Try
            Dim cmdX As New SqlCommand("Select i.seq, i.applnum, i.invitedate, i.invitetime, i.comments, i.location, i.duration, i.tosee, i.reqcode, i.requestedby, r.descr, l.username As ToSeeName " &
                                        "from invite i left outer join requisition r On i.reqcode=r.code left outer join login l On i.tosee=l.userid " &
                                        "where i.applnum=@applnum order by i.seq desc", conX)
            ' applnum is bound as given; order by i.seq desc with a single Read picks the most
            ' recent invite.
            cmdX.Parameters.AddWithValue("@applnum", Applnum)
            Dim dr As SqlDataReader = cmdX.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                Seq = FN(dr, "seq")
                pApplnum = FN(dr, "applnum")
                iDate = FN(dr, "invitedate")
                iTime = FN(dr, "invitetime")
                iLoc = FN(dr, "location")
                ' duration passes through TransDuration. {Interviewer} gets the login username for
                ' tosee, NULL when tosee has no login row, while {IntToSee} gets the raw tosee id.
                iDuration = TransDuration(FN(dr, "duration"))
                Interviewer = FN(dr, "toseename")
                iTo = FN(dr, "tosee")
                iReq = FN(dr, "reqcode")
                invNote = FN(dr, "comments")
                iReqDescr = FN(dr, "descr")
                iRequestedBy = FN(dr, "requestedby")
            End If
            dr.Close()
            CRString = Replace(CRString, "{IntDate}", iDate)
            CRString = Replace(CRString, "{IntTime}", iTime)
            CRString = Replace(CRString, "{IntLocation}", iLoc)
            CRString = Replace(CRString, "{IntDuration}", iDuration)
            CRString = Replace(CRString, "{Interviewer}", Interviewer)
            CRString = Replace(CRString, "{IntReq}", iReq)
            CRString = Replace(CRString, "{IntReqDescr}", iReqDescr)
            ' {InviteNote} and {IntNote} both take the comments column.
            CRString = Replace(CRString, "{InviteNote}", invNote)
            CRString = Replace(CRString, "{IntToSee}", iTo)
            CRString = Replace(CRString, "{IntNote}", invNote)
            CRString = Replace(CRString, "{IntRequestedBy}", iRequestedBy)
            ' qKey is fetched on conX after dr.Close, so the connection is no longer held by the
            ' reader.
            Dim qKey As Byte() = AllCRFunctions.FindQKey(conX)
            Dim dbq As New TSHAK.Components.SecureQueryString(qKey)
            ' applnum and seq go into dbq as read, while sentby and tosee pass through TU and URL
            ' encoding; the same dbq text serves both link aliases.
            dbq("applnum") = pApplnum
            dbq("sentby") = System.Web.HttpUtility.UrlEncode(TU(iRequestedBy))
            dbq("tosee") = System.Web.HttpUtility.UrlEncode(TU(iTo))
            dbq("seq") = Seq
            ' Each link alias builds its own copy, calling EncryptString and dbq.ToString again.
            ' CRLink is prepended as given, and the link is produced even when CRLink is blank,
            ' leaving a relative href.
            CRString = Replace(CRString, "{IntEvalLink}", "<a href=""" & CRLink & "InterviewEvalForm.aspx?adata=" & System.Web.HttpUtility.UrlEncode(dbq.ToString) & "&dbase=" & System.Web.HttpUtility.UrlEncode(AllCRFunctions.EncryptString(FindDBase(pConString), sKey)) & """>Click here To complete the Interview Evaluation Form</a>")
            CRString = Replace(CRString, "{EvalLink}", "<a href=""" & CRLink & "InterviewEvalForm.aspx?adata=" & System.Web.HttpUtility.UrlEncode(dbq.ToString) & "&dbase=" & System.Web.HttpUtility.UrlEncode(AllCRFunctions.EncryptString(FindDBase(pConString), sKey)) & """>Click here To complete the Interview Evaluation Form</a>")

        Catch ex As Exception
            ' Logged and not rethrown, so conX.Close below still runs.
            Call WriteLogCon(FixEx(ex), "SYSTEM", conX)
        End Try
        conX.Close()
        Return CRString
    End Function
    ''' <summary>
    ''' Performs the same fills as ReplaceInviteFields but for the invite whose seq is IntSeq, then
    ''' fills requisition placeholders for that invite's reqcode. An empty IntSeq returns the text
    ''' before any connection is opened. {IntToSee} is not replaced here, and dbq takes IntSeq
    ''' itself as its seq value.
    ''' </summary>
    Public Shared Function ReplaceInviteFieldsUseSeq(ByVal InitText As String, ByVal IntSeq As String, ByVal CRLink As String, ByVal UserID As String, ByVal pConString As String) As String
        Dim CRString As String = InitText, iDate As String = "", iTime As String = "", Interviewer As String = "", iDuration As String = "", iLoc As String = "", iReq As String = "", iReqDescr As String = "", iRequestedBy As String = "", invNote As String = ""
        Dim pApplnum As String = "", iTo As String = ""
        If IntSeq = "" Then Return CRString
        Dim conX As New SqlConnection(pConString)
        conX.Open()
        Try
            Dim cmdX As New SqlCommand
            With cmdX
                .Connection = conX
                .CommandType = CommandType.Text
                .CommandText = "Select i.seq, i.applnum, i.invitedate, i.invitetime, i.comments, i.location, i.duration, i.tosee, i.reqcode, i.requestedby, r.descr, l.username As ToSeeName " &
                                        "from invite i left outer join requisition r On i.reqcode=r.code left outer join login l On i.tosee=l.userid " &
                                        "where i.seq=@seq"
                ' The seq is bound as given; a seq with no row leaves every value "", so the data
                ' placeholders are emptied and the requisition step is skipped.
                .Parameters.AddWithValue("@seq", IntSeq)
            End With
            Dim dr As SqlDataReader = cmdX.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                pApplnum = FN(dr, "applnum")
                iDate = FN(dr, "invitedate")
                iTime = FN(dr, "invitetime")
                iLoc = FN(dr, "location")
                iDuration = TransDuration(FN(dr, "duration"))
                Interviewer = FN(dr, "toseename")
                iTo = FN(dr, "tosee")
                iReq = FN(dr, "reqcode")
                invNote = FN(dr, "comments")
                iReqDescr = FN(dr, "descr")
                iRequestedBy = FN(dr, "requestedby")
            End If
            ' The reader is closed before FindQKey and the requisition call use the connection
            ' again.
            dr.Close()
            CRString = Replace(CRString, "{IntDate}", iDate)
            CRString = Replace(CRString, "{IntTime}", iTime)
            CRString = Replace(CRString, "{IntLocation}", iLoc)
            CRString = Replace(CRString, "{IntDuration}", iDuration)
            CRString = Replace(CRString, "{Interviewer}", Interviewer)
            CRString = Replace(CRString, "{IntReq}", iReq)
            CRString = Replace(CRString, "{IntReqDescr}", iReqDescr)
            CRString = Replace(CRString, "{InviteNote}", invNote)
            CRString = Replace(CRString, "{IntNote}", invNote)
            CRString = Replace(CRString, "{IntRequestedBy}", iRequestedBy)
            Dim qKey As Byte() = AllCRFunctions.FindQKey(conX)
            Dim dbq As New TSHAK.Components.SecureQueryString(qKey)
            dbq("applnum") = pApplnum
            dbq("sentby") = System.Web.HttpUtility.UrlEncode(TU(iRequestedBy))
            dbq("tosee") = System.Web.HttpUtility.UrlEncode(TU(iTo))
            dbq("seq") = IntSeq
            CRString = Replace(CRString, "{IntEvalLink}", "<a href=""" & CRLink & "InterviewEvalForm.aspx?adata=" & System.Web.HttpUtility.UrlEncode(dbq.ToString) & "&dbase=" & System.Web.HttpUtility.UrlEncode(AllCRFunctions.EncryptString(FindDBase(pConString), sKey)) & """>Click here To complete the Interview Evaluation Form</a>")
            CRString = Replace(CRString, "{EvalLink}", "<a href=""" & CRLink & "InterviewEvalForm.aspx?adata=" & System.Web.HttpUtility.UrlEncode(dbq.ToString) & "&dbase=" & System.Web.HttpUtility.UrlEncode(AllCRFunctions.EncryptString(FindDBase(pConString), sKey)) & """>Click here To complete the Interview Evaluation Form</a>")

            ' Requisition fields are filled only when the invite names a requisition.
            ' ReplaceReqFields gets conX but opens its own connection from pConString, and its
            ' failures are logged inside it rather than reaching this Catch. This is the only use
            ' of UserID in the method.
            If iReq <> "" Then CRString = ReplaceReqFields(CRString, iReq, CRLink, UserID, pConString, conX)

        Catch ex As Exception
            Call WriteLogCon(FixEx(ex), "SYSTEM", conX)
        End Try
        conX.Close()
        Return CRString
    End Function

    ''' <summary>
    ''' True when any of nine interview placeholders occurs; InStr returns 0 when a placeholder is
    ''' absent and positions start at 1. {IntNote}, {IntToSee}, {IntRequestedBy} and {EvalLink} are
    ''' not checked, so text using only those returns False. Or evaluates every InStr even after a
    ''' match.
    ''' </summary>
    Public Shared Function ContainsInviteMergeFields(ByVal InitText As String) As Boolean
        If InStr(InitText, "{IntDate}") > 0 Or InStr(InitText, "{IntTime}") > 0 Or InStr(InitText, "{Interviewer}") > 0 Or InStr(InitText, "{IntDuration}") > 0 Or
            InStr(InitText, "{IntLocation}") > 0 Or InStr(InitText, "{IntReq}") > 0 Or InStr(InitText, "{IntReqDescr}") > 0 Or InStr(InitText, "{InviteNote}") > 0 Or
            InStr(InitText, "{IntEvalLink}") > 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' True when any listed requisition placeholder occurs. {AssignDate} is in the list, though
    ''' ReplaceAppReqFields fills it rather than ReplaceReqFields. The Req-prefixed long-text
    ''' aliases such as {ReqJD}, the misc placeholders, {ReqNote:...} and the {OfferReq...} family
    ''' are not checked.
    ''' </summary>
    Public Shared Function ContainsReqMergeFields(ByVal InitText As String) As Boolean
        'Added 4/11/17, also added CreatedBy
        If InStr(InitText, "{PositionCode}") > 0 Or InStr(InitText, "{Position}") > 0 Or InStr(InitText, "{AssignDate}") > 0 Or
            InStr(InitText, "{PositionJD}") > 0 Or
            InStr(InitText, "{PositionJDP}") > 0 Or
            InStr(InitText, "{PositionKSA}") > 0 Or
            InStr(InitText, "{PositionOther}") > 0 Or
            InStr(InitText, "{Recruiter}") > 0 Or
            InStr(InitText, "{RecruiterID}") > 0 Or
            InStr(InitText, "{Supervisor}") > 0 Or
            InStr(InitText, "{SupervisorID}") > 0 Or
            InStr(InitText, "{PrintReq}") > 0 Or
            InStr(InitText, "{Req}") > 0 Or
            InStr(InitText, "{ReqCode}") > 0 Or
            InStr(InitText, "{ReqDescr}") > 0 Or
            InStr(InitText, "{ReqRec}") > 0 Or
            InStr(InitText, "{ReqSup}") > 0 Or
            InStr(InitText, "{ReqSG}") > 0 Or
            InStr(InitText, "{ReqFuncTitle}") > 0 Or
            InStr(InitText, "{ReqType}") > 0 Or
            InStr(InitText, "{ReqStatus}") > 0 Or
            InStr(InitText, "{ReqStatusDate}") > 0 Or
            InStr(InitText, "{ReqOpenDate}") > 0 Or
            InStr(InitText, "{DateNeeded}") > 0 Or
            InStr(InitText, "{Openings}") > 0 Or
            InStr(InitText, "{ReqOrg1}") > 0 Or
            InStr(InitText, "{ReqOrg2}") > 0 Or
            InStr(InitText, "{ReqOrg3}") > 0 Or
            InStr(InitText, "{ReqOrg4}") > 0 Or
            InStr(InitText, "{ReqOrg5}") > 0 Or
            InStr(InitText, "{WhyOpen}") > 0 Or
            InStr(InitText, "{EmployeeReplacing}") > 0 Or
            InStr(InitText, "{EmpRep}") > 0 Or
            InStr(InitText, "{SalGrade}") > 0 Or
            InStr(InitText, "{ReqDirect}") > 0 Or
            InStr(InitText, "{Direct}") > 0 Or
            InStr(InitText, "{ReqExempt}") > 0 Or
            InStr(InitText, "{Exempt}") > 0 Or
            InStr(InitText, "{ReqFromSal}") > 0 Or
            InStr(InitText, "{FromSal}") > 0 Or
            InStr(InitText, "{ReqToSal}") > 0 Or
            InStr(InitText, "{ToSal}") > 0 Or
            InStr(InitText, "{ReqEEO}") > 0 Or
            InStr(InitText, "{ReqFTPT}") > 0 Or
            InStr(InitText, "{FTPT}") > 0 Or
            InStr(InitText, "{ReqFT}") > 0 Or
            InStr(InitText, "{CreatedBy}") > 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' True when any of ten offer placeholders occurs; the braces keep "{OfferStart}" from matching
    ''' inside "{OfferStartShort}". {OfferReqSup}, {OfferReqSG} and the other offer-requisition
    ''' extras are not checked.
    ''' </summary>
    Public Shared Function ContainsOfferMergeFields(ByVal InitText As String) As Boolean
        If InStr(InitText, "{OfferExpires}") > 0 Or
            InStr(InitText, "{OfferStart}") > 0 Or
            InStr(InitText, "{OfferReq}") > 0 Or
            InStr(InitText, "{OfferReqDescr}") > 0 Or
            InStr(InitText, "{OfferReqRec}") > 0 Or
            InStr(InitText, "{OfferStartShort}") > 0 Or
            InStr(InitText, "{OfferStartLong}") > 0 Or
            InStr(InitText, "{OfferStartDOW}") > 0 Or
            InStr(InitText, "{OfferSal}") > 0 Or
            InStr(InitText, "{OfferNote}") > 0 Then
            Return True
        End If
        Return False
    End Function
    'This handles code where an Appl record may not exist, to blank out
    Public Shared Function BlankOutAppFields(ByVal InitText As String) As String
        Dim CRString As String = InitText
        CRString = Replace(CRString, vbCrLf, "<BR>")
        CRString = Replace(CRString, "{Applnum}", "")
        CRString = Replace(CRString, "{LastName}", "")
        CRString = Replace(CRString, "{FirstName}", "")
        CRString = Replace(CRString, "{MiddleName}", "")
        CRString = Replace(CRString, "{NickName}", "")
        CRString = Replace(CRString, "{MaidenName}", "")
        CRString = Replace(CRString, "{LastFirst}", "")
        CRString = Replace(CRString, "{FirstLast}", "")
        CRString = Replace(CRString, "{Address}", "")
        CRString = Replace(CRString, "{HomeStreet1}", "")
        CRString = Replace(CRString, "{HomeStreet2}", "")
        CRString = Replace(CRString, "{HomeCity}", "")
        CRString = Replace(CRString, "{HomeState}", "")
        CRString = Replace(CRString, "{HomeZip}", "")
        CRString = Replace(CRString, "{Country}", "")
        CRString = Replace(CRString, "{HomeCountry}", "")
        CRString = Replace(CRString, "{CityStZip}", "")
        CRString = Replace(CRString, "{HPhone}", "")
        CRString = Replace(CRString, "{HomePhone}", "")
        CRString = Replace(CRString, "{WPhone}", "")
        CRString = Replace(CRString, "{WorkPhone}", "")
        CRString = Replace(CRString, "{CPhone}", "")
        CRString = Replace(CRString, "{CellPhone}", "")
        CRString = Replace(CRString, "{Fax}", "")
        CRString = Replace(CRString, "{WorkExt}", "")
        CRString = Replace(CRString, "{Email}", "")
        CRString = Replace(CRString, "{WEmail}", "")
        CRString = Replace(CRString, "{SSN}", "")
        CRString = Replace(CRString, "{AppDate}", "")
        CRString = Replace(CRString, "{ApplicationDate}", "")
        CRString = Replace(CRString, "{AppStatus}", "")
        CRString = Replace(CRString, "{Status}", "")
        CRString = Replace(CRString, "{OverallStatus}", "")
        CRString = Replace(CRString, "{DesiredSalary}", "")
        CRString = Replace(CRString, "{PositionDesired}", "")
        CRString = Replace(CRString, "{RefSource}", "")
        CRString = Replace(CRString, "{ReferralSource}", "")
        CRString = Replace(CRString, "{RefCat}", "")
        CRString = Replace(CRString, "{PIN}", "")
        CRString = Replace(CRString, "{SSLogin}", "")
        CRString = Replace(CRString, "{MaritalStatus}", "")
        CRString = Replace(CRString, "{BirthDate}", "")
        CRString = Replace(CRString, "{Gender}", "")
        CRString = Replace(CRString, "{Ethnic}", "")
        CRString = Replace(CRString, "{Disabled}", "")
        CRString = Replace(CRString, "{VietnamVet}", "")
        CRString = Replace(CRString, "{MedalVet}", "")
        CRString = Replace(CRString, "{DisVet}", "")
        CRString = Replace(CRString, "{VetSep}", "")
        CRString = Replace(CRString, "{OtherVet}", "")
        ' Misc placeholders are removed in the {AMiscN} and {AppMiscN} forms. {MiscN} is left in
        ' place for the requisition methods, and {AppMiscN} is not filled by ReplaceAppFields, so
        ' it is only ever removed.
        For IX = 1 To 20
            CRString = Replace(CRString, "{AMisc" & IX.ToString & "}", "")
            CRString = Replace(CRString, "{AppMisc" & IX.ToString & "}", "")
        Next
        ' The link placeholders are removed here whatever CRLink or the print right would have
        ' allowed.
        CRString = Replace(CRString, "{Resume}", "")
        CRString = Replace(CRString, "{CoverLetter}", "")
        CRString = Replace(CRString, "{ResumeFile}", "")
        CRString = Replace(CRString, "{Application}", "")
        CRString = Replace(CRString, "{ScoreReport}", "")
        CRString = Replace(CRString, "{LinkedInURL}", "")
        ' These are the same employee-system placeholders that ReplaceAppFields fills, so an
        ' applicant text blanked here has none of them left.
        CRString = Replace(CRString, "{CPEmpID}", "")
        CRString = Replace(CRString, "{CPHireDate}", "")
        CRString = Replace(CRString, "{CPEmpType}", "")
        CRString = Replace(CRString, "{CPHS}", "")
        CRString = Replace(CRString, "{CPHomeOrg}", "")
        CRString = Replace(CRString, "{CPPayRate}", "")
        CRString = Replace(CRString, "{CPUnion}", "")
        CRString = Replace(CRString, "{CPEmpClass}", "")
        CRString = Replace(CRString, "{CPGLC}", "")

        CRString = Replace(CRString, "{CPFLSAExempt}", "")
        CRString = Replace(CRString, "{CPLabLoc}", "")
        CRString = Replace(CRString, "{CPLocator}", "")
        CRString = Replace(CRString, "{CPDefOTState}", "")
        CRString = Replace(CRString, "{CPPayType}", "")
        CRString = Replace(CRString, "{CPWorkComp}", "")
        CRString = Replace(CRString, "{CPTSCycle}", "")
        CRString = Replace(CRString, "{CPLeaveCycle}", "")
        CRString = Replace(CRString, "{CPHomeRef1}", "")
        CRString = Replace(CRString, "{CPHomeRef2}", "")
        CRString = Replace(CRString, "{CPTSAccount}", "")
        CRString = Replace(CRString, "{CPTSOrg}", "")
        CRString = Replace(CRString, "{CPTSProject}", "")
        CRString = Replace(CRString, "{CPTSRef1}", "")
        CRString = Replace(CRString, "{CPTSRef2}", "")
        CRString = Replace(CRString, "{CPCompany}", "")
        CRString = Replace(CRString, "{CPAdjHireDate}", "")
        CRString = Replace(CRString, "{CPSupervisor}", "")
        CRString = Replace(CRString, "{CPEligAutoPay}", "")
        CRString = Replace(CRString, "{CPPRServEmpID}", "")
        CRString = Replace(CRString, "{CPJobTitle}", "")
        CRString = Replace(CRString, "{CPLaborGroup}", "")
        CRString = Replace(CRString, "{CPReason}", "")
        CRString = Replace(CRString, "{CPSecOrgID}", "")
        CRString = Replace(CRString, "{CPYearlyWorkHours}", "")
        CRString = Replace(CRString, "{CPVisaType}", "")
        CRString = Replace(CRString, "{CPPLC}", "")
        CRString = Replace(CRString, "{CPSeasonal}", "")
        CRString = Replace(CRString, "{CPCorpOfficer}", "")
        CRString = Replace(CRString, "{CPManager}", "")

        Return CRString
    End Function
    ''' <summary>
    ''' Removes requisition placeholders without a database call; ReplaceReqFields and
    ''' ReplaceReqFieldsOnly call it when the code matches no row. Misc placeholders go in the
    ''' {RMiscN} and {ReqMiscN} forms, leaving {MiscN}, and {ReqNote:...} placeholders are not
    ''' touched. It also removes {ReqQ} and {StatusNote}, which no method in this class fills.
    ''' </summary>
    Public Shared Function BlankOutReqFields(ByVal InitText As String) As String
        Dim CRstring As String = InitText
        CRstring = Replace(CRstring, "{Req}", "")
        CRstring = Replace(CRstring, "{ReqCode}", "")
        CRstring = Replace(CRstring, "{PositionCode}", "")
        CRstring = Replace(CRstring, "{ReqDescr}", "")
        CRstring = Replace(CRstring, "{Position}", "")
        CRstring = Replace(CRstring, "{ReqRec}", "")
        CRstring = Replace(CRstring, "{ReqSup}", "")
        CRstring = Replace(CRstring, "{ReqSG}", "")
        CRstring = Replace(CRstring, "{ReqFuncTitle}", "")
        CRstring = Replace(CRstring, "{ReqType}", "")
        CRstring = Replace(CRstring, "{Supervisor}", "")
        CRstring = Replace(CRstring, "{SupervisorID}", "")
        CRstring = Replace(CRstring, "{Recruiter}", "")
        CRstring = Replace(CRstring, "{RecruiterID}", "")
        CRstring = Replace(CRstring, "{ReqStatus}", "")
        CRstring = Replace(CRstring, "{ReqStatusDate}", "")
        CRstring = Replace(CRstring, "{ReqOpenDate}", "")
        CRstring = Replace(CRstring, "{DateNeeded}", "")
        CRstring = Replace(CRstring, "{Openings}", "")
        CRstring = Replace(CRstring, "{ReqOrg1}", "")
        CRstring = Replace(CRstring, "{ReqOrg2}", "")
        CRstring = Replace(CRstring, "{ReqOrg3}", "")
        CRstring = Replace(CRstring, "{ReqOrg4}", "")
        CRstring = Replace(CRstring, "{ReqOrg5}", "")
        CRstring = Replace(CRstring, "{WhyOpen}", "")
        CRstring = Replace(CRstring, "{EmployeeReplacing}", "")
        CRstring = Replace(CRstring, "{EmpRep}", "")
        CRstring = Replace(CRstring, "{SalGrade}", "")
        CRstring = Replace(CRstring, "{ReqDirect}", "")
        CRstring = Replace(CRstring, "{Direct}", "")
        CRstring = Replace(CRstring, "{ReqExempt}", "")
        CRstring = Replace(CRstring, "{Exempt}", "")
        CRstring = Replace(CRstring, "{ReqFromSal}", "")
        CRstring = Replace(CRstring, "{FromSal}", "")
        CRstring = Replace(CRstring, "{ReqToSal}", "")
        CRstring = Replace(CRstring, "{ToSal}", "")
        CRstring = Replace(CRstring, "{ReqEEO}", "")
        CRstring = Replace(CRstring, "{ReqFTPT}", "")
        CRstring = Replace(CRstring, "{FTPT}", "")
        CRstring = Replace(CRstring, "{ReqFT}", "")
        CRstring = Replace(CRstring, "{CreatedBy}", "")
        For IX = 1 To 20
            CRstring = Replace(CRstring, "{RMisc" & IX.ToString & "}", "")
            CRstring = Replace(CRstring, "{ReqMisc" & IX.ToString & "}", "")
        Next
        ' {OfferReq} is blanked here too, so running this before ReplaceOfferFields on the same
        ' text empties that placeholder before the offer letter's value can fill it.
        CRstring = Replace(CRstring, "{OfferReq}", "")
        CRstring = Replace(CRstring, "{OfferReqDescr}", "")
        CRstring = Replace(CRstring, "{OfferReqRec}", "")
        CRstring = Replace(CRstring, "{OfferReqSup}", "")
        CRstring = Replace(CRstring, "{OfferReqSG}", "")
        CRstring = Replace(CRstring, "{OfferReqFuncTitle}", "")
        CRstring = Replace(CRstring, "{ReqQ}", "")
        CRstring = Replace(CRstring, "{ReqJD}", "")
        CRstring = Replace(CRstring, "{ReqKSA}", "")
        CRstring = Replace(CRstring, "{ReqJDPublic}", "")
        CRstring = Replace(CRstring, "{ReqPublicJD}", "")
        CRstring = Replace(CRstring, "{ReqJDP}", "")
        CRstring = Replace(CRstring, "{ReqPJD}", "")
        CRstring = Replace(CRstring, "{ReqOtherJD}", "")
        CRstring = Replace(CRstring, "{ReqOther}", "")
        CRstring = Replace(CRstring, "{PositionJD}", "")
        CRstring = Replace(CRstring, "{PositionJDP}", "")
        CRstring = Replace(CRstring, "{PositionKSA}", "")
        CRstring = Replace(CRstring, "{PositionOther}", "")
        CRstring = Replace(CRstring, "{PrintReq}", "")
        CRstring = Replace(CRstring, "{StatusNote}", "")
        Return CRstring
    End Function
    ''' <summary>
    ''' Removes offer placeholders without a database call; the applicant-and-requisition
    ''' ReplaceOfferFields uses it when no offer letter exists. {OfferReq}, {OfferReqDescr},
    ''' {OfferReqRec} and {OfferReqSup} are removed here as well as in BlankOutReqFields.
    ''' </summary>
    Public Shared Function BlankOutOfferFields(ByVal InitText As String) As String
        Dim CRString As String = InitText
        CRString = Replace(CRString, "{OfferExpires}", "")
        CRString = Replace(CRString, "{OfferStart}", "")
        CRString = Replace(CRString, "{OfferStartShort}", "")
        CRString = Replace(CRString, "{OfferStartLong}", "")
        CRString = Replace(CRString, "{OfferStartDOW}", "")
        CRString = Replace(CRString, "{OfferSal}", "")
        CRString = Replace(CRString, "{OfferNote}", "")
        CRString = Replace(CRString, "{OfferReq}", "")
        CRString = Replace(CRString, "{OfferStartShort}", "")
        CRString = Replace(CRString, "{OfferStartLong}", "")
        CRString = Replace(CRString, "{OfferStartDOW}", "")
        CRString = Replace(CRString, "{OfferReqDescr}", "")
        CRString = Replace(CRString, "{OfferReqRec}", "")
        CRString = Replace(CRString, "{OfferReqSup}", "")
        Return CRString
    End Function
    ''' <summary>
    ''' Removes the interview data placeholders without a database call; {IntToSee}, {IntEvalLink}
    ''' and {EvalLink} are not in this list and stay in the text.
    ''' </summary>
    Public Shared Function BlankOutInviteFields(ByVal InitText As String) As String
        Dim CRString As String = InitText
        CRString = Replace(CRString, "{IntDate}", "")
        CRString = Replace(CRString, "{IntTime}", "")
        CRString = Replace(CRString, "{IntLocation}", "")
        CRString = Replace(CRString, "{IntDuration}", "")
        CRString = Replace(CRString, "{Interviewer}", "")
        CRString = Replace(CRString, "{IntReq}", "")
        CRString = Replace(CRString, "{IntReqDescr}", "")
        CRString = Replace(CRString, "{InviteNote}", "")
        CRString = Replace(CRString, "{IntNote}", "")
        CRString = Replace(CRString, "{IntRequestedBy}", "")
        Return CRString
    End Function
End Class
