Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports Microsoft.Win32
Imports BrinoVel.TelneLio.AllCRFunctions
Imports System.Security

''' <summary>
''' Exposes a SOAP web service that reads and writes requisition data in a SQL Server database, with
''' the connection string worked out on each call from the Auth argument. Any method that reaches
''' the database first calls FindConString, which reads an encrypted registry value and decrypts it
''' with Auth, so no state is kept between calls. The read methods either build hand-written XML
''' through MakeRequisition, which runs a setup query and four per-requisition queries over two open
''' connections, or return code and description lookup lists as string arrays. The add methods check
''' required arguments, build INSERT text by concatenation, and report the outcome as a message
''' string, with exceptions inside their Try blocks turned into text.
''' </summary>
<System.Web.Services.WebService(Namespace:="CRVS")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class CRRequisitions
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Yes/No flag that TransYesNo turns into the single-letter codes "Y" and "N"; any other
    ''' underlying integer cast to this type maps to an empty string there.
    ''' </summary>
    Enum YesNo
        Yes
        No
    End Enum
    ''' <summary>
    ''' Builds one &lt;Requisition&gt; XML fragment for code Req. con0 must already be open and is
    ''' held by the setup reader for the whole call. con must be open with no reader active, because
    ''' every detail query runs on it one reader at a time. Returns Nothing for a blank code and an
    ''' empty string when the setup table has no rows. Otherwise it returns an element whose
    ''' PrimaryInformation, Approvers, Notes and Costs children appear only when their own queries
    ''' return rows.
    ''' </summary>
    Private Function MakeRequisition(ByVal Req As String, ByRef con0 As SqlClient.SqlConnection, ByRef con As SqlClient.SqlConnection) As String
        ' Len(Trim(...)) treats Nothing, an empty string and all-blank text alike as blank.
        If Len(Trim(Req)) > 0 Then
            Dim RetVal As String = ""
            ' Only the first setup row is used. Its rmiscNcaption columns supply the caption
            ' attributes of Misc1 to Misc20 further down, which is why this reader stays open
            ' until the end of the method.
            Dim cmd As SqlClient.SqlCommand = New SqlCommand("select * from setup", con0)
            Dim rd As SqlClient.SqlDataReader = cmd.ExecuteReader
            ' When setup is empty, RetVal stays "", so callers get a blank line instead of a
            ' Requisition element, even if the requisition exists.
            If rd.HasRows Then
                rd.Read()
                ' The code attribute echoes the caller's Req text, not the stored code. It is
                ' escaped so quotes or angle brackets cannot end the attribute early.
                RetVal = "<Requisition code=""" & SecurityElement.Escape(Req) & """>" & vbCrLf
                ' Every lookup is a left outer join: codetables is filtered by a wtable key such
                ' as 'RS' for status or 'O1' to 'O5' for the org levels, and login supplies the
                ' recruiter and supervisor names. A requisition whose codes have no description
                ' row is therefore still returned, with null description columns. The stored code
                ' is trimmed of trailing spaces and upper-cased in SQL before it is compared with
                ' the value built from Req.
                Dim cmd3 As SqlClient.SqlCommand = New SqlCommand("select r.closedate,r.direct,r.eeo,r.exempt,r.jobtype,r.ftpt,r.olevel1,r.olevel2,r.olevel3,r.olevel4,r.olevel5,r.status,r.statusdate,r.opendate,r.recruiter,l.username as recruitername,l2.username as supervisorname,r.fromsalary,r.tosalary,r.salarygrade,r.supervisor,r.whyopen,ct.descr as whyopendescr,ct2.descr as jobtypedescr,ct3.descr as ftptdescr,ct4.descr as statusdescr,ct5.descr as olevel1descr,ct6.descr as olevel2descr,ct7.descr as olevel3descr,ct8.descr as olevel4descr,ct9.descr as olevel5descr,ct10.descr as salarygradedescr,ct11.descr as functionaltitledescr,r.FunctionalTitle,r.dateneeded,r.createdate,r.createtime,r.autopost,r.EmployeeReplacing,r.apptemplate,r.hotjob,r.openings,r.postuntil,r.postexternal,r.PostInternalUntil,r.postdate,r.code,r.descr,r.JobDesc,r.ksa,r.JobDescPublic,r.OtherDesc,r.misc1,r.misc2,r.misc3,r.misc4,r.misc5,r.misc6,r.misc7,r.misc8,r.misc9,r.misc10,r.misc11,r.misc12,r.misc13,r.misc14,r.misc15,r.misc16,r.misc17,r.misc18,r.misc19,r.misc20 from requisition r left outer join codetables ct on r.whyopen=ct.code and ct.wtable='WO' left outer join codetables ct2 on r.jobtype=ct2.code and ct2.wtable='RT' left outer join codetables ct3 on r.ftpt=ct3.code and ct3.wtable='FTPT' left outer join codetables ct4 on r.status=ct4.code and ct4.wtable='RS' left outer join codetables ct5 on r.olevel1=ct5.code and ct5.wtable='O1' left outer join codetables ct6 on r.olevel2=ct6.code and ct6.wtable='O2' left outer join codetables ct7 on r.olevel3=ct7.code and ct7.wtable='O3' left outer join codetables ct8 on r.olevel4=ct8.code and ct8.wtable='O4' left outer join codetables ct9 on r.olevel5=ct9.code and ct9.wtable='O5' left outer join login l on r.recruiter=l.userid left outer join login l2 on r.supervisor=l2.userid left outer join codetables ct10 on r.salarygrade=ct10.code and ct10.wtable='SG' left outer join codetables ct11 on r.functionaltitle=ct11.code and ct11.wtable='RFT' where rtrim(upper(r.code))='" & FQ(TU(Req)) & "'", con)
                Dim rd3 As SqlClient.SqlDataReader = cmd3.ExecuteReader
                ' Only the first matching row is read. If no row matches, the Requisition element
                ' is still written, holding only whatever approvers, notes and costs share the
                ' code.
                If rd3.HasRows Then
                    rd3.Read()
                    RetVal &= "<PrimaryInformation>" & vbCrLf
                    ' Each simple field goes through SecurityElement.Escape, which replaces <, >,
                    ' &, the double quote and the apostrophe with entities, so the concatenated
                    ' text stays well-formed XML.
                    RetVal &= "<ReqTitle>" & SecurityElement.Escape(FN(rd3, "descr")) & "</ReqTitle>" & vbCrLf
                    RetVal &= "<OpenDate>" & SecurityElement.Escape(FN(rd3, "opendate")) & "</OpenDate>" & vbCrLf
                    RetVal &= "<PostDate>" & SecurityElement.Escape(FN(rd3, "postdate")) & "</PostDate>" & vbCrLf
                    RetVal &= "<CloseDate>" & SecurityElement.Escape(FN(rd3, "closedate")) & "</CloseDate>" & vbCrLf
                    ' FN is given column names in mixed case here and below; SqlDataReader matches
                    ' a column name case-insensitively once no exact-case match is found.
                    RetVal &= "<Openings>" & SecurityElement.Escape(FN(rd3, "Openings")) & "</Openings>" & vbCrLf
                    RetVal &= "<CreateDate>" & SecurityElement.Escape(FN(rd3, "createdate")) & "</CreateDate>" & vbCrLf
                    RetVal &= "<CreateTime>" & SecurityElement.Escape(FN(rd3, "createtime")) & "</CreateTime>" & vbCrLf
                    RetVal &= "<DateNeeded>" & SecurityElement.Escape(FN(rd3, "dateneeded")) & "</DateNeeded>" & vbCrLf
                    RetVal &= "<Status>" & SecurityElement.Escape(FN(rd3, "status")) & "</Status>" & vbCrLf
                    RetVal &= "<StatusDescr>" & SecurityElement.Escape(FN(rd3, "statusdescr")) & "</StatusDescr>" & vbCrLf
                    RetVal &= "<StatusDate>" & SecurityElement.Escape(FN(rd3, "statusdate")) & "</StatusDate>" & vbCrLf
                    RetVal &= "<OrgLevel1>" & SecurityElement.Escape(FN(rd3, "olevel1")) & "</OrgLevel1>" & vbCrLf
                    RetVal &= "<OrgLevel1Descr>" & SecurityElement.Escape(FN(rd3, "olevel1descr")) & "</OrgLevel1Descr>" & vbCrLf
                    RetVal &= "<OrgLevel2>" & SecurityElement.Escape(FN(rd3, "olevel2")) & "</OrgLevel2>" & vbCrLf
                    RetVal &= "<OrgLevel2Descr>" & SecurityElement.Escape(FN(rd3, "olevel2descr")) & "</OrgLevel2Descr>" & vbCrLf
                    RetVal &= "<OrgLevel3>" & SecurityElement.Escape(FN(rd3, "olevel3")) & "</OrgLevel3>" & vbCrLf
                    RetVal &= "<OrgLevel3Descr>" & SecurityElement.Escape(FN(rd3, "olevel3descr")) & "</OrgLevel3Descr>" & vbCrLf
                    RetVal &= "<OrgLevel4>" & SecurityElement.Escape(FN(rd3, "olevel4")) & "</OrgLevel4>" & vbCrLf
                    RetVal &= "<OrgLevel4Descr>" & SecurityElement.Escape(FN(rd3, "olevel4descr")) & "</OrgLevel4Descr>" & vbCrLf
                    RetVal &= "<OrgLevel5>" & SecurityElement.Escape(FN(rd3, "olevel5")) & "</OrgLevel5>" & vbCrLf
                    RetVal &= "<OrgLevel5Descr>" & SecurityElement.Escape(FN(rd3, "olevel5descr")) & "</OrgLevel5Descr>" & vbCrLf
                    RetVal &= "<EmployeeReplacing>" & SecurityElement.Escape(FN(rd3, "EmployeeReplacing")) & "</EmployeeReplacing>" & vbCrLf
                    RetVal &= "<Direct>" & SecurityElement.Escape(FN(rd3, "direct")) & "</Direct>" & vbCrLf
                    RetVal &= "<AutoPost>" & SecurityElement.Escape(FN(rd3, "autopost")) & "</AutoPost>" & vbCrLf
                    RetVal &= "<ApplicationTemplate>" & SecurityElement.Escape(FN(rd3, "apptemplate")) & "</ApplicationTemplate>" & vbCrLf
                    RetVal &= "<SalaryGrade>" & SecurityElement.Escape(FN(rd3, "SalaryGrade")) & "</SalaryGrade>" & vbCrLf
                    RetVal &= "<SalaryGradeDescr>" & SecurityElement.Escape(FN(rd3, "SalaryGradedescr")) & "</SalaryGradeDescr>" & vbCrLf
                    RetVal &= "<FromSalary>" & SecurityElement.Escape(FN(rd3, "fromsalary")) & "</FromSalary>" & vbCrLf
                    RetVal &= "<ToSalary>" & SecurityElement.Escape(FN(rd3, "tosalary")) & "</ToSalary>" & vbCrLf
                    RetVal &= "<FunctionalTitle>" & SecurityElement.Escape(FN(rd3, "FunctionalTitle")) & "</FunctionalTitle>" & vbCrLf
                    RetVal &= "<FunctionalTitleDescr>" & SecurityElement.Escape(FN(rd3, "FunctionalTitledescr")) & "</FunctionalTitleDescr>" & vbCrLf
                    RetVal &= "<Recruiter>" & SecurityElement.Escape(FN(rd3, "recruiter")) & "</Recruiter>" & vbCrLf
                    RetVal &= "<RecruiterName>" & SecurityElement.Escape(FN(rd3, "recruitername")) & "</RecruiterName>" & vbCrLf
                    RetVal &= "<Supervisor>" & SecurityElement.Escape(FN(rd3, "Supervisor")) & "</Supervisor>" & vbCrLf
                    RetVal &= "<SupervisorName>" & SecurityElement.Escape(FN(rd3, "Supervisorname")) & "</SupervisorName>" & vbCrLf
                    RetVal &= "<EEO>" & SecurityElement.Escape(FN(rd3, "eeo")) & "</EEO>" & vbCrLf
                    RetVal &= "<Exempt>" & SecurityElement.Escape(FN(rd3, "exempt")) & "</Exempt>" & vbCrLf
                    ' The requisition reason is stored in the whyopen column and published as
                    ' ReqReason, with its description taken from the 'WO' code table.
                    RetVal &= "<ReqReason>" & SecurityElement.Escape(FN(rd3, "whyopen")) & "</ReqReason>" & vbCrLf
                    RetVal &= "<ReqReasonDescr>" & SecurityElement.Escape(FN(rd3, "whyopendescr")) & "</ReqReasonDescr>" & vbCrLf
                    RetVal &= "<ReqType>" & SecurityElement.Escape(FN(rd3, "jobtype")) & "</ReqType>" & vbCrLf
                    RetVal &= "<ReqTypeDescr>" & SecurityElement.Escape(FN(rd3, "jobtypedescr")) & "</ReqTypeDescr>" & vbCrLf
                    RetVal &= "<FTPT>" & SecurityElement.Escape(FN(rd3, "FTPT")) & "</FTPT>" & vbCrLf
                    ' The element order here is the order clients receive, so FeaturedJob, filled
                    ' from hotjob, sits between FTPT and FTPTDescr.
                    RetVal &= "<FeaturedJob>" & SecurityElement.Escape(FN(rd3, "hotjob")) & "</FeaturedJob>" & vbCrLf
                    RetVal &= "<FTPTDescr>" & SecurityElement.Escape(FN(rd3, "FTPTdescr")) & "</FTPTDescr>" & vbCrLf
                    ' Element names differ from the columns: PostInternally carries
                    ' PostInternalUntil, PostExternally carries postexternal, and RemovePosting
                    ' carries postuntil.
                    RetVal &= "<PostInternally>" & SecurityElement.Escape(FN(rd3, "PostInternalUntil")) & "</PostInternally>" & vbCrLf
                    RetVal &= "<PostExternally>" & SecurityElement.Escape(FN(rd3, "Postexternal")) & "</PostExternally>" & vbCrLf
                    RetVal &= "<RemovePosting>" & SecurityElement.Escape(FN(rd3, "PostUntil")) & "</RemovePosting>" & vbCrLf
                    ' Captions come from rd, the setup reader on the other connection, and values
                    ' come from rd3. Both readers are open at the same moment, which is only
                    ' possible because they run on separate connections.
                    RetVal &= "<Misc1 caption=""" & SecurityElement.Escape(FN(rd, "rmisc1caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc1")) & "</Misc1>" & vbCrLf
                    RetVal &= "<Misc2 caption=""" & SecurityElement.Escape(FN(rd, "rmisc2caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc2")) & "</Misc2>" & vbCrLf
                    RetVal &= "<Misc3 caption=""" & SecurityElement.Escape(FN(rd, "rmisc3caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc3")) & "</Misc3>" & vbCrLf
                    RetVal &= "<Misc4 caption=""" & SecurityElement.Escape(FN(rd, "rmisc4caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc4")) & "</Misc4>" & vbCrLf
                    RetVal &= "<Misc5 caption=""" & SecurityElement.Escape(FN(rd, "rmisc5caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc5")) & "</Misc5>" & vbCrLf
                    RetVal &= "<Misc6 caption=""" & SecurityElement.Escape(FN(rd, "rmisc6caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc6")) & "</Misc6>" & vbCrLf
                    RetVal &= "<Misc7 caption=""" & SecurityElement.Escape(FN(rd, "rmisc7caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc7")) & "</Misc7>" & vbCrLf
                    RetVal &= "<Misc8 caption=""" & SecurityElement.Escape(FN(rd, "rmisc8caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc8")) & "</Misc8>" & vbCrLf
                    RetVal &= "<Misc9 caption=""" & SecurityElement.Escape(FN(rd, "rmisc9caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc9")) & "</Misc9>" & vbCrLf
                    RetVal &= "<Misc10 caption=""" & SecurityElement.Escape(FN(rd, "rmisc10caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc10")) & "</Misc10>" & vbCrLf
                    RetVal &= "<Misc11 caption=""" & SecurityElement.Escape(FN(rd, "rmisc11caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc11")) & "</Misc11>" & vbCrLf
                    RetVal &= "<Misc12 caption=""" & SecurityElement.Escape(FN(rd, "rmisc12caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc12")) & "</Misc12>" & vbCrLf
                    RetVal &= "<Misc13 caption=""" & SecurityElement.Escape(FN(rd, "rmisc13caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc13")) & "</Misc13>" & vbCrLf
                    RetVal &= "<Misc14 caption=""" & SecurityElement.Escape(FN(rd, "rmisc14caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc14")) & "</Misc14>" & vbCrLf
                    RetVal &= "<Misc15 caption=""" & SecurityElement.Escape(FN(rd, "rmisc15caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc15")) & "</Misc15>" & vbCrLf
                    RetVal &= "<Misc16 caption=""" & SecurityElement.Escape(FN(rd, "rmisc16caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc16")) & "</Misc16>" & vbCrLf
                    RetVal &= "<Misc17 caption=""" & SecurityElement.Escape(FN(rd, "rmisc17caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc17")) & "</Misc17>" & vbCrLf
                    RetVal &= "<Misc18 caption=""" & SecurityElement.Escape(FN(rd, "rmisc18caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc18")) & "</Misc18>" & vbCrLf
                    RetVal &= "<Misc19 caption=""" & SecurityElement.Escape(FN(rd, "rmisc19caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc19")) & "</Misc19>" & vbCrLf
                    RetVal &= "<Misc20 caption=""" & SecurityElement.Escape(FN(rd, "rmisc20caption")) & """>" & SecurityElement.Escape(FN(rd3, "misc20")) & "</Misc20>" & vbCrLf
                    ' Long text goes into CDATA instead of being escaped. Any ]]> inside it is
                    ' split across two CDATA sections: a]]>b becomes
                    ' <![CDATA[a]]]]><![CDATA[>b]]>, which a parser reads back as a]] followed by
                    ' >b, giving the original a]]>b.
                    RetVal &= "<JobDescription><![CDATA[" & Replace(FN(rd3, "JobDesc"), "]]>", "]]]]><![CDATA[>") & "]]></JobDescription>" & vbCrLf
                    RetVal &= "<Requirements><![CDATA[" & Replace(FN(rd3, "ksa"), "]]>", "]]]]><![CDATA[>") & "]]></Requirements>" & vbCrLf
                    RetVal &= "<PublicJobDescription><![CDATA[" & Replace(FN(rd3, "JobDescPublic"), "]]>", "]]]]><![CDATA[>") & "]]></PublicJobDescription>" & vbCrLf
                    RetVal &= "<OtherDescription><![CDATA[" & Replace(FN(rd3, "OtherDesc"), "]]>", "]]]]><![CDATA[>") & "]]></OtherDescription>" & vbCrLf
                    RetVal &= "</PrimaryInformation>" & vbCrLf
                End If
                ' Closing rd3 frees con for the next ExecuteReader. A SqlConnection allows only
                ' one open reader at a time unless multiple active result sets are turned on in
                ' the connection string, so each detail reader is closed before the next query
                ' starts.
                rd3.Close()
                ' The query has no ORDER BY, so approvers come back in whatever order the server
                ' returns. ApprovalOrder is reported on each row but not used for sorting.
                Dim cmd4 As SqlClient.SqlCommand = New SqlCommand("select r.approvalname,r.done,r.approvaldate,r.approvalorder,r.additionalinfo,l.username from reqapproval r left outer join login l on r.approvalname=l.userid where rtrim(upper(r.code))='" & FQ(TU(Req)) & "'", con)
                Dim rd4 As SqlClient.SqlDataReader = cmd4.ExecuteReader
                ' The Approvers wrapper is written only when at least one row exists, so a
                ' requisition without approvers has no Approvers element at all, not an empty one.
                ' Notes and Costs follow the same rule.
                If rd4.HasRows Then
                    RetVal &= "<Approvers>" & vbCrLf
                    Do While rd4.Read
                        RetVal &= "<Approver>" & vbCrLf
                        RetVal &= "<UserID>" & SecurityElement.Escape(FN(rd4, "approvalname")) & "</UserID>" & vbCrLf
                        RetVal &= "<UserName>" & SecurityElement.Escape(FN(rd4, "username")) & "</UserName>" & vbCrLf
                        RetVal &= "<ApprovalOrder>" & SecurityElement.Escape(FN(rd4, "ApprovalOrder")) & "</ApprovalOrder>" & vbCrLf
                        ' Approved carries the raw done column of reqapproval, unconverted.
                        RetVal &= "<Approved>" & SecurityElement.Escape(FN(rd4, "done")) & "</Approved>" & vbCrLf
                        RetVal &= "<ApprovalDate>" & SecurityElement.Escape(FN(rd4, "ApprovalDate")) & "</ApprovalDate>" & vbCrLf
                        RetVal &= "<Note><![CDATA[" & Replace(FN(rd4, "additionalinfo"), "]]>", "]]]]><![CDATA[>") & "]]></Note>" & vbCrLf
                        RetVal &= "</Approver>" & vbCrLf
                    Loop
                    RetVal &= "</Approvers>" & vbCrLf
                End If
                rd4.Close()
                ' Note types are described from codetables rows with wtable 'N2', the same key
                ' GetNoteTypes lists. The author's name comes from login by matching the note's
                ' recruiter column.
                Dim cmd5 As SqlClient.SqlCommand = New SqlCommand("select n.recruiter,n.note,n.notetype,n.notedate,n.followup,l.username,ct.descr from reqnote n left outer join codetables ct on n.notetype=ct.code and ct.wtable='N2' left outer join login l on n.recruiter=l.userid where rtrim(upper(n.code))='" & FQ(TU(Req)) & "'", con)
                Dim rd5 As SqlClient.SqlDataReader = cmd5.ExecuteReader
                If rd5.HasRows Then
                    RetVal &= "<Notes>" & vbCrLf
                    Do While rd5.Read
                        RetVal &= "<Note>" & vbCrLf
                        RetVal &= "<Author>" & SecurityElement.Escape(FN(rd5, "recruiter")) & "</Author>" & vbCrLf
                        RetVal &= "<AuthorName>" & SecurityElement.Escape(FN(rd5, "username")) & "</AuthorName>" & vbCrLf
                        RetVal &= "<NoteDate>" & SecurityElement.Escape(FN(rd5, "notedate")) & "</NoteDate>" & vbCrLf
                        RetVal &= "<FollowupDate>" & SecurityElement.Escape(FN(rd5, "Followup")) & "</FollowupDate>" & vbCrLf
                        RetVal &= "<NoteType>" & SecurityElement.Escape(FN(rd5, "NoteType")) & "</NoteType>" & vbCrLf
                        RetVal &= "<NoteTypeDescr>" & SecurityElement.Escape(FN(rd5, "descr")) & "</NoteTypeDescr>" & vbCrLf
                        RetVal &= "<NoteText><![CDATA[" & Replace(FN(rd5, "note"), "]]>", "]]]]><![CDATA[>") & "]]></NoteText>" & vbCrLf
                        RetVal &= "</Note>" & vbCrLf
                    Loop
                    RetVal &= "</Notes>" & vbCrLf
                End If
                rd5.Close()
                ' Cost item descriptions use wtable 'RC', the same key GetCostItems lists. Amount
                ' is written as FN returns it, with no number formatting here.
                Dim cmd6 As SqlClient.SqlCommand = New SqlCommand("select c.costitem,c.amount,c.comment,c.costdate, ct.descr as costitemdescr from reqcosts c left outer join codetables ct on c.costitem=ct.code and ct.wtable='RC' where rtrim(upper(c.code))='" & FQ(TU(Req)) & "'", con)
                Dim rd6 As SqlClient.SqlDataReader = cmd6.ExecuteReader
                If rd6.HasRows Then
                    RetVal &= "<Costs>" & vbCrLf
                    Do While rd6.Read
                        RetVal &= "<Cost>" & vbCrLf
                        RetVal &= "<CostItem>" & SecurityElement.Escape(FN(rd6, "costitem")) & "</CostItem>" & vbCrLf
                        RetVal &= "<CostItemDescr>" & SecurityElement.Escape(FN(rd6, "costitemdescr")) & "</CostItemDescr>" & vbCrLf
                        RetVal &= "<CostDate>" & SecurityElement.Escape(FN(rd6, "costdate")) & "</CostDate>" & vbCrLf
                        RetVal &= "<Amount>" & SecurityElement.Escape(FN(rd6, "Amount")) & "</Amount>" & vbCrLf
                        RetVal &= "<Note><![CDATA[" & Replace(FN(rd6, "comment"), "]]>", "]]]]><![CDATA[>") & "]]></Note>" & vbCrLf
                        RetVal &= "</Cost>" & vbCrLf
                    Loop
                    RetVal &= "</Costs>" & vbCrLf
                End If
                rd6.Close()
                RetVal &= "</Requisition>" & vbCrLf
            End If
            ' The setup reader is closed last because the Misc captions were read from it inside
            ' the rd3 block. The connections themselves stay open for the caller to close after
            ' its loop.
            rd.Close()
            Return RetVal
        End If
        ' A blank code yields Nothing, which the callers' & concatenation treats as an empty
        ' string.
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns every requisition as one &lt;Requisitions&gt; XML string. The codes are first loaded
    ''' into a DataSet and con is closed; then con and con0 are reopened for the per-code
    ''' MakeRequisition calls. Returns "No Requisitions Found" when the table is empty, and the
    ''' exception's full ToString text on any failure, so callers must check the result before
    ''' parsing it as XML.
    ''' </summary>
    <WebMethod(Description:="Get all requisitions")> _
    Public Function GetAllRequisitions(ByVal Auth As String) As String
        Dim RetVal As String = ""
        Try
            Dim cmd As SqlClient.SqlCommand
            ' Both connections use the same connection string, because MakeRequisition keeps a
            ' reader open on one while it queries on the other.
            Dim con As New SqlConnection(FindConString(Auth))
            Dim con0 As New SqlConnection(FindConString(Auth))
            con.Open()
            cmd = New SqlCommand("select code from requisition", con)
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            Dim ds As DataSet = New DataSet
            da.Fill(ds, "Main")
            con.Close()
            ' The DataSet keeps the code list in memory, so the loop below does not hold a reader
            ' on either connection while MakeRequisition uses them.
            If ds.Tables("Main").Rows.Count > 0 Then
                RetVal = "<Requisitions>" & vbCrLf
                con.Open()
                con0.Open()
                For Each r As DataRow In ds.Tables("Main").Rows
                    ' The arguments go in as (con, con0) to parameters (con0, con), so here con
                    ' holds the setup reader and con0 runs the detail queries. Each call reissues
                    ' the setup query, so 3 requisitions cost 1 + 3 × 5 = 16 queries in all.
                    RetVal &= MakeRequisition(FN(r, "code"), con, con0) & vbCrLf
                Next
                con.Close()
                con0.Close()
                RetVal &= "</Requisitions>" & vbCrLf
            Else
                RetVal = "No Requisitions Found"
            End If
        Catch ex As Exception
            ' On failure, any XML already built is replaced by the exception text, which includes
            ' its stack trace.
            RetVal = ex.ToString
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Returns the requisitions whose status matches any code in the comma-separated StatusList, in
    ''' the same XML shape as GetAllRequisitions. A blank StatusList returns an empty string without
    ''' touching the database. No match returns "No Requisitions Found", and errors return the
    ''' exception text.
    ''' </summary>
    <WebMethod(Description:="Get requisitions by status")> _
    Public Function GetRequisitionsByStatus(ByVal StatusList As String, ByVal Auth As String) As String
        Dim RetVal As String = ""
        If Len(Trim(StatusList)) > 0 Then
            Try
                Dim cmd0 As SqlClient.SqlCommand
                Dim con0 As New SqlConnection(FindConString(Auth))
                Dim con01 As New SqlConnection(FindConString(Auth))
                con0.Open()
                ' Apostrophes in StatusList are doubled before the list goes through TU and BE.
                ' The final Replace then turns each remaining comma into ',' (X,Y becomes X','Y),
                ' so the codes appear as separate quoted items in the IN list.
                cmd0 = New SqlCommand("select code from requisition where status in ('SDGKLSGJ" & Replace(BE(TU(Replace(StatusList, "'", "''")), ","), ",", "','") & "LKSDJG')", con0)
                Dim da0 As New SqlDataAdapter
                da0.SelectCommand = cmd0
                Dim ds0 As DataSet = New DataSet
                da0.Fill(ds0, "Main")
                con0.Close()
                If ds0.Tables("Main").Rows.Count > 0 Then
                    RetVal = "<Requisitions>" & vbCrLf
                    con0.Open()
                    con01.Open()
                    For Each r0 As DataRow In ds0.Tables("Main").Rows
                        ' Same pairing as GetAllRequisitions: con0 carries MakeRequisition's setup
                        ' reader and con01 runs its detail queries.
                        RetVal &= MakeRequisition(FN(r0, "code"), con0, con01) & vbCrLf
                    Next
                    con0.Close()
                    con01.Close()
                    RetVal &= "</Requisitions>" & vbCrLf
                Else
                    RetVal = "No Requisitions Found"
                End If
            Catch ex As Exception
                RetVal = ex.ToString
            End Try
        End If
        Return RetVal
    End Function
    ''' <summary>
    ''' Inserts one requisition row and a matching "Requisition added" history row on the same
    ''' connection. The Boolean arguments become 'Y' or 'N' text. StatusDate, OpenDate and CloseDate
    ''' fall back to today when they are blank or rejected by IsDate. Code, Descr and Status must be
    ''' non-blank, and the code must not already exist; each failed check returns its message
    ''' without inserting. Returns "Requisition added successfully" or the text from FixEx.
    ''' </summary>
    <WebMethod(Description:="Add a requisition to Cyber Recruiter")> _
    Public Function AddRequisition(ByVal Code As String, ByVal Descr As String, ByVal OpenDate As String, ByVal Status As String, ByVal StatusDate As String, _
                           ByVal CloseDate As String, ByVal Direct As Boolean, ByVal EEO As String, ByVal Exempt As Boolean, ByVal JobType As String, ByVal FTPT As String, _
                           ByVal Olevel1 As String, ByVal Olevel2 As String, ByVal Olevel3 As String, ByVal Olevel4 As String, _
                           ByVal Olevel5 As String, ByVal Recruiter As String, ByVal Supervisor As String, ByVal FromSalary As String, _
                           ByVal ToSalary As String, ByVal SalaryGrade As String, ByVal ReqReason As String, ByVal FunctionalTitle As String, _
                           ByVal JobDesc As String, ByVal KSA As String, ByVal JobDescPublic As String, ByVal OtherDesc As String, _
                           ByVal DateNeeded As String, ByVal EmployeeReplacing As String, ByVal ApplicationTemplate As String, _
                           ByVal FeaturedJob As Boolean, ByVal Openings As Integer, ByVal CreatedBy As String, ByVal Auth As String) As String
        ' Each default starts as today in MM/dd/yyyy, so no date column is ever inserted empty. In
        ' a custom format string the / is the current culture's date separator.
        Dim sDefDate As String = Today.ToString("MM/dd/yyyy")
        Dim sDefDate2 As String = Today.ToString("MM/dd/yyyy")
        Dim sDefDate3 As String = Today.ToString("MM/dd/yyyy")
        Dim sConStr As String
        Dim sDirect As String
        Dim sExempt As String
        Dim sFeaturedJob As String
        sDirect = "N"
        If Direct = True Then
            sDirect = "Y"
        End If
        sFeaturedJob = "N"
        If FeaturedJob = True Then
            sFeaturedJob = "Y"
        End If
        sExempt = "N"
        If Exempt = True Then sExempt = "Y"
        ' A date that IsDate accepts is inserted exactly as the caller wrote it, not reformatted
        ' to MM/dd/yyyy. And does not short-circuit, but Len(Trim(...)) and IsDate both accept
        ' Nothing, so a missing argument simply keeps the default.
        If Len(Trim(StatusDate)) > 0 And IsDate(StatusDate) Then
            sDefDate = StatusDate
        End If
        If Len(Trim(OpenDate)) > 0 And IsDate(OpenDate) Then
            sDefDate2 = OpenDate
        End If
        If Len(Trim(CloseDate)) > 0 And IsDate(CloseDate) Then
            sDefDate3 = CloseDate
        End If
        ' The checks run in this order, so a request missing both Code and Descr reports only the
        ' code message.
        If Len(Trim(Code)) <= 0 Then Return ("Code cannot be blank")
        If Len(Trim(Descr)) <= 0 Then Return ("Description cannot be blank")
        If Len(Trim(Status)) <= 0 Then Return ("Status cannot be blank")
        ' ReqExists opens its own connection before the insert. It sits outside the Try, so a
        ' connection or query failure there reaches the caller as an exception, not as a message.
        If ReqExists(Code, Auth) = True Then Return ("A requisition already exists with this code")
        sConStr = FindConString(Auth)
        Dim sError As String = ""
        Try
            Dim con As SqlClient.SqlConnection = New SqlClient.SqlConnection(sConStr)
            con.Open()
            Dim sSQL, sSQL1 As String
            ' The columns and the values below must stay in the same order: 36 columns in all. The
            ' last three, changedby, changedate and changetime, are always 'API', today and the
            ' current time. ReqReason feeds whyopen, and sDefDate2 feeds opendate.
            sSQL = "insert requisition(code,descr,status,statusdate,closedate,direct,eeo,exempt,jobtype,ftpt,olevel1,olevel2,olevel3,olevel4,olevel5,opendate,recruiter,supervisor,fromsalary,tosalary,salarygrade,whyopen,jobdesc,ksa,JobDescPublic,OtherDesc,functionaltitle,dateneeded,createdby,employeereplacing,apptemplate,hotjob,openings,changedby,changedate,changetime) "
            ' FL is applied with 30 to the code, 250 to Descr and 50 to most other text. JobDesc,
            ' KSA, JobDescPublic and OtherDesc go through FQ only.
            sSQL &= "values('" & TU(FQ(FL(Code, 30))) & "','" & FQ(FL(Descr, 250)) & "','" & FQ(FL(Status, 50)) & "',"
            ' sDefDate is the status date and sDefDate3 the close date; both are quoted here
            ' without FQ.
            sSQL &= "'" & sDefDate & "','" & sDefDate3 & "','" & sDirect & "','" & FQ(FL(EEO, 50)) & "','" & sExempt & "','" & FQ(FL(JobType, 50)) & "','" & FQ(FL(FTPT, 50)) & "',"
            sSQL &= "'" & FQ(FL(Olevel1, 50)) & "','" & FQ(FL(Olevel2, 50)) & "','" & FQ(FL(Olevel3, 50)) & "','" & FQ(FL(Olevel4, 50)) & "'," & _
            "'" & FQ(FL(Olevel5, 50)) & "','" & sDefDate2 & "','" & FQ(FL(Recruiter, 50)) & "','" & FQ(FL(Supervisor, 50)) & "',"
            sSQL &= "'" & FQ(FL(FromSalary, 50)) & "','" & FQ(FL(ToSalary, 50)) & "','" & FQ(FL(SalaryGrade, 50)) & "','" & FQ(FL(ReqReason, 50)) & "','" & FQ(JobDesc) & "',"
            sSQL &= "'" & FQ(KSA) & "','" & FQ(JobDescPublic) & "','" & FQ(OtherDesc) & "','" & FQ(FL(FunctionalTitle, 50)) & "','" & FQ(FL(DateNeeded, 50)) & "','" & FQ(FL(CreatedBy, 50)) & "',"
            ' Openings is an Integer, so the text given to FBN is plain digits with an optional
            ' minus sign. The time stamp uses the "T" long-time pattern of the server's culture.
            sSQL &= "'" & FQ(FL(EmployeeReplacing, 50)) & "','" & FQ(FL(ApplicationTemplate, 50)) & "','" & sFeaturedJob & "'," & FBN(Openings.ToString()) & ",'API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')"
            Dim cmd As SqlClient.SqlCommand = New SqlCommand(sSQL, con)
            sSQL1 = "insert reqhistory(code,histdate,histtype,prettyhistory,changedby,changedate,changetime) values("
            ' The history row uses the same code expression as the requisition insert, so both
            ' rows carry identical code text.
            sSQL1 &= "'" & TU(FQ(FL(Code, 30))) & "','" & Today.ToString("MM/dd/yyyy") & "','Requisition added','Requisition added','API','"
            sSQL1 &= Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')"
            Dim cmd1 As SqlClient.SqlCommand = New SqlCommand(sSQL1, con)
            ' The two inserts run as separate commands with no transaction. If the history insert
            ' fails, the requisition row is already written and the caller receives the error
            ' text.
            cmd.ExecuteNonQuery()
            cmd1.ExecuteNonQuery()
            con.Close()
            sError &= "Requisition added successfully"
        Catch Ex As Exception
            sError &= FixEx(Ex)
        End Try
        Return (sError)
    End Function
    ''' <summary>
    ''' Inserts one reqapproval row for Req and can also trigger the next-approver email.
    ''' ApprovalOrder defaults to 1 when it is blank or not numeric, and Req and Approver must be
    ''' non-blank. Unlike AddRequisition, this does not check that the requisition exists.
    ''' </summary>
    <WebMethod(Description:="Add an approver to a requisition")> _
    Public Function AddRequisitionApprover(ByVal Req As String, ByVal Approver As String, ByVal ApprovalOrder As String, ByVal Note As String, ByVal EmailNextApprover As Boolean, ByVal Auth As String) As String
        Dim sApprovalOrder As String
        ' CInt rounds halves to the nearest even integer, so "2.6" is stored as 3 and "2.5" as 2.
        ' A numeric value outside the Integer range makes CInt throw here, before the Try, so the
        ' caller receives an exception.
        If Len(Trim(ApprovalOrder)) > 0 And IsNumeric(ApprovalOrder) = True Then
            sApprovalOrder = CStr(CInt(ApprovalOrder))
        Else
            sApprovalOrder = "1"
        End If
        If Len(Trim(Req)) <= 0 Then Return ("Requisition code invalid")
        If Len(Trim(Approver)) <= 0 Then Return ("Approver cannot be blank")
        Dim sError As String = ""
        ' The connection is created outside the Try and closed again in Finally, so it is released
        ' on both paths. Calling Close on a SqlConnection that is already closed does nothing.
        Dim con As New SqlClient.SqlConnection(FindConString(Auth))
        Try
            Dim cmd As SqlClient.SqlCommand = New SqlCommand("insert reqapproval(code,approvalname,ApprovalOrder,AdditionalInfo,changedby,changedate,changetime) values('" & FQ(FL(Req, 30)) & "','" & FQ(FL(Approver, 50)) & "'," & FBN(sApprovalOrder) & ",'" & FQ(Note) & "','API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')", con)
            con.Open()
            cmd.ExecuteNonQuery()
            con.Close()
            ' The email step runs only after the insert has completed. If it throws, the approver
            ' row stays, and the returned text is the FixEx message instead of the success
            ' message.
            If EmailNextApprover = True Then
                Dim ht As New Hashtable
                ht = UserNameHT(FindConString(Auth))
                ' Current.Request is available because this runs inside an ASP.NET request. The
                ' application's physical path is passed along with the literals "API" and "YES"
                ' and the hashtable from UserNameHT.
                EmailNextReqApprover(Req, FindConString(Auth), "API", "YES", ht, Current.Request.PhysicalApplicationPath)
            End If
            sError &= "Approver added successfully"
        Catch Ex As Exception
            sError &= FixEx(Ex)
        Finally
            con.Close()
        End Try
        Return (sError)
    End Function
    ''' <summary>
    ''' Inserts one reqnote row. A NoteDate or Followup that is blank or fails IsDate becomes an
    ''' empty string before FBD, and Req, NoteType and Note must be non-blank. Author goes into the
    ''' recruiter column, which MakeRequisition later joins to login to report AuthorName.
    ''' </summary>
    <WebMethod(Description:="Add a note to a requisition")> _
    Public Function AddRequisitionNote(ByVal Req As String, ByVal NoteType As String, ByVal NoteDate As String, _
                                       ByVal Followup As String, ByVal Author As String, ByVal Note As String, ByVal Auth As String) As String
        Dim sDefDate As String
        Dim sDefDate2 As String
        If Len(Trim(NoteDate)) > 0 And IsDate(NoteDate) = True Then
            sDefDate = NoteDate
        Else
            sDefDate = ""
        End If
        If Len(Trim(Followup)) > 0 And IsDate(Followup) = True Then
            sDefDate2 = Followup
        Else
            sDefDate2 = ""
        End If
        If Len(Trim(Req)) <= 0 Then Return ("Requisition code invalid")
        If Len(Trim(NoteType)) <= 0 Then Return ("Note Type cannot be blank")
        If Len(Trim(Note)) <= 0 Then Return ("Note cannot be blank")
        Dim sError As String = ""
        Dim con As New SqlClient.SqlConnection(FindConString(Auth))
        Try
            ' Author is passed through FL with 30, like the code, while Note is passed whole
            ' through FQ.
            Dim cmd As SqlClient.SqlCommand = New SqlCommand("insert reqnote(code,notetype,notedate,followup,recruiter,note,changedby,changedate,changetime) values('" & FQ(FL(Req, 30)) & "','" & FQ(FL(NoteType, 50)) & "'," & FBD(sDefDate) & "," & FBD(sDefDate2) & ",'" & FQ(FL(Author, 30)) & "','" & FQ(Note) & "','API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')", con)
            con.Open()
            cmd.ExecuteNonQuery()
            con.Close()
            sError &= "Note added successfully"
        Catch Ex As Exception
            sError &= FixEx(Ex)
        Finally
            con.Close()
        End Try
        Return (sError)
    End Function
    ''' <summary>
    ''' Inserts one reqcosts row. Req and CostItem must be non-blank; an unparseable CostDate
    ''' becomes an empty string before FBD, and an unparseable Amount becomes 0.
    ''' </summary>
    <WebMethod(Description:="Add a cost item to a requisition")> _
    Public Function AddRequisitionCost(ByVal Req As String, ByVal CostItem As String, ByVal CostDate As String, _
                                       ByVal Amount As String, ByVal Note As String, ByVal Auth As String) As String
        Dim sDefDate As String
        Dim sAmount As String
        If Len(Trim(CostDate)) > 0 And IsDate(CostDate) = True Then
            sDefDate = CostDate
        Else
            sDefDate = ""
        End If
        ' Dollar signs and commas are removed before the numeric test, so "$1,250.50" is stored as
        ' 1250.50. Any other non-numeric text, such as "TBD", is stored as 0, not rejected.
        If Len(Trim(Amount)) > 0 And IsNumeric(Replace(Replace(Amount, "$", ""), ",", "")) Then
            sAmount = Replace(Replace(Amount, "$", ""), ",", "")
        Else
            sAmount = "0"
        End If
        If Len(Trim(Req)) <= 0 Then Return ("Requisition code invalid")
        If Len(Trim(CostItem)) <= 0 Then Return ("Cost item cannot be blank")
        Dim sError As String = ""
        Dim con As New SqlClient.SqlConnection(FindConString(Auth))
        Try
            ' Unlike AddRequisitionNote, the comment here is passed through FL with 250 before FQ.
            Dim cmd As SqlClient.SqlCommand = New SqlCommand("insert reqcosts(code,costitem,costdate,amount,comment,changedby,changedate,changetime) values('" & FQ(FL(Req, 30)) & "','" & FQ(FL(CostItem, 50)) & "'," & FBD(sDefDate) & "," & FBN(sAmount) & ",'" & FQ(FL(Note, 250)) & "','API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')", con)
            con.Open()
            cmd.ExecuteNonQuery()
            con.Close()
            sError &= "Cost item added successfully"
        Catch Ex As Exception
            sError &= FixEx(Ex)
        Finally
            con.Close()
        End Try
        Return (sError)
    End Function
    ''' <summary>
    ''' Inserts a free-form history row for Req. The HistItem text goes into both histtype and
    ''' prettyhistory, while AddRequisition writes "Requisition added" into both of those columns.
    ''' </summary>
    <WebMethod(Description:="Add a history record to a requisition")> _
    Public Function AddRequisitionHistory(ByVal Req As String, ByVal HistDate As String, ByVal HistItem As String, ByVal Auth As String) As String
        Dim sHistDate As String
        ' The blank check on HistDate comes after this step. Only a non-blank date that IsDate
        ' rejects, such as "soon", reaches the insert, and it arrives there as an empty string
        ' through FBD.
        If Len(Trim(HistDate)) > 0 And IsDate(HistDate) = True Then
            sHistDate = HistDate
        Else
            sHistDate = ""
        End If
        If Len(Trim(Req)) <= 0 Then Return ("Requisition code invalid")
        If Len(Trim(HistDate)) <= 0 Then Return ("Date cannot be blank")
        If Len(Trim(HistItem)) <= 0 Then Return ("History record cannot be blank")
        Dim sError As String = ""
        Dim con As New SqlClient.SqlConnection(FindConString(Auth))
        Try
            Dim cmd1 As SqlClient.SqlCommand = New SqlCommand("insert reqhistory(code,histdate,histtype,prettyhistory,changedby,changedate,changetime) values('" & FQ(FL(Req, 30)) & "'," & FBD(sHistDate) & ",'" & FQ(HistItem) & "','" & FQ(HistItem) & "','API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')", con)
            con.Open()
            cmd1.ExecuteNonQuery()
            con.Close()
            sError &= "History record added successfully"
        Catch Ex As Exception
            sError &= FixEx(Ex)
        Finally
            con.Close()
        End Try
        Return (sError)
    End Function
    ''' <summary>
    ''' Lists login users flagged recruiter='Y' as "userid: username" strings. Returns Nothing, not
    ''' an empty array, when none match. There is no Try, so a connection or query error reaches the
    ''' client as a SOAP fault from the web service framework.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter recruiters")> _
    Public Function GetRecruiters(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select userid,username from login where recruiter='Y'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ' VB upper bounds are inclusive, so ReDim to Rows.Count - 1 gives exactly one slot per
            ' row: 3 rows give indexes 0 to 2, and iCtr ends at 3.
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "userid") & ": " & FN(r, "username")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same shape as GetRecruiters, but it selects login users flagged supervisor='Y'. These are
    ''' the user IDs that MakeRequisition reports as Supervisor.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter hiring managers")> _
    Public Function GetHiringManagers(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select userid,username from login where supervisor='Y'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "userid") & ": " & FN(r, "username")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same shape as GetRecruiters, but it selects login users flagged evaluator='Y'.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter evaluators")> _
    Public Function GetEvaluators(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select userid,username from login where evaluator='Y'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "userid") & ": " & FN(r, "username")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Lists codetables rows with wtable 'RS' as "code: descr", the same key MakeRequisition uses
    ''' for StatusDescr. Returns Nothing when there are none.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition status codes")> _
    Public Function GetStatuses(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='RS'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Unlike the other lookups, this never returns Nothing. "DEFAULT" always comes first, followed
    ''' by each templatename from setupselfservice2.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter application templates")> _
    Public Function GetApplicationTemplates(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select templatename from setupselfservice2", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 1
            ' The upper bound equals Rows.Count, one more than the row count, to leave room for
            ' DEFAULT at index 0. With 2 templates the array holds DEFAULT and then the two names,
            ' and iCtr ends at 3.
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count)
            sPassStrArr(0) = "DEFAULT"
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "templatename")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            ' With no template rows, the result is a one-item array holding only DEFAULT.
            Dim sPassArr(0) As String
            sPassArr(0) = "DEFAULT"
            Return sPassArr
        End If
    End Function
    ''' <summary>
    ''' Lists the 'RFT' code table, the same key MakeRequisition joins for FunctionalTitleDescr, as
    ''' "code: descr". Returns Nothing when empty.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition functional titles")> _
    Public Function GetFunctionalTitles(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='RFT'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Lists the 'WO' code table, whose descriptions MakeRequisition reports as ReqReasonDescr.
    ''' Returns Nothing when empty.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition reasons")> _
    Public Function GetReqReasons(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='WO'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Lists the 'FTPT' code table, whose descriptions MakeRequisition reports as FTPTDescr.
    ''' Returns Nothing when empty.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition FTPT codes")> _
    Public Function GetFTPT(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='FTPT'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Lists the 'RT' code table, whose descriptions MakeRequisition reports as ReqTypeDescr.
    ''' Returns Nothing when empty.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition types")> _
    Public Function GetReqTypes(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='RT'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Lists the 'SG' code table, whose descriptions MakeRequisition reports as SalaryGradeDescr.
    ''' Returns Nothing when empty.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition salary grades")> _
    Public Function GetReqSalaryGrades(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='SG'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Lists the 'EE' code table as "code: descr". MakeRequisition reports the EEO value without a
    ''' description, so this list is the only place these descriptions come back.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition EEO classes")> _
    Public Function GetReqEEO(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='EE'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Lists the 'O1' code table, which MakeRequisition joins for OrgLevel1Descr. GetReqOrg2 to
    ''' GetReqOrg5 below differ only in the key, 'O2' to 'O5'.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition org level 1 codes")> _
    Public Function GetReqOrg1(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='O1'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same as GetReqOrg1 with wtable 'O2', matching OrgLevel2Descr.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition org level 2 codes")> _
    Public Function GetReqOrg2(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='O2'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same as GetReqOrg1 with wtable 'O3', matching OrgLevel3Descr.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition org level 3 codes")> _
    Public Function GetReqOrg3(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='O3'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same as GetReqOrg1 with wtable 'O4', matching OrgLevel4Descr.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition org level 4 codes")> _
    Public Function GetReqOrg4(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='O4'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same as GetReqOrg1 with wtable 'O5', matching OrgLevel5Descr.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition org level 5 codes")> _
    Public Function GetReqOrg5(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='O5'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Lists the 'RC' code table, which supplies the CostItem codes that AddRequisitionCost stores
    ''' and MakeRequisition describes. Returns Nothing when empty.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition cost items")> _
    Public Function GetCostItems(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='RC'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Lists the 'N2' code table, which supplies the NoteType codes that AddRequisitionNote stores
    ''' and MakeRequisition describes. Returns Nothing when empty.
    ''' </summary>
    <WebMethod(Description:="Get all possible Cyber Recruiter requisition note types")> _
    Public Function GetNoteTypes(ByVal Auth As String) As String()
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim sPassStrArr() As String = Nothing
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='N2'", con)
        da = New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        ds = New DataSet
        da.Fill(ds, "Main")
        con.Close()
        If ds.Tables("Main").Rows.Count > 0 Then
            Dim iCtr As Integer = 0
            ReDim sPassStrArr(ds.Tables("Main").Rows.Count - 1)
            For Each r As DataRow In ds.Tables("Main").Rows
                sPassStrArr(iCtr) = FN(r, "code") & ": " & FN(r, "descr")
                iCtr += 1
            Next
            Return sPassStrArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns its result by assigning to the function name. Case Else covers integers cast to
    ''' YesNo that match neither member.
    ''' </summary>
    Private Function TransYesNo(ByVal E As YesNo) As String
        Select Case E
            Case YesNo.Yes
                TransYesNo = "Y"
            Case YesNo.No
                TransYesNo = "N"
            Case Else
                TransYesNo = ""
        End Select
    End Function
    ''' <summary>
    ''' Returns True when any requisition code, trimmed of trailing spaces and upper-cased in SQL,
    ''' equals the value built from Req. CommandBehavior.CloseConnection ties the connection to the
    ''' reader, so rd.Close at the end also closes con.
    ''' </summary>
    Private Function ReqExists(ByVal Req As String, ByVal Auth As String) As Boolean
        ReqExists = False
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim rd As SqlClient.SqlDataReader
        con = New SqlConnection(FindConString(Auth))
        con.Open()
        cmd = New SqlCommand("select code from requisition where rtrim(upper(code))='" & FQ(TU(Req)) & "'", con)
        rd = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        If rd.HasRows = True Then
            ReqExists = True
        End If
        rd.Close()
    End Function
    ''' <summary>
    ''' Reads the CSKey value from a read-only HKEY_LOCAL_MACHINE subkey. Only when that value,
    ''' trimmed, is exactly 24 characters long does it decrypt the value with DecryptString using
    ''' Auth, and then it strips every double-quote character from the result. A missing key, or a
    ''' value of any other length, returns Nothing.
    ''' </summary>
    Private Function FindConString(ByVal Auth As String) As String
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\CydeVo\Cyber Recruiter", False)
        If key Is Nothing Then
        Else
            ' CStr turns a missing value (Nothing) into an empty string, which then fails the
            ' length check.
            Dim sTemp As String = CStr(key.GetValue("CSKey"))
            key.Close()
            ' The length test uses the trimmed value, but the untrimmed sTemp is what gets
            ' decrypted.
            If Len(Trim(sTemp)) = 24 Then
                Dim sTemp2 As String = DecryptString(Auth, sTemp)
                sTemp2 = Replace(sTemp2, """", "")
                Return (sTemp2)
            End If
        End If
        ' Callers pass the result straight to New SqlConnection. A Nothing result therefore
        ' surfaces only later, when Open throws because no connection string was set.
        Return Nothing
    End Function
End Class
