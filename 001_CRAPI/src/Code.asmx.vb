' Exposes SOAP web methods that list the selectable tables and add, delete or edit rows in a
' shared code table, where each row is keyed by a code plus a short table identifier. Callers
' choose the table through the CRTableCode enum, and TransTableCode turns it into the identifier
' stored in the wtable column. Each write method first validates its inputs, then resolves a
' connection string from the caller's Auth value through FindConString, then uses IsDupCode to
' decide whether its single SQL command runs. Exceptions raised while that command runs are turned
' into returned text by FixEx, so callers read the outcome from the message string.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System
Imports System.Data
Imports Microsoft.Win32
Imports BrinoVel.TelneLio.AllCRFunctions

''' <summary>
''' The CRVS namespace is part of the SOAP contract, so clients built against this service stop
''' matching if it changes.
''' </summary>
<WebService(Namespace:="CRVS")> _
<ToolboxItem(False)> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
Public Class CRCodes
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns the enum member names in declaration order, which is the order Enum.GetNames gives
    ''' for these consecutive values; any returned name can be sent back as the Table argument of
    ''' the other methods.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter table codes")> _
    Public Function GetTables() As String()
        ' Returns an enum text table listing
        ' Expensive but robust; perhaps this should work off a constant list
        Dim CT(69) As String, Ct2 As String, I As Integer
        Dim Bs As Array
        ' CT has upper bound 69, so it has exactly 70 slots for the 70 enum members; adding a
        ' member without growing CT makes the loop throw IndexOutOfRangeException, and removing
        ' one leaves a trailing Nothing entry.
        I = 0
        Bs = System.Enum.GetNames(GetType(CRTableCode))
        For Each B As String In Bs
            ct2 = B
            CT(I) = ct2.ToString
            I += 1
        Next
        ' Assigning to the function name sets the return value; while the counts match, the loop
        ' has written every slot.
        GetTables = CT
    End Function

    ''' <summary>
    ''' Member names are the wire values clients send, and each needs a matching case in
    ''' TransTableCode.
    ''' </summary>
    Public Enum CRTableCode
        ApplicantNoteType
        RequisitionNoteType
        ApplicantAttachmentType
        RequisitionAttachmentType
        PositionDesired
        ReferralSource
        ReferralCategory
        RequisitionType
        Skill
        USState
        FTPT
        RequisitionReason
        ReqFunctionalTitle
        SkillCategory
        RequisitionStatus
        Country
        ReqCostItem
        ApplicantStatus
        Degree
        Major
        School
        EEOClass
        EthnicOrigin
        OrgLevel1
        OrgLevel2
        OrgLevel3
        OrgLevel4
        OrgLevel5
        SecurityClearanceAgency
        SecurityClearanceType
        AppMisc1
        AppMisc2
        AppMisc3
        AppMisc4
        AppMisc5
        AppMisc6
        AppMisc7
        AppMisc8
        AppMisc9
        AppMisc10
        AppMisc11
        AppMisc12
        AppMisc13
        AppMisc14
        AppMisc15
        AppMisc16
        AppMisc17
        AppMisc18
        AppMisc19
        AppMisc20
        ReqMisc1
        ReqMisc2
        ReqMisc3
        ReqMisc4
        ReqMisc5
        ReqMisc6
        ReqMisc7
        ReqMisc8
        ReqMisc9
        ReqMisc10
        ReqMisc11
        ReqMisc12
        ReqMisc13
        ReqMisc14
        ReqMisc15
        ReqMisc16
        ReqMisc17
        ReqMisc18
        ReqMisc19
        ReqMisc20
    End Enum

    ''' <summary>
    ''' Validation returns at the first failing rule in order, so a blank code is reported before a
    ''' blank description or a bad character.
    ''' </summary>
    <WebMethod(Description:="Add a code to Cyber Recruiter")> _
    Public Function AddCode(ByVal Code As String, ByVal Description As String, ByVal Table As CRTableCode, ByVal Auth As String) As String
        ' Adds Code to table ; note that table should remain an enum
        ' Checks code and returns end-user-ready text if passed back by others

        If Len(Trim(Code)) <= 0 Then Return "Code cannot be blank"
        If Len(Trim(Description)) <= 0 Then Return "Description cannot be blank"
        If IsNothing(Table) Then Return "Table cannot be blank"
        ' The character check runs on the trimmed code, while the reserved-word check, the
        ' duplicate test and the insert all use TU applied to the untrimmed Code.
        If Not CodeisGood(Trim(Code)) Then Return "Code cannot have a quote, apostrophe, comma, plus, or ampersand in them."
        If TU(Code) = "ALL" Then Return "ALL is a system word and cannot be used as a code."

        Dim CS As String
        ' CS is Nothing when FindConString finds no usable registry entry, and IsDupCode and the
        ' SqlConnection below both receive it as it is.
        CS = FindConString(Auth)

        ' The insert runs only when IsDupCode reports no row for this code and table identifier;
        ' otherwise nothing is written.
        If Not (IsDupCode(TU(Code), TransTableCode(Table), CS)) Then

            Dim sCode As String = ""
            Dim SQLc1 As SqlCommand, SQLdr As SqlDataReader, SQLAdapter As SqlDataAdapter, sTemp As String, DS As DataSet
            Dim SQLcon As SqlConnection = Nothing

            Try

                SQLcon = New SqlConnection(CS)
                ' Code and description travel as parameters, while the table identifier, the fixed
                ' changedby value API, the date as MM/dd/yyyy and the time in the culture's long
                ' time pattern "T" are placed into the SQL text as quoted literals.
                SQLc1 = New SqlCommand("insert into codetables(code,descr,wtable,changedby,changedate,changetime) " & _
                                                "values(@code,@descr,'" & _
                                                TransTableCode(Table) & _
                                                "','API','" & _
                                                Today.ToString("MM/dd/yyyy") & "','" & _
                                                TimeOfDay.ToString("T") & _
                                                "')", SQLcon)
                ' The stored code is the TU result, the same form that IsDupCode, DeleteCode and
                ' EditCode compare against.
                SQLc1.Parameters.AddWithValue("@code", FL(TU(Code), 50))
                SQLc1.Parameters.AddWithValue("@descr", FL(Description, 50))
                SQLcon.Open()
                SQLc1.ExecuteNonQuery()
                SQLcon.Close()
                ' The success text is set only after ExecuteNonQuery returns, so an exception from
                ' Open or the insert leaves FixEx's text as the result.
                sCode = "Code added successfully."
            Catch ex As Exception
                sCode = FixEx(ex)
            Finally
                ' Dispose runs on both paths; after a failed Open or insert the explicit Close was
                ' skipped, so this call is what releases the connection.
                If SQLcon IsNot Nothing Then SQLcon.Dispose()
            End Try
            Return sCode
        Else
            Return "This code already exists."
        End If

    End Function

    ''' <summary>
    ''' Deletes the matching row after refusing codes that the status and referral-source tables
    ''' require.
    ''' </summary>
    <WebMethod(Description:="Delete a code from Cyber Recruiter")> _
    Public Function DeleteCode(ByVal Code As String, ByVal Table As CRTableCode, ByVal Auth As String) As String

        If Len(Trim(Code)) <= 0 Then Return "Code cannot be blank"
        If IsNothing(Table) Then Return "Table cannot be blank"

        ' Protected codes are NEW, WEBAPP, HIRED and WITHDRAWN under ST (ApplicantStatus) and
        ' EMPREF under RF (ReferralSource); these checks return before any database access, so
        ' they apply whatever Auth resolves to.
        Select Case TransTableCode(Table)
            Case "ST"
                Dim C As String = TU(Code)
                If C = "NEW" Or C = "WEBAPP" Or C = "HIRED" Or C = "WITHDRAWN" _
                    Then Return "This code is required by Cyber Recruiter and cannot be deleted"
            Case "RF"
                Dim C As String = TU(Code)
                If C = "EMPREF" Then Return "This code is required by Cyber Recruiter and cannot be deleted"
        End Select

        Dim CS As String
        CS = FindConString(Auth)

        ' Here IsDupCode's result is an existence test, the reverse of its use in AddCode: the
        ' delete runs only when it reports the code present.
        If IsDupCode(TU(Code), TransTableCode(Table), CS) Then

            Dim sCode As String = "", SQLc1 As SqlCommand, SQLcon As SqlConnection = Nothing

            Try

                SQLcon = New SqlConnection(CS)
                ' The stored code and wtable are trimmed of trailing spaces and uppercased before
                ' comparison, so every row whose normalised code equals @code within the table is
                ' removed, not just the first.
                SQLc1 = New SqlCommand("delete codetables where rtrim(upper(code))=@code" & _
                                        " and rtrim(upper(wtable))='" & TransTableCode(Table) & "'", SQLcon)
                SQLc1.Parameters.AddWithValue("@code", TU(Code))
                SQLcon.Open()
                SQLc1.ExecuteNonQuery()
                SQLcon.Close()
                sCode = "Code deleted successfully."
            Catch ex As Exception
                sCode = FixEx(ex)
            Finally
                If SQLcon IsNot Nothing Then SQLcon.Dispose()
            End Try

            Return sCode
        Else
            ' This exact text is also returned by EditCode, so callers that match on it get the
            ' same string from both methods.
            Return "Code does not exists."
        End If

    End Function

    ''' <summary>
    ''' Changes only the description of an existing row; code, table and the change-tracking columns
    ''' written by AddCode are left as they were.
    ''' </summary>
    <WebMethod(Description:="Edit a code in Cyber Recruiter")> _
    Public Function EditCode(ByVal Code As String, ByVal Description As String, ByVal Table As CRTableCode, ByVal Auth As String) As String
        ' Checks code and returns end-user-ready text if passed back by others

        If Len(Trim(Code)) <= 0 Then Return "Code cannot be blank"
        If Len(Trim(Description)) <= 0 Then Return "Description cannot be blank"
        If IsNothing(Table) Then Return "Table cannot be blank"

        Dim CS As String
        CS = FindConString(Auth)

        If IsDupCode(TU(Code), TransTableCode(Table), CS) Then

            Dim sCode As String = "", SQLc1 As SqlCommand, SQLcon As SqlConnection = Nothing

            Try

                SQLcon = New SqlConnection(CS)
                ' Uses the same trimmed, uppercased match as DeleteCode, so every row sharing the
                ' code within the table gets the new description.
                SQLc1 = New SqlCommand("update codetables set descr=@descr" & _
                                        " where rtrim(upper(code))=@code" & _
                                        " and rtrim(upper(wtable))='" & TransTableCode(Table) & "'", SQLcon)
                ' SqlClient binds parameters by name, so the order of these AddWithValue calls
                ' does not have to follow their order in the SQL text.
                SQLc1.Parameters.AddWithValue("@descr", FL(Description, 50))
                SQLc1.Parameters.AddWithValue("@code", TU(Code))
                SQLcon.Open()
                SQLc1.ExecuteNonQuery()
                SQLcon.Close()
                sCode = "Code edited successfully."
            Catch ex As Exception
                sCode = FixEx(ex)
            Finally
                If SQLcon IsNot Nothing Then SQLcon.Dispose()
            End Try

            Return sCode
        Else
            Return "Code does not exists."
        End If

    End Function

    ''' <summary>
    ''' Each CRTableCode member has a case, so any declared value yields an identifier. For example,
    ''' ApplicantStatus (value 17) gives ST, the identifier DeleteCode guards. An integer cast to
    ''' the enum outside the declared range falls through, and the function returns Nothing. Case
    ''' order does not matter because Select Case matches on value.
    ''' </summary>
    Private Function TransTableCode(ByVal E As CRTableCode) As String

        Select Case E
            Case CRTableCode.ApplicantAttachmentType
                Return "FA"
            Case CRTableCode.ApplicantNoteType
                Return "NT"
            Case CRTableCode.ApplicantStatus
                Return "ST"
            Case CRTableCode.Country
                Return "CY"
            Case CRTableCode.Degree
                Return "DG"
            Case CRTableCode.EEOClass
                Return "EE"
            Case CRTableCode.EthnicOrigin
                Return "ET"
            Case CRTableCode.FTPT
                Return "FTPT"
            Case CRTableCode.Major
                Return "MJ"
            Case CRTableCode.OrgLevel1
                Return "O1"
            Case CRTableCode.OrgLevel2
                Return "O2"
            Case CRTableCode.OrgLevel3
                Return "O3"
            Case CRTableCode.OrgLevel4
                Return "O4"
            Case CRTableCode.OrgLevel5
                Return "O5"
            Case CRTableCode.PositionDesired
                Return "PD"
            Case CRTableCode.ReferralCategory
                Return "RFC"
            Case CRTableCode.ReferralSource
                Return "RF"
            Case CRTableCode.ReqCostItem
                Return "RC"
            Case CRTableCode.ReqFunctionalTitle
                Return "RFT"
            Case CRTableCode.RequisitionAttachmentType
                Return "FR"
            Case CRTableCode.RequisitionNoteType
                Return "N2"
            Case CRTableCode.RequisitionReason
                Return "WO"
            Case CRTableCode.RequisitionStatus
                Return "RS"
            Case CRTableCode.RequisitionType
                Return "RT"
            Case CRTableCode.School
                Return "SL"
            Case CRTableCode.Skill
                Return "SK"
            Case CRTableCode.SkillCategory
                Return "SKC"
            Case CRTableCode.USState
                Return "SC"
            Case CRTableCode.SecurityClearanceAgency
                Return "SECAG"
            Case CRTableCode.SecurityClearanceType
                Return "SECTYPE"
            Case CRTableCode.AppMisc1
                Return "A1"
            Case CRTableCode.AppMisc2
                Return "A2"
            Case CRTableCode.AppMisc3
                Return "A3"
            Case CRTableCode.AppMisc4
                Return "A4"
            Case CRTableCode.AppMisc5
                Return "A5"
            Case CRTableCode.AppMisc6
                Return "A6"
            Case CRTableCode.AppMisc7
                Return "A7"
            Case CRTableCode.AppMisc8
                Return "A8"
            Case CRTableCode.AppMisc9
                Return "A9"
            Case CRTableCode.AppMisc10
                Return "A10"
            Case CRTableCode.AppMisc11
                Return "A11"
            Case CRTableCode.AppMisc12
                Return "A12"
            Case CRTableCode.AppMisc13
                Return "A13"
            Case CRTableCode.AppMisc14
                Return "A14"
            Case CRTableCode.AppMisc15
                Return "A15"
            Case CRTableCode.AppMisc16
                Return "A16"
            Case CRTableCode.AppMisc17
                Return "A17"
            Case CRTableCode.AppMisc18
                Return "A18"
            Case CRTableCode.AppMisc19
                Return "A19"
            Case CRTableCode.AppMisc20
                Return "A20"
            Case CRTableCode.ReqMisc1
                Return "R1"
            Case CRTableCode.ReqMisc2
                Return "R2"
            Case CRTableCode.ReqMisc3
                Return "R3"
            Case CRTableCode.ReqMisc4
                Return "R4"
            Case CRTableCode.ReqMisc5
                Return "R5"
            Case CRTableCode.ReqMisc6
                Return "R6"
            Case CRTableCode.ReqMisc7
                Return "R7"
            Case CRTableCode.ReqMisc8
                Return "R8"
            Case CRTableCode.ReqMisc9
                Return "R9"
            Case CRTableCode.ReqMisc10
                Return "R10"
            Case CRTableCode.ReqMisc11
                Return "R11"
            Case CRTableCode.ReqMisc12
                Return "R12"
            Case CRTableCode.ReqMisc13
                Return "R13"
            Case CRTableCode.ReqMisc14
                Return "R14"
            Case CRTableCode.ReqMisc15
                Return "R15"
            Case CRTableCode.ReqMisc16
                Return "R16"
            Case CRTableCode.ReqMisc17
                Return "R17"
            Case CRTableCode.ReqMisc18
                Return "R18"
            Case CRTableCode.ReqMisc19
                Return "R19"
            Case CRTableCode.ReqMisc20
                Return "R20"

        End Select

    End Function

    ''' <summary>
    ''' False when the code holds a quote, apostrophe, comma, plus or ampersand.
    ''' </summary>
    Private Function CodeisGood(ByVal Code As String) As Boolean
        ' IndexOfAny returns -1 when none of the five characters occurs, so an empty string also
        ' passes; AddCode rejects blank codes before this runs.
        Return Code.IndexOfAny(New Char() {""""c, "'"c, ","c, "+"c, "&"c}) < 0
    End Function

    ''' <summary>
    ''' Builds the connection string by passing Auth first and the stored CSKey registry value
    ''' second to DecryptString, then removing quotes from its output. If the key is missing or the
    ''' value's trimmed length is not 24, nothing is assigned and the function returns Nothing.
    ''' </summary>
    Private Function FindConString(ByVal Auth As String) As String

        ' The second argument opens the key read-only, as only a read follows.
        Dim rkCR As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\CydeVo\Cyber Recruiter", False)

        ' Check if key exists
        If rkCR Is Nothing Then
            ' No key exists for sure
        Else
            ' Key exists
            Dim CS As String, CS2 As String
            ' GetValue returns Object, so this implicit conversion needs Option Strict off. A
            ' missing CSKey value gives Nothing, which Trim turns into an empty string of length
            ' 0.
            CS = rkCR.GetValue("CSKey")
            ' The key is closed before the decrypt step, so no registry handle stays open during
            ' the rest of the method.
            rkCR.Close()
            If Len(Trim(CS)) = 24 Then
                CS2 = DecryptString(Auth, CS)
                ' Chr(34) is the double-quote character, and every occurrence of it is removed
                ' from the decrypted text.
                CS2 = Replace(CS2, Chr(34), "")
                FindConString = CS2
            End If
        End If
    End Function

End Class
