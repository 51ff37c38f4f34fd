Imports System.Data.SqlClient
Imports TSHAK.Components
Imports Telerik.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class AllCRFunctions


    ''' <summary>
    ''' Returns the length of the longest trimmed ddchoice stored for the question whose qseq
    ''' matches WhichSeq after trimming and upper-casing. A question with no rows gives 0. The
    ''' caller's connection must already be open, and the reader is closed before returning so the
    ''' connection can run its next command.
    ''' </summary>
    Public Shared Function InviteQDDMaxLength(ByVal WhichSeq As String, ByRef con As SqlConnection) As Integer
        Dim sCmd As SqlCommand
        Dim sRead As SqlDataReader
        Dim ReturnValue As Integer = 0
        sCmd = New SqlCommand("select * from invitequestionsdd where qseq=@QSeq order by ddchoice", con)
        sCmd.Parameters.AddWithValue("@QSeq", TU(WhichSeq))
        sRead = sCmd.ExecuteReader
        If sRead.HasRows Then
            While sRead.Read
                ' FN has already turned a null choice into an empty string, so it counts as length
                ' 0 and never raises the maximum.
                If Len(Trim(FN(sRead, "ddchoice"))) > ReturnValue Then ReturnValue = Len(Trim(FN(sRead, "ddchoice")))
            End While
        End If
        sRead.Close()

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Builds up to five recently used applicants for the user. The key is 1/seq, and the value is
    ''' the applicant's 'Last, First' name and its AppDetail.aspx link joined by '//'. The inner
    ''' join keeps only recent items of type 'A' that still have a matching applicant row. The user
    ''' id is compared trimmed and upper-cased on both sides.
    ''' </summary>
    Public Shared Function UserRecentApp(ByVal UserID As String, ByRef con As SqlConnection) As SortedList
        Dim sCmd As SqlCommand
        Dim sRead As SqlDataReader
        Dim ReturnList As New SortedList
        Dim WhichCnt As String = 0
        ' Rows arrive highest seq first, so the five rows kept are the five largest seq values.
        sCmd = New SqlCommand("select rtrim(a.lastname)+', '+rtrim(a.firstname) as fullname,a.applnum,r.seq from recentitems r inner join applicant a on r.applnum=a.applnum and r.itemtype='A' where rtrim(upper(r.userid))=@UserID order by r.seq desc", con)
        sCmd.Parameters.AddWithValue("@UserID", TU(UserID))
        sRead = sCmd.ExecuteReader
        If sRead.HasRows Then
            While sRead.Read
                ' WhichCnt counts the rows already added: values 0 through 4 let five rows in, and
                ' the sixth row ends the loop.
                If WhichCnt <= 4 Then
                    ' SortedList orders its keys ascending, and 1/seq reverses the seq order. For
                    ' example, seq 12 and seq 10 give keys 0.083 and 0.1, so seq 12 comes first.
                    ' Integer / yields a Double, so seq 0 gives an Infinity key that sorts last
                    ' rather than an error. Two rows with the same seq give the same key, and Add
                    ' then throws ArgumentException.
                    ReturnList.Add(1 / CInt(FN(sRead, "seq")), FN(sRead, "fullname") & "//AppDetail.aspx?applnum=" & FN(sRead, "applnum"))
                Else
                    Exit While
                End If
                WhichCnt += 1
            End While
        End If
        sRead.Close()

        Return ReturnList
    End Function
    ''' <summary>
    ''' Same shape as UserRecentApp, for requisitions: recent items of type 'R' are joined to
    ''' requisition by code. The value is 'code: description' plus a ReqDetail.aspx link after '//',
    ''' the key is 1/seq, and there are at most five entries.
    ''' </summary>
    Public Shared Function UserRecentReq(ByVal UserID As String, ByRef con As SqlConnection) As SortedList
        Dim sCmd As SqlCommand
        Dim sRead As SqlDataReader
        Dim ReturnList As New SortedList
        Dim WhichCnt As String = 0
        sCmd = New SqlCommand("select rtrim(req.code)+': '+rtrim(req.descr) as fullreq,req.code,r.seq from recentitems r inner join requisition req on r.reqcode=req.code and r.itemtype='R' where rtrim(upper(r.userid))=@UserID order by r.seq desc", con)
        sCmd.Parameters.AddWithValue("@UserID", TU(UserID))
        sRead = sCmd.ExecuteReader
        If sRead.HasRows Then
            While sRead.Read
                If WhichCnt <= 4 Then
                    ReturnList.Add(1 / CInt(FN(sRead, "seq")), FN(sRead, "fullreq") & "//ReqDetail.aspx?req=" & FN(sRead, "code"))
                Else
                    Exit While
                End If
                WhichCnt = WhichCnt + 1
            End While
        End If
        sRead.Close()
        Return ReturnList
    End Function
    ''' <summary>
    ''' Maps every userid in login to its username, over a connection opened here from ConString
    ''' rather than the caller's.
    ''' </summary>
    Public Shared Function UserNameHT(ByVal ConString As String) As Hashtable
        Dim sCmd As SqlCommand
        Dim sCon As SqlConnection
        Dim sRead As SqlDataReader
        Dim WhichCnt As Integer = 0
        Dim ReturnHT As New Hashtable
        sCon = New SqlConnection(ConString)
        sCon.Open()
        sCmd = New SqlCommand("select userid,username from login order by username", sCon)
        ' CloseConnection ties the connection's life to the reader, so the sRead.Close below also
        ' closes sCon.
        sRead = sCmd.ExecuteReader(CommandBehavior.CloseConnection)
        If sRead.HasRows Then
            While sRead.Read
                ' Rows come ordered by username and only the first row per userid is stored, so
                ' with duplicate userids the alphabetically first username wins. Hashtable keys
                ' are case-sensitive, so ids that differ only in case stay separate entries.
                If ReturnHT.Contains(FN(sRead, "userid")) = False Then ReturnHT.Add(FN(sRead, "userid"), FN(sRead, "username"))
            End While
        End If
        sRead.Close()

        Return ReturnHT
    End Function
    ''' <summary>
    ''' Same userid-to-username map as UserNameHT, but read over the caller's connection, which must
    ''' already be open and is left open.
    ''' </summary>
    Public Shared Function UserNameHTCon(ByRef con As SqlConnection) As Hashtable
        Dim sCmd As SqlCommand
        Dim sRead As SqlDataReader
        Dim WhichCnt As Integer = 0
        Dim ReturnHT As New Hashtable
        sCmd = New SqlCommand("select userid,username from login order by username", con)
        sRead = sCmd.ExecuteReader
        If sRead.HasRows Then
            While sRead.Read
                If ReturnHT.Contains(FN(sRead, "userid")) = False Then ReturnHT.Add(FN(sRead, "userid"), FN(sRead, "username"))
            End While
        End If
        sRead.Close()
        Return ReturnHT
    End Function
    ''' <summary>
    ''' Returns code-to-description pairs from codetables for wtable 'ST', the same result CodeHTCon
    ''' gives for WhichTable 'ST'.
    ''' </summary>
    Public Shared Function AppStatusHT(ByRef con As SqlConnection) As Hashtable
        Dim sCmd As SqlCommand
        Dim sRead As SqlDataReader
        Dim WhichCnt As Integer = 0
        Dim ReturnHT As New Hashtable
        sCmd = New SqlCommand("select code,descr from codetables where wtable='ST' order by code", con)
        sRead = sCmd.ExecuteReader
        If sRead.HasRows Then
            While sRead.Read
                If ReturnHT.Contains(FN(sRead, "code")) = False Then ReturnHT.Add(FN(sRead, "code"), FN(sRead, "descr"))
            End While
        End If
        sRead.Close()
        Return ReturnHT
    End Function

    ''' <summary>
    ''' Loads the setup and setupsystem rows, plus one small select per other setup table, into a
    ''' single DataSet with one named DataTable per query. Readers of the DataSet look up the names
    ''' given to Fill, not the SQL table names, and several of these differ. For example,
    ''' gcsdefaults becomes SetupGCS and setupvendorportal becomes SetupVP.
    ''' </summary>
    Public Shared Function SetupCacheCon(ByRef con1 As SqlConnection) As DataSet
        Dim mySQLSet As New SqlCommand("select * from setup", con1)
        Dim mySQLSetSystem As New SqlCommand("select * from setupsystem", con1)
        Dim mySQLSetABRA As New SqlCommand("select enabled,abraversion,payroll from setupabra", con1)
        Dim mySQLSetHA As New SqlCommand("select haenabled,sovrencode from setupha", con1)
        Dim mySQLSetCB As New SqlCommand("select careerbuilderenabled from setupcareerbuilder", con1)
        Dim mySQLSetHJ As New SqlCommand("select hjenabled from setuphj", con1)
        Dim mySQLSetHRO As New SqlCommand("select enabled from setuphroffice", con1)
        Dim mySQLSetHRXML As New SqlCommand("select enabled from setuphrxml", con1)
        Dim mySQLSetDice As New SqlCommand("select diceenabled from setupdice", con1)
        Dim mySQLSetMonster As New SqlCommand("select monsterenabled from setupmonster", con1)
        Dim mySQLSetADP As New SqlCommand("select enabled from setupadp", con1)
        Dim mySQLSetVision As New SqlCommand("select enabled from setupvision", con1)
        Dim mySQLSetEQuest As New SqlCommand("select enabled from setupequest", con1)
        Dim mySQLSetGCS As New SqlCommand("select enabled from gcsdefaults", con1)
        Dim mySQLSetVP As New SqlCommand("select enabled from setupvendorportal", con1)
        Dim mySQLSetNHP As New SqlCommand("select enabled from setupnhp", con1)
        Dim mySQLSetEBI As New SqlCommand("select enabled from setupebi", con1)
        Dim mySQLSetEmpRef As New SqlCommand("select enabled from setupempref", con1)
        Dim mySQLSetGP As New SqlCommand("select enabled from greatplainssetup", con1)
        Dim mySQLSetCP As New SqlCommand("select enabled from deltekCostPointDefaults", con1)
        Dim mySQLTalentFilter As New SqlCommand("select enabled from setuptalentfilter", con1)
        Dim mySQLSetMIP As New SqlCommand("select enabled from setupmip", con1)
        Dim mySQLSetInfolink As New SqlCommand("select partnerid,companyid,userid,password from setupinfolink", con1)
        Dim mySQLSetUBS As New SqlCommand("select enabled from setupubs", con1)
        Dim mySQLSetLinkedIn As New SqlCommand("select enabled from setuplinkedin", con1)
        Dim mySQLSetFaceBook As New SqlCommand("select enabled from setupfacebook", con1)
        Dim mySQLSetBroadbean As New SqlCommand("select enabled from setupBroadbean", con1)
        Dim mySQLSetAccessPI As New SqlCommand("select enabled from setupAccessPI", con1)
        Dim mySetupSetAdap As New SqlDataAdapter
        Dim mySetupSystemSetAdap As New SqlDataAdapter
        Dim mySetupABRASetAdap As New SqlDataAdapter
        Dim mySetupHASetAdap As New SqlDataAdapter
        Dim mySetupCBSetAdap As New SqlDataAdapter
        Dim mySetupHJSetAdap As New SqlDataAdapter
        Dim mySetupHROSetAdap As New SqlDataAdapter
        Dim mySetupHRXMLSetAdap As New SqlDataAdapter
        Dim mySetupDiceSetAdap As New SqlDataAdapter
        Dim mySetupMonsterSetAdap As New SqlDataAdapter
        Dim mySetupADPSetAdap As New SqlDataAdapter
        Dim mySetupVisionSetAdap As New SqlDataAdapter
        Dim mySetupEQuestSetAdap As New SqlDataAdapter
        Dim mySetupGCSSetAdap As New SqlDataAdapter
        Dim mySetupVPSetAdap As New SqlDataAdapter
        Dim mySetupNHPSetAdap As New SqlDataAdapter
        Dim mySetupEBISetAdap As New SqlDataAdapter
        Dim mySetupEmpRefSetAdap As New SqlDataAdapter
        Dim mySetupGPSetAdap As New SqlDataAdapter
        Dim mySetupCPSetAdap As New SqlDataAdapter
        Dim mySetupTalentFilterSetAdap As New SqlDataAdapter
        Dim mySetupMIPSetAdap As New SqlDataAdapter
        Dim mySetupinfolinkSetAdap As New SqlDataAdapter
        Dim mySetupUBSSetAdap As New SqlDataAdapter
        Dim mySetupLinkedInSetAdap As New SqlDataAdapter
        Dim mySetupFaceBookSetAdap As New SqlDataAdapter
        Dim mySetupBroadbeanSetAdap As New SqlDataAdapter
        Dim mySetupAccessPISetAdap As New SqlDataAdapter

        mySetupSetAdap.SelectCommand = mySQLSet
        mySetupSystemSetAdap.SelectCommand = mySQLSetSystem
        mySetupABRASetAdap.SelectCommand = mySQLSetABRA
        mySetupHASetAdap.SelectCommand = mySQLSetHA
        mySetupCBSetAdap.SelectCommand = mySQLSetCB
        mySetupHJSetAdap.SelectCommand = mySQLSetHJ
        mySetupHROSetAdap.SelectCommand = mySQLSetHRO
        mySetupHRXMLSetAdap.SelectCommand = mySQLSetHRXML
        mySetupDiceSetAdap.SelectCommand = mySQLSetDice
        mySetupMonsterSetAdap.SelectCommand = mySQLSetMonster
        mySetupADPSetAdap.SelectCommand = mySQLSetADP
        mySetupVisionSetAdap.SelectCommand = mySQLSetVision
        mySetupEQuestSetAdap.SelectCommand = mySQLSetEQuest
        mySetupGCSSetAdap.SelectCommand = mySQLSetGCS
        mySetupVPSetAdap.SelectCommand = mySQLSetVP
        mySetupNHPSetAdap.SelectCommand = mySQLSetNHP
        mySetupEBISetAdap.SelectCommand = mySQLSetEBI
        mySetupEmpRefSetAdap.SelectCommand = mySQLSetEmpRef
        mySetupGPSetAdap.SelectCommand = mySQLSetGP
        mySetupCPSetAdap.SelectCommand = mySQLSetCP
        mySetupTalentFilterSetAdap.SelectCommand = mySQLTalentFilter
        mySetupMIPSetAdap.SelectCommand = mySQLSetMIP
        mySetupinfolinkSetAdap.SelectCommand = mySQLSetInfolink
        mySetupUBSSetAdap.SelectCommand = mySQLSetUBS
        mySetupLinkedInSetAdap.SelectCommand = mySQLSetLinkedIn
        mySetupFaceBookSetAdap.SelectCommand = mySQLSetFaceBook
        mySetupBroadbeanSetAdap.SelectCommand = mySQLSetBroadbean
        mySetupAccessPISetAdap.SelectCommand = mySQLSetAccessPI

        ' A DataAdapter opens a closed connection for its Fill and closes it again, and leaves an
        ' already open one open, so con1 may be passed in either state. If any select fails, for
        ' example because its table is absent, Fill throws and no DataSet is returned.
        Dim myReturn As New DataSet
        ' The fill order differs from the declaration order but has no effect, since each Fill
        ' adds its own named table.
        mySetupSetAdap.Fill(myReturn, "Setup")
        mySetupSystemSetAdap.Fill(myReturn, "SetupSystem")
        mySetupHJSetAdap.Fill(myReturn, "SetupHJ")
        mySetupHROSetAdap.Fill(myReturn, "SetupHRO")
        mySetupHRXMLSetAdap.Fill(myReturn, "SetupHRXML")
        mySetupDiceSetAdap.Fill(myReturn, "SetupDice")
        mySetupMonsterSetAdap.Fill(myReturn, "SetupMonster")
        mySetupABRASetAdap.Fill(myReturn, "SetupAbra")
        mySetupHASetAdap.Fill(myReturn, "SetupHA")
        mySetupCBSetAdap.Fill(myReturn, "SetupCB")
        mySetupADPSetAdap.Fill(myReturn, "SetupADP")
        mySetupVisionSetAdap.Fill(myReturn, "SetupVision")
        mySetupEQuestSetAdap.Fill(myReturn, "SetupEQuest")
        mySetupGCSSetAdap.Fill(myReturn, "SetupGCS")
        mySetupVPSetAdap.Fill(myReturn, "SetupVP")
        mySetupNHPSetAdap.Fill(myReturn, "SetupNHP")
        mySetupEBISetAdap.Fill(myReturn, "SetupEBI")
        mySetupEmpRefSetAdap.Fill(myReturn, "SetupEmpRef")
        mySetupGPSetAdap.Fill(myReturn, "SetupGP")
        mySetupCPSetAdap.Fill(myReturn, "SetupCP")
        mySetupTalentFilterSetAdap.Fill(myReturn, "SetupTalentFilter")
        mySetupMIPSetAdap.Fill(myReturn, "Setupmip")
        mySetupinfolinkSetAdap.Fill(myReturn, "Setupinfolink")
        mySetupUBSSetAdap.Fill(myReturn, "SetupUBS")
        mySetupLinkedInSetAdap.Fill(myReturn, "SetupLinkedIn")
        mySetupFaceBookSetAdap.Fill(myReturn, "SetupFacebook")
        mySetupBroadbeanSetAdap.Fill(myReturn, "SetupBroadbean")
        mySetupAccessPISetAdap.Fill(myReturn, "SetupAccessPI")
        Return myReturn
    End Function
    ''' <summary>
    ''' Returns two tables for one user. 'Sec' holds the login row joined to its login group's
    ''' permission columns. 'Link' holds the links granted to the user through linksecurity, ordered
    ''' by link name. The user id is matched upper-cased and trimmed on both sides. An unknown user
    ''' gives zero rows in both tables, and a login whose logingroup has no matching group row gives
    ''' no 'Sec' row.
    ''' </summary>
    Public Shared Function MakeUserDSCon(ByVal WhichUser As String, ByRef con As SqlConnection) As DataSet
        Dim mySQLs As New SqlCommand("select l.search1,l.search2,l.search3,l.search4,l.search5,l.search6,l.memreqassapps,l.fav1,l.fav2,l.fav3,l.fav4,l.fav5,l.fav6,l.fav7,l.req1,l.req2,l.req3,l.req4,l.req5,l.req6,l.evaluator,l.userid,l.username,l.initials,l.pwd,l.email,l.reqdef,l.homepage,l.homepagedefaults,l.recruiter,l.hiringmanager,l.resumenewwindow,l.resumeheader,l.appfindrange,l.appfindsort,l.appfindstatus,l.admin,l.otherinbox,l.searchtype, l.availreqs,l.advapp,l.forcechange,l.disabled,l.availreqsadvcrit,l.availappsadvcrit,l.availreqsorg1,l.availreqsorg2,l.availreqsorg3,l.availreqsorg4,l.availreqsorg5, l.availappnotes,l.availreqnotes, l.memory, l.appsecall, l.appsecreq, l.appsecinvite, l.appsecroute, l.appsecoffer, l.reqsecall,l.reqsecrec,l.reqsechm, l.aapage1,l.aapage2,l.aapage3,l.reqsecapprover, l.reqseccreated,l.appnotesoffer,l.appnotesroute,l.appnotesinvite, lg.appdemo,lg.apphistory,lg.appeeo,lg.appeducation,lg.appskills,lg.appemployers,lg.approuting,lg.appinvites,lg.appnotes, lg.reqsg, lg.appmisc,lg.addapp,lg.mainreq,lg.reqcosts,lg.reqskills,lg.reqedu,lg.reqnotes,lg.reqmisc,lg.addreq,lg.copyreq,lg.deletereq,lg.reqapprovals,lg.appstatuschange,lg.assignedreqs,lg.appofferletters,lg.appreports,lg.appreportsaap,lg.reqreports,lg.deleteapp,lg.changereqcode,lg.reqhistory,lg.importapp,lg.reqchangestatus,lg.appreferences, lg.rrdash,lg.todo,lg.helpfeedback,lg.helpcentral,lg.helpodt,lg.helpts,lg.helpmanuals,lg.helpnewsletters,lg.helpabout,lg.employeereferral,lg.rrview,lg.datadictionary,lg.rrdesign, lg.appforms,lg.reqforms,lg.printapp, lg.reqjd, lg.appresume,lg.exportappdata,lg.exportreqdata,lg.appcorr,lg.appdesiredsal,lg.reqquestions,lg.reqsalrange,lg.securityclearance,lg.militaryhistory,lg.appapplication,lg.assignedapps" &
  " from login l, logingroup lg where l.logingroup=lg.groupname and rtrim(upper(l.userid))=@Q1", con)
        Dim myParam As SqlParameter
        ' Each command gets its own SqlParameter object, because one parameter instance can belong
        ' to only one command's collection; hence the separate myLinkParam below.
        myParam = New SqlParameter("@Q1", SqlDbType.VarChar)
        myParam.Value = TU(WhichUser)
        mySQLs.Parameters.Add(myParam)

        Dim mySQLL As New SqlCommand("select l.linkname,l.location,l.link,l.newwindow,u.userid from links l, linksecurity u where l.seq=u.linkseq and rtrim(upper(u.userid))=@Q1 order by l.linkname", con)
        Dim myLinkParam As SqlParameter
        myLinkParam = New SqlParameter("@Q1", SqlDbType.VarChar)
        myLinkParam.Value = TU(WhichUser)
        mySQLL.Parameters.Add(myLinkParam)

        Dim mySQLsAdap As New SqlDataAdapter
        Dim mySQLLAdap As New SqlDataAdapter

        mySQLsAdap.SelectCommand = mySQLs
        mySQLLAdap.SelectCommand = mySQLL

        Dim myReturn As New DataSet
        mySQLsAdap.Fill(myReturn, "Sec")
        mySQLLAdap.Fill(myReturn, "Link")

        Return myReturn

    End Function

    ''' <summary>
    ''' Returns code-to-description pairs from codetables for the given wtable, which is upper-cased
    ''' and trimmed first. An unknown table gives an empty Hashtable, and a duplicate code keeps the
    ''' first description read in code order.
    ''' </summary>
    Public Shared Function CodeHTCon(ByVal WhichTable As String, ByRef con As SqlConnection) As Hashtable
        Dim sCmd As SqlCommand
        Dim sRead As SqlDataReader
        Dim WhichCnt As Integer = 0
        Dim ReturnHT As New Hashtable
        sCmd = New SqlCommand("select code,descr from codetables where wtable=@WTable order by code", con)
        sCmd.Parameters.AddWithValue("@WTable", TU(WhichTable))
        sRead = sCmd.ExecuteReader
        If sRead.HasRows Then
            While sRead.Read
                If ReturnHT.Contains(FN(sRead, "code")) = False Then ReturnHT.Add(FN(sRead, "code"), FN(sRead, "descr"))
            End While
        End If
        sRead.Close()

        Return ReturnHT
    End Function
    ''' <summary>
    ''' Trimmed text of a field: "" for null and for SQL Server's empty dates (1/1/1900, 12/30/1899,
    ''' a bare 12:00:00 AM). Line breaks stay, since callers turn them into &lt;BR&gt;.
    ''' </summary>
    Public Shared Function FN(ByVal WhichRecord As System.Data.IDataRecord, ByVal WhichField As String) As String
        ' GetOrdinal throws if the field is not in the result set, so a misspelled name fails here
        ' instead of returning an empty string.
        If WhichRecord.IsDBNull(WhichRecord.GetOrdinal(WhichField)) Then Return ""
        Return BlankEmptyDate(Trim(WhichRecord(WhichField)))
    End Function
    Public Shared Function FN(ByVal WhichRecord As System.Data.DataRow, ByVal WhichField As String) As String
        ' Trim converts the column value through its string form, so dates and numbers come back
        ' as text formatted by the current culture.
        If IsDBNull(WhichRecord(WhichField)) Then Return ""
        Return BlankEmptyDate(Trim(WhichRecord(WhichField)))
    End Function
    ''' <summary>
    ''' Only whole-string matches are blanked, so a value with a time part, such as '1/1/1900
    ''' 3:00:00 PM', is returned as is.
    ''' </summary>
    Private Shared Function BlankEmptyDate(ByVal TempField As String) As String
        If TempField = "1/1/1900" Or TempField = "01/01/1900" Or TempField = "12/30/1899" Or TempField = "12:00:00 AM" Then
            Return ""
        End If
        Return TempField
    End Function
    ''' <summary>
    ''' Parameters compared against rtrim(upper(...)) columns in these queries pass through this
    ''' function, so both sides compare in the same form.
    ''' </summary>
    Public Shared Function TU(ByVal WhichString As String) As String
        Return Trim(UCase(WhichString))
    End Function
    ''' <summary>Wraps the trimmed list in the delimiter, e.g. BE("a,b", ",") gives ",a,b,".</summary>
    Public Shared Function BE(ByVal WhichField As String, ByVal WhichChar As String) As String
        ' The delimiter is trimmed too, so an all-space WhichChar leaves the value unwrapped. An
        ' empty field with ',' becomes a single ',', because the comma added at the front already
        ' satisfies the end check.
        Dim TempField As String = Trim(WhichField)
        If Len(Trim(WhichChar)) > 0 Then
            If Left(TempField, 1) <> Trim(WhichChar) Then TempField = Trim(WhichChar) & TempField
            If Right(TempField, 1) <> Trim(WhichChar) Then TempField = TempField & Trim(WhichChar)
        End If
        Return TempField
    End Function
    ''' <summary>Doubles the apostrophes of a value that goes inside '...' in SQL text.</summary>
    Public Shared Function FQ(ByVal WhichValue As String) As String
        Return Replace(WhichValue, "'", "''")
    End Function
    ''' <summary>
    ''' Counts commas by how much the string shrinks when they are removed: 'a,b,,c' is 6 long and
    ''' 'abc' is 3, giving 3.
    ''' </summary>
    Public Shared Function CountCommas(ByVal WhichString As String) As Integer
        Return Len(WhichString) - Len(Replace(WhichString, ",", ""))
    End Function
    ''' <summary>
    ''' Cleans a money or number entry into text for SQL. Commas and dollar signs are removed, so
    ''' '$1,250.50' gives '1250.50'. Blank or non-numeric input such as 'n/a' gives '0'.
    ''' </summary>
    Public Shared Function FBN(ByVal WhichValue As String) As String
        If Len(Trim(WhichValue)) = 0 Then
            Return "0"
        Else
            Dim myReplace As String = Replace(Replace(Trim(WhichValue), ",", ""), "$", "")
            If IsNumeric(myReplace) Then
                Return myReplace
            Else
                Return "0"
            End If

        End If
    End Function
    ''' <summary>
    ''' Produces a SQL date operand. Text that IsDate accepts is returned trimmed inside single
    ''' quotes. Blank or unparsable text gives the unquoted word null, so either result can be
    ''' placed directly in SQL text.
    ''' </summary>
    Public Shared Function FBD(ByVal WhichValue As String) As String
        If Len(Trim(WhichValue)) = 0 Then
            Return "null"
        Else
            If IsDate(WhichValue) Then
                Return "'" & Trim(WhichValue) & "'"
            Else
                Return "null"
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the checkbox state as 'Y' or 'N' flag text.
    ''' </summary>
    Public Shared Function FixCheckBox(ByVal WhichBox As CheckBox) As String
        If WhichBox.Checked Then
            Return "Y"
        Else
            Return "N"
        End If
    End Function
    ''' <summary>
    ''' The length tests use the trimmed value: '5551234567' (10 characters) gives '(555) 123-4567',
    ''' and '5551234' (7 characters) gives '555-1234'. Any other length is returned as entered, and
    ''' blank input gives ''. Characters are not checked, so only the length decides the format.
    ''' </summary>
    Public Shared Function FixPhone(ByVal Phone As String) As String
        If Len(Trim(Phone)) > 0 Then
            If Len(Trim(Phone)) = 10 Then
                Return "(" & Left(Phone, 3) & ") " & Mid(Phone, 4, 3) & "-" & Right(Phone, 4)
            ElseIf Len(Trim(Phone)) = 7 Then
                Return Left(Phone, 3) & "-" & Right(Phone, 4)
            Else
                Return Phone
            End If
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Nine characters are split 3-2-4, so '123456789' becomes '123-45-6789'. Other lengths are
    ''' returned unchanged, and blank input gives ''.
    ''' </summary>
    Public Shared Function FixSSN(ByVal SSN As String) As String
        If Len(Trim(SSN)) > 0 Then
            If Len(Trim(SSN)) = 9 Then
                Return Left(SSN, 3) & "-" & Mid(SSN, 4, 2) & "-" & Right(SSN, 4)
            Else
                Return SSN
            End If
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Builds an HTML fragment from three parts: the base exception's text (type, message and stack
    ''' trace), the exception's own message, and the inner exception's message. In each part CR/LF
    ''' becomes &lt;BR&gt;. Each part has its own Try, so when InnerException is Nothing the
    ''' resulting NullReferenceException only drops the last part.
    ''' </summary>
    Public Shared Function FixEx(ByVal WhichX As Exception) As String
        Dim myReturn As String = ""
        Try
            myReturn += Replace(WhichX.GetBaseException.ToString, ControlChars.CrLf, "<BR>")
        Catch ex As Exception
            'nada
        End Try
        Try
            myReturn += "<BR>" & Replace(WhichX.Message.ToString, ControlChars.CrLf, "<BR>")
        Catch ex As Exception
            'nada
        End Try
        Try
            myReturn += "<BR>" & Replace(WhichX.InnerException.Message.ToString, ControlChars.CrLf, "<BR>")
        Catch ex As Exception
            'nada
        End Try
        Return myReturn
    End Function
    ''' <summary>
    ''' Keeps, in order, each character for which IsNumeric is true. For example, 'A1B2' gives '12',
    ''' and blank input gives ''.
    ''' </summary>
    Public Shared Function AllNumeric(ByVal xString As String) As String
        Dim myReturn As String = ""
        If Len(Trim(xString)) > 0 Then
            Dim i As Integer
            For i = 1 To Len(xString)
                If IsNumeric(Mid(xString, i, 1)) Then myReturn = myReturn & Mid(xString, i, 1)
            Next
        End If
        Return myReturn
    End Function
    ''' <summary>
    ''' Keeps, in order, each character that HasValidCharacters accepts against the ASCII upper- and
    ''' lower-case alphabet; blank input gives ''.
    ''' </summary>
    Public Shared Function AllLetters(ByVal xString As String) As String
        Dim myReturn As String = ""
        If Len(Trim(xString)) > 0 Then
            Dim i As Integer
            For i = 1 To Len(xString)
                If HasValidCharacters(Mid(xString, i, 1), "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ") Then myReturn = myReturn & Mid(xString, i, 1)
            Next
        End If
        Return myReturn
    End Function
    ''' <summary>
    ''' Cuts to WhichLength characters after trimming, but only when the trimmed text is longer.
    ''' 'abcdef' with 3 gives 'abc'. '  ab  ' with 3 is returned with its spaces, since its trimmed
    ''' length of 2 does not exceed 3.
    ''' </summary>
    Public Shared Function FL(ByVal WhichString As String, ByVal WhichLength As Integer) As String
        If Len(Trim(WhichString)) > WhichLength Then
            Return Left(Trim(WhichString), WhichLength)
        Else
            Return WhichString
        End If
    End Function
    ''' <summary>
    ''' Left-pads the trimmed value with zeros up to HowMany characters, so '42' with 5 gives
    ''' '00042'. A HowMany of 0, or a value already at least HowMany long, returns the trimmed value
    ''' unchanged. The loop always ends, because it runs only when HowMany exceeds the trimmed
    ''' length.
    ''' </summary>
    Public Shared Function ZeroPad(ByVal WhichString As String, ByVal HowMany As Integer)
        'HowMany is total allowed
        Dim myReturn As String = Trim(WhichString)
        If HowMany = 0 Then
            Return myReturn
        Else
            If HowMany > Len(Trim(WhichString)) Then
                While Not Len(Trim(myReturn)) = HowMany
                    myReturn = "0" & myReturn
                End While
                Return myReturn
            Else
                Return Trim(WhichString)
            End If
        End If
    End Function
    ''' <summary>
    ''' Encodes text as digits. The text is reversed, and for the character at 1-based position i of
    ''' the reversed text it emits LettertoNumber of that character plus 4*i. That number is
    ''' preceded by one random digit (7, 8 or 9) when the character is A, E, I, O, U, L, S, T, M or
    ''' B in either case. UnScramble undoes this by skipping the prefix digit, subtracting 4*k and
    ''' reversing again.
    ''' </summary>
    Public Shared Function Scramble(ByVal WhichText As String) As String
        Dim myText As String = WhichText
        Dim myScrambled As String = ""
        myText = StrReverse(myText)
        Dim i As Integer
        Dim myAlpha As String
        Dim myANum As Integer
        For i = 1 To Len(myText)
            If TU(Mid(myText, i, 1)) = "A" Or TU(Mid(myText, i, 1)) = "E" Or TU(Mid(myText, i, 1)) = "I" Or TU(Mid(myText, i, 1)) = "O" Or TU(Mid(myText, i, 1)) = "U" Or _
               TU(Mid(myText, i, 1)) = "L" Or TU(Mid(myText, i, 1)) = "S" Or TU(Mid(myText, i, 1)) = "T" Or TU(Mid(myText, i, 1)) = "M" Or TU(Mid(myText, i, 1)) = "B" Then
                Randomize()
                ' Rnd is in [0,1), so 3*Rnd()+7 lies in [7,10) and Int gives 7, 8 or 9. Randomize
                ' reseeds on every call, so the same text can scramble to different strings.
                ' Compare values by unscrambling them, not by comparing scrambled text.
                myANum = CInt(Int((3 * Rnd()) + 7))
                myAlpha = Trim(Str(myANum))
            Else
                myAlpha = ""
            End If
            ' The 4*i offset grows with position, so a repeated character gets a different number
            ' each time: +4 at i = 1 and +8 at i = 2.
            myScrambled = myScrambled & myAlpha & Trim(Str(LettertoNumber(Mid(myText, i, 1)) + (4 * i)))
        Next
        Return myScrambled
    End Function
    ''' <summary>
    ''' Reads WhichText left to right in fixed groups. A leading 7, 8 or 9 is taken as Scramble's
    ''' prefix digit, and the three digits after it form the code; otherwise the next three digits
    ''' form the code. A round trip therefore relies on each code group being exactly three digits,
    ''' and on an unprefixed group not starting with 7, 8 or 9.
    ''' </summary>
    Public Shared Function UnScramble(ByVal WhichText As String) As String
        Dim MAXLENGTH As Integer = Len(Trim(WhichText))
        Dim sText As String = WhichText
        Dim UNCLEANED As String = ""
        Dim i As Integer = 1
        Try
            Dim k As Integer = 1
            Do While i <= MAXLENGTH
                If TU(Mid(sText, i, 1)) = "7" Or TU(Mid(sText, i, 1)) = "8" Or TU(Mid(sText, i, 1)) = "9" Then
                    ' k counts the characters decoded so far, so 4*k matches the 4*i that Scramble
                    ' added at the same position of the reversed text.
                    UNCLEANED = UNCLEANED & Trim(NumbertoLetter(CDbl(Mid(sText, i + 1, 3)) - (4 * k)))
                    i = i + 4
                Else
                    UNCLEANED = UNCLEANED & Trim(NumbertoLetter(CDbl(Mid(sText, i, 3)) - (4 * k)))
                    i = i + 3
                End If
                k = k + 1
            Loop
            Return StrReverse(UNCLEANED)
        Catch ex As Exception
            Return "THISPASSWORDHASLETTERSINIT"
        End Try
    End Function

End Class
