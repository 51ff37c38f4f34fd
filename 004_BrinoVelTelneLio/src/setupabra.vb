' Stores and reads back the settings held in the setupabra table, using a SqlConnection the caller
' supplies. The insert and update methods take every setting as a string, bind each one to a named
' SQL parameter and run a single statement. They report any failure through a ByRef message
' instead of throwing. The read method runs one SELECT and copies a returned row into ByRef
' outputs, leaving them untouched when the table is empty. None of the methods opens or closes the
' connection, so the caller must pass an open one.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports BrinoVel.TelneLio.AllCRFunctions
Imports System.Data.SqlClient

''' <summary>
''' Holds only Shared methods and no fields, so nothing is kept between calls and all state lives in
''' the setupabra table.
''' </summary>
Public Class setupabra
    ''' <summary>
    ''' Inserts one new row filling the 40 columns named in the statement. Other columns, such as
    ''' incearnings which the read method returns, get whatever the database supplies for an insert
    ''' that omits them. Success leaves pErrorMessage as the caller set it, so callers that test it
    ''' afterwards should clear it first.
    ''' </summary>
    Public Shared Sub SetupAbraInsert(ByVal pDSN As String, ByVal pEnabled As String, ByVal pPayroll As String, ByVal pVersion As String, _
  ByVal pSQLServer As String, ByVal pSQLDbase As String, ByVal pSQLUserID As String, ByVal pSQLPassword As String, _
  ByVal pMisc1 As String, ByVal pMisc2 As String, ByVal pMisc3 As String, _
  ByVal pMisc4 As String, ByVal pJMisc1 As String, ByVal pJMisc2 As String, ByVal pJMisc3 As String, _
  ByVal pJMisc4 As String, ByVal pAdv As String, ByVal pCap As String, ByVal pIncBenefits As String, _
  ByVal pIncTaxes As String, ByVal pIncDeductions As String, ByVal pAPIURL As String, ByVal pWebAPIAuth As String, ByVal pAdjustSeniorityDate As String, _
  ByVal pShowEEOInfo As String, ByVal pRequireMaritalStatus As String, ByVal pRequireBirthdate As String, _
  ByVal pUseI9Default As String, ByVal pUsePayFreqDefault As String, ByVal pSupervisors As String, _
  ByVal pOrgLevel1 As String, ByVal pOrgLevel2 As String, ByVal pOrgLevel3 As String, _
  ByVal pOrgLevel4 As String, ByVal pOrgLevel5 As String, pOrgLevel1Req As String, _
  ByVal pOrgLevel2Req As String, ByVal pOrgLevel3Req As String, ByVal pOrgLevel4Req As String, _
  ByVal pOrgLevel5Req As String, ByVal pCon As SqlConnection, ByRef pErrorMessage As String)

        Try

            ' The command is bound to pCon, which must already be open. No Transaction is set on
            ' it, so it cannot run while pCon has a pending local transaction.
            Dim mycmd1 As New SqlCommand
            With mycmd1
                .Connection = pCon
                .CommandType = CommandType.Text
                ' The column list and the values list must stay in the same order, because INSERT
                ' pairs them by position. Each @name in the values list also needs a matching
                ' AddWithValue below, or the server rejects the statement as using an undeclared
                ' variable.
                .CommandText = "insert setupabra(abradsn,enabled,payroll,abraversion, sqlserver, sqldbase,sqluserid, sqlpassword,p_misc1, p_misc2, p_misc3," _
                & "p_misc4, p_jmisc1,p_jmisc2, p_jmisc3,p_jmisc4, advancedsql,capall, incbenefits,inctaxes,incdeductions, WebAPIURL,WebAPIAuth,adjustsenioritydate,showeeoinfo,requiremaritalstatus,requirebirthdate,usei9default,usepayfreqdefault,supervisors" _
                & ",orglevel1,orglevel2,orglevel3,orglevel4,orglevel5,orglevel1req,orglevel2req,orglevel3req,orglevel4req,orglevel5req)" _
                & " values(@abradsn,@enabled,@payroll,@abraversion, @sqlserver, @sqldbase,@sqluserid, @sqlpassword,@p_misc1, @p_misc2, @p_misc3," _
                & "@p_misc4, @p_jmisc1,@p_jmisc2, @p_jmisc3,@p_jmisc4, @advancedsql,@capall, @incbenefits,@inctaxes,@incdeductions, @WebAPIURL,@WebAPIAuth,@adjustsenioritydate,@showeeoinfo,@requiremaritalstatus,@requirebirthdate,@usei9default,@usepayfreqdefault,@supervisors" _
                & ",@orglevel1,@orglevel2,@orglevel3,@orglevel4,@orglevel5,@orglevel1req,@orglevel2req,@orglevel3req,@orglevel4req,@orglevel5req)"

                ' AddWithValue infers the parameter type from the argument, so every value is sent
                ' as a string. For any column that is not character-typed the server must convert
                ' it, and a value that fails conversion aborts the whole insert, which then lands
                ' in pErrorMessage.
                .Parameters.AddWithValue("@abradsn", pDSN)
                .Parameters.AddWithValue("@enabled", pEnabled)
                .Parameters.AddWithValue("@payroll", pPayroll)
                .Parameters.AddWithValue("@abraversion", pVersion)
                .Parameters.AddWithValue("@sqlserver", pSQLServer)
                .Parameters.AddWithValue("@sqldbase", pSQLDbase)
                .Parameters.AddWithValue("@sqluserid", pSQLUserID)
                .Parameters.AddWithValue("@sqlpassword", pSQLPassword)
                .Parameters.AddWithValue("@p_misc1", pMisc1)
                .Parameters.AddWithValue("@p_misc2", pMisc2)
                .Parameters.AddWithValue("@p_misc3", pMisc3)
                .Parameters.AddWithValue("@p_misc4", pMisc4)
                .Parameters.AddWithValue("@p_jmisc1", pJMisc1)
                .Parameters.AddWithValue("@p_jmisc2", pJMisc2)
                .Parameters.AddWithValue("@p_jmisc3", pJMisc3)
                .Parameters.AddWithValue("@p_jmisc4", pJMisc4)
                .Parameters.AddWithValue("@advancedsql", pAdv)
                .Parameters.AddWithValue("@capall", pCap)
                .Parameters.AddWithValue("@incbenefits", pIncBenefits)
                .Parameters.AddWithValue("@inctaxes", pIncTaxes)
                .Parameters.AddWithValue("@incdeductions", pIncDeductions)
                .Parameters.AddWithValue("@WebAPIURL", pAPIURL)
                .Parameters.AddWithValue("@WebAPIAuth", pWebAPIAuth)
                .Parameters.AddWithValue("@adjustsenioritydate", pAdjustSeniorityDate)
                .Parameters.AddWithValue("@showeeoinfo", pShowEEOInfo)
                .Parameters.AddWithValue("@requiremaritalstatus", pRequireMaritalStatus)
                .Parameters.AddWithValue("@requirebirthdate", pRequireBirthdate)
                .Parameters.AddWithValue("@usei9default", pUseI9Default)
                .Parameters.AddWithValue("@usepayfreqdefault", pUsePayFreqDefault)
                .Parameters.AddWithValue("@supervisors", pSupervisors)
                .Parameters.AddWithValue("@orglevel1", pOrgLevel1)
                .Parameters.AddWithValue("@orglevel2", pOrgLevel2)
                .Parameters.AddWithValue("@orglevel3", pOrgLevel3)
                .Parameters.AddWithValue("@orglevel4", pOrgLevel4)
                .Parameters.AddWithValue("@orglevel5", pOrgLevel5)
                .Parameters.AddWithValue("@orglevel1req", pOrgLevel1Req)
                .Parameters.AddWithValue("@orglevel2req", pOrgLevel2Req)
                .Parameters.AddWithValue("@orglevel3req", pOrgLevel3Req)
                .Parameters.AddWithValue("@orglevel4req", pOrgLevel4Req)
                .Parameters.AddWithValue("@orglevel5req", pOrgLevel5Req)

                ' The affected-row count returned here is discarded, so the caller's only signal
                ' is whether pErrorMessage changed.
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
            ' Any exception raised inside the Try, from a closed connection to a constraint
            ' violation, is caught and passed to FixEx, so the method does not throw to its caller
            ' for those failures.
            pErrorMessage = FixEx(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Overwrites the stored settings with the same 40 values the insert takes, except that
    ''' pUpdatePassword decides whether the sqlpassword column is touched. Errors are reported
    ''' through pErrorMessage in the same way as the insert.
    ''' </summary>
    Public Shared Sub SetupAbraUpdate(ByVal pDSN As String, ByVal pEnabled As String, ByVal pPayroll As String, ByVal pVersion As String, _
    ByVal pSQLServer As String, ByVal pSQLDbase As String, ByVal pSQLUserID As String, ByVal pSQLPassword As String, _
    ByVal pMisc1 As String, ByVal pMisc2 As String, ByVal pMisc3 As String, _
    ByVal pMisc4 As String, ByVal pJMisc1 As String, ByVal pJMisc2 As String, ByVal pJMisc3 As String, _
    ByVal pJMisc4 As String, ByVal pAdv As String, ByVal pCap As String, ByVal pIncBenefits As String, _
    ByVal pIncTaxes As String, ByVal pIncDeductions As String, ByVal pAPIURL As String, ByVal pWebAPIAuth As String, ByVal pAdjustSeniorityDate As String, _
    ByVal pShowEEOInfo As String, ByVal pRequireMaritalStatus As String, ByVal pRequireBirthdate As String, _
  ByVal pUseI9Default As String, ByVal pUsePayFreqDefault As String, ByVal pSupervisors As String, _
    ByVal pOrgLevel1 As String, ByVal pOrgLevel2 As String, ByVal pOrgLevel3 As String, _
    ByVal pOrgLevel4 As String, ByVal pOrgLevel5 As String, pOrgLevel1Req As String, _
    ByVal pOrgLevel2Req As String, ByVal pOrgLevel3Req As String, ByVal pOrgLevel4Req As String, _
    ByVal pOrgLevel5Req As String, ByVal pUpdatePassword As Boolean, ByVal pCon As SqlConnection, ByRef pErrorMessage As String)

        Try

            Dim mycmd1 As New SqlCommand
            With mycmd1
                .Connection = pCon
                .CommandType = CommandType.Text
                ' Two statement texts exist because the password assignment and its parameter must
                ' appear together or not at all. With False the statement has 39 assignments and
                ' 39 parameters, and the stored password is kept. With True it has 40 of each. For
                ' example, saving with pUpdatePassword False leaves sqlpassword unchanged even if
                ' pSQLPassword is empty.
                If pUpdatePassword = True Then
                    ' Neither statement has a WHERE clause, so every row in setupabra receives
                    ' these values. With zero rows the update succeeds but changes nothing, and no
                    ' row is created.
                    .CommandText = "update setupabra set abradsn = @abradsn,enabled=@enabled,payroll=@payroll,abraversion=@abraversion, sqlserver=@sqlserver, sqldbase=@sqldbase,sqluserid=@sqluserid, sqlpassword=@sqlpassword," _
                    & "p_misc1=@p_misc1, p_misc2=@p_misc2, p_misc3=@p_misc3,p_misc4=@p_misc4, p_jmisc1=@p_jmisc1,p_jmisc2=@p_jmisc2, p_jmisc3=@p_jmisc3,p_jmisc4=@p_jmisc4, advancedsql=@advancedsql,capall=@capall, incbenefits=@incbenefits,inctaxes=@inctaxes,incdeductions=@incdeductions," _
                    & " WebAPIURL=@WebAPIURL,WebAPIAuth=@WebAPIAuth,adjustsenioritydate=@adjustsenioritydate,showeeoinfo=@showeeoinfo,requiremaritalstatus=@requiremaritalstatus,requirebirthdate=@requirebirthdate,usei9default=@usei9default,usepayfreqdefault=@usepayfreqdefault,supervisors=@supervisors," _
                    & " orglevel1=@orglevel1,orglevel2=@orglevel2,orglevel3=@orglevel3,orglevel4=@orglevel4,orglevel5=@orglevel5,orglevel1req=@orglevel1req,orglevel2req=@orglevel2req,orglevel3req=@orglevel3req,orglevel4req=@orglevel4req,orglevel5req=@orglevel5req"

                    ' SqlClient matches parameters by name, so adding @sqlpassword before the
                    ' shared parameters below does not disturb the binding.
                    .Parameters.AddWithValue("@sqlpassword", pSQLPassword)
                Else
                    ' Apart from leaving out sqlpassword, this text must keep the same assignments
                    ' as the one above. A column added to only one branch would be written only
                    ' when that branch is taken.
                    .CommandText = "update setupabra set abradsn = @abradsn,enabled=@enabled,payroll=@payroll,abraversion=@abraversion, sqlserver=@sqlserver, sqldbase=@sqldbase,sqluserid=@sqluserid, p_misc1=@p_misc1, " _
                    & "p_misc2=@p_misc2, p_misc3=@p_misc3,p_misc4=@p_misc4, p_jmisc1=@p_jmisc1,p_jmisc2=@p_jmisc2, p_jmisc3=@p_jmisc3,p_jmisc4=@p_jmisc4, advancedsql=@advancedsql,capall=@capall, incbenefits=@incbenefits,inctaxes=@inctaxes,incdeductions=@incdeductions," _
                    & " WebAPIURL=@WebAPIURL,WebAPIAuth=@WebAPIAuth,adjustsenioritydate=@adjustsenioritydate,showeeoinfo=@showeeoinfo,requiremaritalstatus=@requiremaritalstatus,requirebirthdate=@requirebirthdate,usei9default=@usei9default,usepayfreqdefault=@usepayfreqdefault," _
                    & "supervisors=@supervisors, orglevel1=@orglevel1,orglevel2=@orglevel2,orglevel3=@orglevel3,orglevel4=@orglevel4,orglevel5=@orglevel5," _
                    & "orglevel1req=@orglevel1req,orglevel2req=@orglevel2req,orglevel3req=@orglevel3req,orglevel4req=@orglevel4req,orglevel5req=@orglevel5req"
                End If
                ' These 39 parameters serve both statement texts. Every @name used in either
                ' branch, except @sqlpassword, must therefore be added here.
                .Parameters.AddWithValue("@abradsn", pDSN)
                .Parameters.AddWithValue("@enabled", pEnabled)
                .Parameters.AddWithValue("@payroll", pPayroll)
                .Parameters.AddWithValue("@abraversion", pVersion)
                .Parameters.AddWithValue("@sqlserver", pSQLServer)
                .Parameters.AddWithValue("@sqldbase", pSQLDbase)
                .Parameters.AddWithValue("@sqluserid", pSQLUserID)
                .Parameters.AddWithValue("@p_misc1", pMisc1)
                .Parameters.AddWithValue("@p_misc2", pMisc2)
                .Parameters.AddWithValue("@p_misc3", pMisc3)
                .Parameters.AddWithValue("@p_misc4", pMisc4)
                .Parameters.AddWithValue("@p_jmisc1", pJMisc1)
                .Parameters.AddWithValue("@p_jmisc2", pJMisc2)
                .Parameters.AddWithValue("@p_jmisc3", pJMisc3)
                .Parameters.AddWithValue("@p_jmisc4", pJMisc4)
                .Parameters.AddWithValue("@advancedsql", pAdv)
                .Parameters.AddWithValue("@capall", pCap)
                .Parameters.AddWithValue("@incbenefits", pIncBenefits)
                .Parameters.AddWithValue("@inctaxes", pIncTaxes)
                .Parameters.AddWithValue("@incdeductions", pIncDeductions)
                .Parameters.AddWithValue("@WebAPIURL", pAPIURL)
                .Parameters.AddWithValue("@WebAPIAuth", pWebAPIAuth)
                .Parameters.AddWithValue("@adjustsenioritydate", pAdjustSeniorityDate)
                .Parameters.AddWithValue("@showeeoinfo", pShowEEOInfo)
                .Parameters.AddWithValue("@requiremaritalstatus", pRequireMaritalStatus)
                .Parameters.AddWithValue("@requirebirthdate", pRequireBirthdate)
                .Parameters.AddWithValue("@usei9default", pUseI9Default)
                .Parameters.AddWithValue("@usepayfreqdefault", pUsePayFreqDefault)
                .Parameters.AddWithValue("@supervisors", pSupervisors)
                .Parameters.AddWithValue("@orglevel1", pOrgLevel1)
                .Parameters.AddWithValue("@orglevel2", pOrgLevel2)
                .Parameters.AddWithValue("@orglevel3", pOrgLevel3)
                .Parameters.AddWithValue("@orglevel4", pOrgLevel4)
                .Parameters.AddWithValue("@orglevel5", pOrgLevel5)
                .Parameters.AddWithValue("@orglevel1req", pOrgLevel1Req)
                .Parameters.AddWithValue("@orglevel2req", pOrgLevel2Req)
                .Parameters.AddWithValue("@orglevel3req", pOrgLevel3Req)
                .Parameters.AddWithValue("@orglevel4req", pOrgLevel4Req)
                .Parameters.AddWithValue("@orglevel5req", pOrgLevel5Req)

                ' The row count is discarded, so the caller cannot tell an update of an empty
                ' table from one that changed rows.
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
            pErrorMessage = FixEx(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Reads the settings into 31 ByRef outputs. It does not return the DSN, enabled flag, server,
    ''' database, user, password, web API values, or the advanced and cap flags, which only the
    ''' insert and update write. Unlike those two methods it has no Try block, so a database error
    ''' propagates to the caller.
    ''' </summary>
    Public Shared Sub SetupAbraGetFields(ByRef conCR As SqlConnection, ByRef Payroll As String, _
    ByRef AbraVersion As String, ByRef incBenefits As String, ByRef incTaxes As String, ByRef incDeductions As String, _
    ByRef incEarnings As String, ByRef M1Field As String, ByRef M2Field As String, ByRef M3Field As String, _
    ByRef M4Field As String, ByRef JM1Field As String, ByRef JM2Field As String, ByRef JM3Field As String, ByRef JM4Field As String, _
    ByRef AdjustSeniorityDate As String, ByRef ShowEEInfo As String, ByRef RequireMaritalStatus As String, _
    ByRef RequireBirthDate As String, ByRef Supervisors As String, ByRef OrgLevel1 As String, ByRef OrgLevel2 As String, ByRef OrgLevel3 As String, _
    ByRef OrgLevel4 As String, ByRef OrgLevel5 As String, ByRef OrgLevel1Req As String, _
    ByRef OrgLevel2Req As String, ByRef OrgLevel3Req As String, ByRef OrgLevel4Req As String, _
    ByRef OrgLevel5Req As String, ByRef UseI9Default As String, ByRef UsePayFreqDefault As String)


        ' The outputs below are not filled in select order; each is filled by passing a column
        ' name. Reordering this list changes nothing, but every name passed below must appear in
        ' it.
        Dim abraCmd As New SqlCommand("select payroll,abraversion,incbenefits,inctaxes,incdeductions,incearnings,P_MISC1,P_MISC2,P_MISC3,P_MISC4,P_JMISC1,P_JMISC2,P_JMISC3,P_JMISC4,AdjustSeniorityDate,ShowEEOInfo,RequireMaritalStatus," _
        & " RequireBirthdate,Supervisors,orglevel1,orglevel2,orglevel3,orglevel4,orglevel5, orglevel1req,orglevel2req,orglevel3req,orglevel4req,orglevel5req," _
        & " UseI9Default,UsePayFreqDefault from setupabra", conCR)
        ' conCR must be open, and no other reader may be active on it unless the connection allows
        ' multiple active result sets.
        Dim abraReader As SqlDataReader = abraCmd.ExecuteReader()
        With abraReader
            ' With an empty table the outputs keep the values the caller passed in, so callers
            ' should preset them to usable defaults.
            If .HasRows Then
                ' Only one row is read, and the SELECT has no ORDER BY. If several rows exist,
                ' which one supplies the values is up to the server.
                .Read()
                Payroll = FN(abraReader, "payroll")
                AbraVersion = FN(abraReader, "AbraVersion")
                incBenefits = FN(abraReader, "incbenefits")
                incTaxes = FN(abraReader, "inctaxes")
                incDeductions = FN(abraReader, "incdeductions")
                ' incearnings is read here but is written by neither method above, so its value
                ' comes from whatever set the row.
                incEarnings = FN(abraReader, "incearnings")
                AdjustSeniorityDate = FN(abraReader, "AdjustSeniorityDate")
                ' ShowEEInfo is fed from the ShowEEOInfo column, the same column the insert and
                ' update write as showeeoinfo.
                ShowEEInfo = FN(abraReader, "ShowEEOInfo")
                RequireMaritalStatus = FN(abraReader, "RequireMaritalStatus")
                RequireBirthDate = FN(abraReader, "RequireBirthDate")
                Supervisors = FN(abraReader, "Supervisors")
                OrgLevel1 = FN(abraReader, "OrgLevel1")
                OrgLevel2 = FN(abraReader, "OrgLevel2")
                OrgLevel3 = FN(abraReader, "OrgLevel3")
                OrgLevel4 = FN(abraReader, "OrgLevel4")
                OrgLevel5 = FN(abraReader, "OrgLevel5")
                OrgLevel1Req = FN(abraReader, "OrgLevel1req")
                OrgLevel2Req = FN(abraReader, "OrgLevel2req")
                OrgLevel3Req = FN(abraReader, "OrgLevel3req")
                OrgLevel4Req = FN(abraReader, "OrgLevel4req")
                OrgLevel5Req = FN(abraReader, "OrgLevel5req")
                UseI9Default = FN(abraReader, "UseI9Default")
                UsePayFreqDefault = FN(abraReader, "UsePayFreqDefault")
                M1Field = FN(abraReader, "P_MISC1")
                M2Field = FN(abraReader, "P_MISC2")
                M3Field = FN(abraReader, "P_MISC3")
                M4Field = FN(abraReader, "P_MISC4")
                JM1Field = FN(abraReader, "P_JMISC1")
                JM2Field = FN(abraReader, "P_JMISC2")
                JM3Field = FN(abraReader, "P_JMISC3")
                JM4Field = FN(abraReader, "P_JMISC4")
            End If
        End With

        ' Closing the reader frees conCR for the next command. This line is reached only when
        ' ExecuteReader and the reads above succeed.
        abraReader.Close()
    End Sub
End Class
