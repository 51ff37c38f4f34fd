Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports BrinoVel.TelneLio
Imports BrinoVel.TelneLio.AllCRFunctions
Imports System.Security

''' <summary>
''' Each web method takes an encrypted Auth string, turns it into a connection string through
''' FindConString and works against that database. The read methods return XML text or code lists.
''' The Add methods catch exceptions inside their Try blocks and return the message as the result.
''' The code-list methods have no Try block, so their errors reach the SOAP caller as faults.
''' </summary>
<WebService(Namespace:="CRVS"), _
 System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1), _
 ToolboxItem(False)> _
Public Class CRApplicants
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Web method parameters use this enum, so SOAP clients send the member name. TransPrimaryType
    ''' turns it into the single letter stored in the primaryemail and primaryphone columns: H for
    ''' Home and W for Work.
    ''' </summary>
    Public Enum PrimaryType
        Home
        Work
    End Enum
    ''' <summary>
    ''' Web method parameters use this enum for the grad, cancontact, active and reserves flags.
    ''' TransYesNo turns it into Y or N, and that letter is written straight into the insert text.
    ''' </summary>
    Public Enum YesNo
        Yes
        No
    End Enum

#Region "Private Functions"
    ''' <summary>
    ''' Builds one &lt;Applicant&gt; XML element with a PrimaryInformation block and optional child
    ''' sections. When Applnum is blank or not numeric, the result is never assigned and the
    ''' function returns Nothing, which the callers' concatenation treats as an empty string. con0
    ''' carries the setup reader, which stays open for the whole method. con runs each detail query
    ''' in turn. Two connections are needed because a SqlConnection without multiple active result
    ''' sets allows only one open reader at a time.
    ''' </summary>
    Private Function MakeApplication(Applnum As String, ByRef con0 As SqlConnection, ByRef con As SqlConnection) As String
        If Len(Trim(Applnum)) > 0 And IsNumeric(Applnum) Then
            Dim s As String
            s = ""
            ' The setup row supplies the caption attributes for Misc1 through Misc20, and only its
            ' first row is read. If setup has no rows, s stays empty and the method returns an
            ' empty string, so no Applicant element is produced even for an applicant that exists.
            Dim cm As New SqlCommand("select * from setup", con0)
            Dim setup As SqlDataReader = cm.ExecuteReader()
            If setup.HasRows Then
                setup.Read()
                ' The applnum attribute is written without escaping. The numeric check at the top
                ' of the method is what limits what can appear here.
                s = "<Applicant applnum=""" & Applnum & """>" & vbCrLf
                ' Four left outer joins to codetables, each filtered by its own wtable code (ST,
                ' ET, RF, SC), add the description columns aliased statusdescr, ethnicdescr,
                ' referralsourcedescr and homestatedescr. Because the joins are outer joins, an
                ' applicant whose code has no matching codetables row is still returned, with a
                ' null description.
                Dim cmd As New SqlCommand("select a.resume,a.coverletter,a.ssn,a.referralsource,a.birthcity,a.favoritecolor,a.petname,a.sslogin,a.pin,a.agreement,a.agreedate,a.AgreeSignature,a.maritalstatus,a.birthdate,a.othervet,a.disvet,a.vietnamvet,a.vetsep,a.medalvet,a.homephone,a.workphone,a.workext,a.cellphone,a.ethnic,a.hispanic,a.gender,a.handicap,a.email,a.workemail,a.primaryphone,a.primaryemail,a.applicationdate,a.status,a.statusdate,a.firstname,a.middlename,a.lastname,a.nickname,a.homestreet1,a.homestreet2,a.homecity,a.homestate,a.homezip,a.homecountry,a.misc1,a.misc2,a.misc3,a.misc4,a.misc5,a.misc6,a.misc7,a.misc8,a.misc9,a.misc10,a.misc11,a.misc12,a.misc13,a.misc14,a.misc15,a.misc16,a.misc17,a.misc18,a.misc19,a.misc20,ct.descr as statusdescr,ct2.descr as ethnicdescr,ct3.descr as referralsourcedescr,ct4.descr as homestatedescr from applicant a left outer join codetables ct on a.status=ct.code and ct.wtable='ST' left outer join codetables ct2 on a.ethnic=ct2.code and ct2.wtable='ET' left outer join codetables ct3 on a.referralsource=ct3.code and ct3.wtable='RF' left outer join codetables ct4 on a.homestate=ct4.code and ct4.wtable='SC' where a.applnum=" & FBN(Applnum), con)
                Dim rdr As SqlDataReader = cmd.ExecuteReader()
                ' Only the first matching row is read. When no applicant row exists,
                ' PrimaryInformation is left out, but the Applicant wrapper and any child sections
                ' below are still built. A consumer can therefore receive an Applicant element
                ' with no PrimaryInformation.
                If rdr.HasRows Then
                    rdr.Read()
                    s = s & "<PrimaryInformation>" & vbCrLf
                    ' Every plain value goes through SecurityElement.Escape, which replaces &, <,
                    ' >, double quote and apostrophe with entities. For example, O'Brien & Co
                    ' becomes O&apos;Brien &amp; Co, so the element text stays well-formed XML.
                    s = s & "<ApplicationDate>" & SecurityElement.Escape(FN(rdr, "applicationdate")) & "</ApplicationDate>" & vbCrLf
                    s = s & "<FirstName>" & SecurityElement.Escape(FN(rdr, "firstname")) & "</FirstName>" & vbCrLf
                    s = s & "<MiddleName>" & SecurityElement.Escape(FN(rdr, "middlename")) & "</MiddleName>" & vbCrLf
                    s = s & "<LastName>" & SecurityElement.Escape(FN(rdr, "lastname")) & "</LastName>" & vbCrLf
                    s = s & "<NickName>" & SecurityElement.Escape(FN(rdr, "nickname")) & "</NickName>" & vbCrLf
                    s = s & "<Status>" & SecurityElement.Escape(FN(rdr, "Status")) & "</Status>" & vbCrLf
                    s = s & "<StatusDescr>" & SecurityElement.Escape(FN(rdr, "statusdescr")) & "</StatusDescr>" & vbCrLf
                    s = s & "<HomeStreet1>" & SecurityElement.Escape(FN(rdr, "homestreet1")) & "</HomeStreet1>" & vbCrLf
                    s = s & "<HomeStreet2>" & SecurityElement.Escape(FN(rdr, "homestreet2")) & "</HomeStreet2>" & vbCrLf
                    s = s & "<HomeCity>" & SecurityElement.Escape(FN(rdr, "homecity")) & "</HomeCity>" & vbCrLf
                    s = s & "<HomeState>" & SecurityElement.Escape(FN(rdr, "homestate")) & "</HomeState>" & vbCrLf
                    s = s & "<HomeStateDescr>" & SecurityElement.Escape(FN(rdr, "homestatedescr")) & "</HomeStateDescr>" & vbCrLf
                    s = s & "<HomeZip>" & SecurityElement.Escape(FN(rdr, "homezip")) & "</HomeZip>" & vbCrLf
                    s = s & "<HomeCountry>" & SecurityElement.Escape(FN(rdr, "homecountry")) & "</HomeCountry>" & vbCrLf
                    ' Home, work and cell phones pass through FixPhone before escaping. WorkExt
                    ' and PrimaryPhone are emitted as stored.
                    s = s & "<HomePhone>" & SecurityElement.Escape(FixPhone(FN(rdr, "homephone"))) & "</HomePhone>" & vbCrLf
                    s = s & "<WorkPhone>" & SecurityElement.Escape(FixPhone(FN(rdr, "workphone"))) & "</WorkPhone>" & vbCrLf
                    s = s & "<WorkExt>" & SecurityElement.Escape(FN(rdr, "workext")) & "</WorkExt>" & vbCrLf
                    s = s & "<CellPhone>" & SecurityElement.Escape(FixPhone(FN(rdr, "cellphone"))) & "</CellPhone>" & vbCrLf
                    s = s & "<Email>" & SecurityElement.Escape(FN(rdr, "email")) & "</Email>" & vbCrLf
                    s = s & "<WorkEmail>" & SecurityElement.Escape(FN(rdr, "workemail")) & "</WorkEmail>" & vbCrLf
                    s = s & "<PrimaryEmail>" & SecurityElement.Escape(FN(rdr, "primaryemail")) & "</PrimaryEmail>" & vbCrLf
                    s = s & "<PrimaryPhone>" & SecurityElement.Escape(FN(rdr, "primaryphone")) & "</PrimaryPhone>" & vbCrLf
                    ' The SSN value passes through FixSSN before it is escaped.
                    s = s & "<SSN>" & SecurityElement.Escape(FixSSN(FN(rdr, "ssn"))) & "</SSN>" & vbCrLf
                    s = s & "<Ethnic>" & SecurityElement.Escape(FN(rdr, "ethnic")) & "</Ethnic>" & vbCrLf
                    s = s & "<EthnicDescr>" & SecurityElement.Escape(FN(rdr, "ethnicdescr")) & "</EthnicDescr>" & vbCrLf
                    s = s & "<Hispanic>" & SecurityElement.Escape(FN(rdr, "hispanic")) & "</Hispanic>" & vbCrLf
                    s = s & "<Gender>" & SecurityElement.Escape(FN(rdr, "gender")) & "</Gender>" & vbCrLf
                    s = s & "<MaritalStatus>" & SecurityElement.Escape(FN(rdr, "maritalstatus")) & "</MaritalStatus>" & vbCrLf
                    s = s & "<BirthDate>" & SecurityElement.Escape(FN(rdr, "birthdate")) & "</BirthDate>" & vbCrLf
                    s = s & "<Disabled>" & SecurityElement.Escape(FN(rdr, "handicap")) & "</Disabled>" & vbCrLf
                    s = s & "<OtherVet>" & SecurityElement.Escape(FN(rdr, "othervet")) & "</OtherVet>" & vbCrLf
                    s = s & "<VietnamVet>" & SecurityElement.Escape(FN(rdr, "vietnamvet")) & "</VietnamVet>" & vbCrLf
                    s = s & "<NewlySeparatedVet>" & SecurityElement.Escape(FN(rdr, "vetsep")) & "</NewlySeparatedVet>" & vbCrLf
                    s = s & "<ServiceMedalVet>" & SecurityElement.Escape(FN(rdr, "medalvet")) & "</ServiceMedalVet>" & vbCrLf
                    s = s & "<DisabledVet>" & SecurityElement.Escape(FN(rdr, "disvet")) & "</DisabledVet>" & vbCrLf
                    s = s & "<ReferralSource>" & SecurityElement.Escape(FN(rdr, "referralsource")) & "</ReferralSource>" & vbCrLf
                    s = s & "<ReferralSourceDescr>" & SecurityElement.Escape(FN(rdr, "referralsourcedescr")) & "</ReferralSourceDescr>" & vbCrLf
                    s = s & "<SSLogin>" & SecurityElement.Escape(FN(rdr, "sslogin")) & "</SSLogin>" & vbCrLf
                    s = s & "<PIN>" & SecurityElement.Escape(FN(rdr, "PIN")) & "</PIN>" & vbCrLf
                    s = s & "<AgreementSigned>" & SecurityElement.Escape(FN(rdr, "agreement")) & "</AgreementSigned>" & vbCrLf
                    s = s & "<AgreeDate>" & SecurityElement.Escape(FN(rdr, "agreedate")) & "</AgreeDate>" & vbCrLf
                    s = s & "<AgreeSignature>" & SecurityElement.Escape(FN(rdr, "agreesignature")) & "</AgreeSignature>" & vbCrLf
                    s = s & "<BirthCity>" & SecurityElement.Escape(FN(rdr, "birthcity")) & "</BirthCity>" & vbCrLf
                    s = s & "<FavoriteColor>" & SecurityElement.Escape(FN(rdr, "FavoriteColor")) & "</FavoriteColor>" & vbCrLf
                    s = s & "<PetName>" & SecurityElement.Escape(FN(rdr, "PetName")) & "</PetName>" & vbCrLf
                    ' Each MiscN element pairs the amiscNcaption column from the setup reader with
                    ' the miscN column from the applicant reader. The caption sits inside a
                    ' double-quoted attribute, and Escape turns any quote in it into &quot;, which
                    ' keeps the attribute closed. Renumbering one side without the other mislabels
                    ' the values.
                    s = s & "<Misc1 caption=""" & SecurityElement.Escape(FN(setup, "amisc1caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc1")) & "</Misc1>" & vbCrLf
                    s = s & "<Misc2 caption=""" & SecurityElement.Escape(FN(setup, "amisc2caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc2")) & "</Misc2>" & vbCrLf
                    s = s & "<Misc3 caption=""" & SecurityElement.Escape(FN(setup, "amisc3caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc3")) & "</Misc3>" & vbCrLf
                    s = s & "<Misc4 caption=""" & SecurityElement.Escape(FN(setup, "amisc4caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc4")) & "</Misc4>" & vbCrLf
                    s = s & "<Misc5 caption=""" & SecurityElement.Escape(FN(setup, "amisc5caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc5")) & "</Misc5>" & vbCrLf
                    s = s & "<Misc6 caption=""" & SecurityElement.Escape(FN(setup, "amisc6caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc6")) & "</Misc6>" & vbCrLf
                    s = s & "<Misc7 caption=""" & SecurityElement.Escape(FN(setup, "amisc7caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc7")) & "</Misc7>" & vbCrLf
                    s = s & "<Misc8 caption=""" & SecurityElement.Escape(FN(setup, "amisc8caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc8")) & "</Misc8>" & vbCrLf
                    s = s & "<Misc9 caption=""" & SecurityElement.Escape(FN(setup, "amisc9caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc9")) & "</Misc9>" & vbCrLf
                    s = s & "<Misc10 caption=""" & SecurityElement.Escape(FN(setup, "amisc10caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc10")) & "</Misc10>" & vbCrLf
                    s = s & "<Misc11 caption=""" & SecurityElement.Escape(FN(setup, "amisc11caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc11")) & "</Misc11>" & vbCrLf
                    s = s & "<Misc12 caption=""" & SecurityElement.Escape(FN(setup, "amisc12caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc12")) & "</Misc12>" & vbCrLf
                    s = s & "<Misc13 caption=""" & SecurityElement.Escape(FN(setup, "amisc13caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc13")) & "</Misc13>" & vbCrLf
                    s = s & "<Misc14 caption=""" & SecurityElement.Escape(FN(setup, "amisc14caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc14")) & "</Misc14>" & vbCrLf
                    s = s & "<Misc15 caption=""" & SecurityElement.Escape(FN(setup, "amisc15caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc15")) & "</Misc15>" & vbCrLf
                    s = s & "<Misc16 caption=""" & SecurityElement.Escape(FN(setup, "amisc16caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc16")) & "</Misc16>" & vbCrLf
                    s = s & "<Misc17 caption=""" & SecurityElement.Escape(FN(setup, "amisc17caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc17")) & "</Misc17>" & vbCrLf
                    s = s & "<Misc18 caption=""" & SecurityElement.Escape(FN(setup, "amisc18caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc18")) & "</Misc18>" & vbCrLf
                    s = s & "<Misc19 caption=""" & SecurityElement.Escape(FN(setup, "amisc19caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc19")) & "</Misc19>" & vbCrLf
                    s = s & "<Misc20 caption=""" & SecurityElement.Escape(FN(setup, "amisc20caption")) & """>" & SecurityElement.Escape(FN(rdr, "misc20")) & "</Misc20>" & vbCrLf
                    ' Long free text goes into CDATA. Any ]]> inside it is split across two CDATA
                    ' sections so it cannot end the section early. For example, a]]>b becomes
                    ' <![CDATA[a]]]]><![CDATA[>b]]>, which a parser reads back as a]]>b. The same
                    ' replacement is used for every CDATA field below.
                    s = s & "<Resume><![CDATA[" & Replace(FN(rdr, "resume"), "]]>", "]]]]><![CDATA[>") & "]]></Resume>" & vbCrLf
                    s = s & "<CoverLetter><![CDATA[" & Replace(FN(rdr, "CoverLetter"), "]]>", "]]]]><![CDATA[>") & "]]></CoverLetter>" & vbCrLf
                    s = s & "</PrimaryInformation>" & vbCrLf

                End If
                ' Each reader on con must be closed before the next ExecuteReader on that
                ' connection. With a reader still open, the next command on con throws
                ' InvalidOperationException.
                rdr.Close()

                ' Education rows get description columns from codetables entries DG (degree), MJ
                ' (major) and SL (school). All education rows for the applicant are returned, in
                ' the order the server produces them.
                Dim c2 As New SqlCommand("select e.degree,e.major,e.school,e.gpa,e.grad,e.gpa,e.gradyear,e.note,e.yearsattended,e.address1,e.address2, ct.descr as degreedescr, ct2.descr as majordescr, ct3.descr as schooldescr from education e left outer join codetables ct on e.degree=ct.code and ct.wtable='DG' left outer join codetables ct2 on e.major=ct2.code and ct2.wtable='MJ' left outer join codetables ct3 on e.school=ct3.code and ct3.wtable='SL' where e.applnum=" & FBN(Applnum), con)
                Dim r1 As SqlDataReader = c2.ExecuteReader()
                ' As in every section below, the wrapper element is written only when the query
                ' returns rows. An applicant with no education rows gets no EducationHistory
                ' element at all, rather than an empty one.
                If r1.HasRows Then
                    s = s & "<EducationHistory>" & vbCrLf
                    Do While r1.Read
                        s = s & "<Education>" & vbCrLf
                        s = s & "<School>" & SecurityElement.Escape(FN(r1, "school")) & "</School>" & vbCrLf
                        s = s & "<SchoolDescr>" & SecurityElement.Escape(FN(r1, "schooldescr")) & "</SchoolDescr>" & vbCrLf
                        s = s & "<Degree>" & SecurityElement.Escape(FN(r1, "Degree")) & "</Degree>" & vbCrLf
                        s = s & "<DegreeDescr>" & SecurityElement.Escape(FN(r1, "Degreedescr")) & "</DegreeDescr>" & vbCrLf
                        s = s & "<Major>" & SecurityElement.Escape(FN(r1, "Major")) & "</Major>" & vbCrLf
                        s = s & "<MajorDescr>" & SecurityElement.Escape(FN(r1, "Majordescr")) & "</MajorDescr>" & vbCrLf
                        s = s & "<GPA>" & SecurityElement.Escape(FN(r1, "gpa")) & "</GPA>" & vbCrLf
                        s = s & "<Graduated>" & SecurityElement.Escape(FN(r1, "grad")) & "</Graduated>" & vbCrLf
                        s = s & "<GradYear>" & SecurityElement.Escape(FN(r1, "gradyear")) & "</GradYear>" & vbCrLf
                        s = s & "<YearsAttended>" & SecurityElement.Escape(FN(r1, "YearsAttended")) & "</YearsAttended>" & vbCrLf
                        s = s & "<Note><![CDATA[" & Replace(FN(r1, "note"), "]]>", "]]]]><![CDATA[>") & "]]></Note>" & vbCrLf
                        s = s & "<Address1>" & SecurityElement.Escape(FN(r1, "address1")) & "</Address1>" & vbCrLf
                        s = s & "<Address2>" & SecurityElement.Escape(FN(r1, "address2")) & "</Address2>" & vbCrLf
                        s = s & "</Education>" & vbCrLf
                    Loop
                    s = s & "</EducationHistory>" & vbCrLf
                End If
                r1.Close()

                ' This query selects every column, so each name read through FN below must exist
                ' in prevemp. The stored salary column is emitted as EndSalary, which matches how
                ' AddApplicantPreviousEmployment writes EndSalary into salary.
                Dim c3 As New SqlCommand("select * from prevemp p where p.applnum=" + FBN(Applnum), con)
                Dim r3 As SqlDataReader = c3.ExecuteReader
                If r3.HasRows Then
                    s = s & "<PreviousEmploymentHistory>" & vbCrLf
                    Do While r3.Read
                        s = s & "<PreviousEmployment>" & vbCrLf
                        s = s & "<Employer>" & SecurityElement.Escape(FN(r3, "Employer")) & "</Employer>" & vbCrLf
                        s = s & "<JobTitle>" & SecurityElement.Escape(FN(r3, "JobTitle")) & "</JobTitle>" & vbCrLf
                        s = s & "<FromDate>" & SecurityElement.Escape(FN(r3, "fromdate")) & "</FromDate>" & vbCrLf
                        s = s & "<ToDate>" & SecurityElement.Escape(FN(r3, "todate")) & "</ToDate>" & vbCrLf
                        s = s & "<BeginSalary>" & SecurityElement.Escape(FN(r3, "beginsalary")) & "</BeginSalary>" & vbCrLf
                        s = s & "<EndSalary>" & SecurityElement.Escape(FN(r3, "salary")) & "</EndSalary>" & vbCrLf
                        s = s & "<Per>" & SecurityElement.Escape(FN(r3, "per")) & "</Per>" & vbCrLf
                        s = s & "<Supervisor>" & SecurityElement.Escape(FN(r3, "Supervisor")) & "</Supervisor>" & vbCrLf
                        s = s & "<BusinessType>" & SecurityElement.Escape(FN(r3, "BusinessType")) & "</BusinessType>" & vbCrLf
                        s = s & "<Note><![CDATA[" & Replace(FN(r3, "note"), "]]>", "]]]]><![CDATA[>") & "]]></Note>" & vbCrLf
                        s = s & "<Address1>" & SecurityElement.Escape(FN(r3, "Address1")) & "</Address1>" & vbCrLf
                        s = s & "<Address2>" & SecurityElement.Escape(FN(r3, "Address2")) & "</Address2>" & vbCrLf
                        s = s & "<Phone>" & SecurityElement.Escape(FN(r3, "Phone")) & "</Phone>" & vbCrLf
                        s = s & "<CanContact>" & SecurityElement.Escape(FN(r3, "CanContact")) & "</CanContact>" & vbCrLf
                        s = s & "<LeaveReason><![CDATA[" & Replace(FN(r3, "LeaveReason"), "]]>", "]]]]><![CDATA[>") & "]]></LeaveReason>" & vbCrLf
                        s = s & "<Responsibilities><![CDATA[" & Replace(FN(r3, "Responsibilities"), "]]>", "]]]]><![CDATA[>") & "]]></Responsibilities>" & vbCrLf
                        s = s & "</PreviousEmployment>" & vbCrLf
                    Loop
                    s = s & "</PreviousEmploymentHistory>" & vbCrLf
                End If
                r3.Close()

                ' The skill code is joined to codetables entries with wtable SK. The description
                ' column is not aliased, so it is read back under the name descr. The stored
                ' comment column is emitted as Note.
                Dim c7 As New SqlCommand("select s.skill,s.years,s.comment,ct.descr from skills s left outer join codetables ct on s.skill=ct.code and ct.wtable='SK' where s.applnum=" + FBN(Applnum), con)
                Dim r7 As SqlDataReader = c7.ExecuteReader
                If r7.HasRows Then
                    s = s & "<Skills>" & vbCrLf
                    Do While r7.Read
                        s = s & "<Skill>" & vbCrLf
                        s = s & "<SkillCode>" & SecurityElement.Escape(FN(r7, "skill")) & "</SkillCode>" & vbCrLf
                        s = s & "<SkillDescr>" & SecurityElement.Escape(FN(r7, "descr")) & "</SkillDescr>" & vbCrLf
                        s = s & "<Years>" & SecurityElement.Escape(FN(r7, "years")) & "</Years>" & vbCrLf
                        s = s & "<Note><![CDATA[" & Replace(FN(r7, "comment"), "]]>", "]]]]><![CDATA[>") & "]]></Note>" & vbCrLf
                        s = s & "</Skill>" & vbCrLf
                    Loop
                    s = s & "</Skills>" & vbCrLf
                End If
                r7.Close()

                ' This query selects every column from militaryhistory. The finalrank column is
                ' emitted as Rank, mirroring AddApplicantMilitaryHistory, which writes its Rank
                ' parameter into finalrank.
                Dim c4 As New SqlCommand("select * from militaryhistory where applnum=" & FBN(Applnum), con)
                Dim r4 As SqlDataReader = c4.ExecuteReader
                If r4.HasRows Then
                    s = s & "<MilitaryHistory>" & vbCrLf
                    Do While r4.Read
                        s = s & "<Military>" & vbCrLf
                        s = s & "<Branch>" & SecurityElement.Escape(FN(r4, "branch")) & "</Branch>" & vbCrLf
                        s = s & "<Rank>" & SecurityElement.Escape(FN(r4, "finalrank")) & "</Rank>" & vbCrLf
                        s = s & "<DateEntered>" & SecurityElement.Escape(FN(r4, "DateEntered")) & "</DateEntered>" & vbCrLf
                        s = s & "<DateDischarged>" & SecurityElement.Escape(FN(r4, "Datedischarged")) & "</DateDischarged>" & vbCrLf
                        s = s & "<SerialNo>" & SecurityElement.Escape(FN(r4, "SerialNo")) & "</SerialNo>" & vbCrLf
                        s = s & "<Reserves>" & SecurityElement.Escape(FN(r4, "Reserves")) & "</Reserves>" & vbCrLf
                        s = s & "<Specialty><![CDATA[" & Replace(FN(r4, "Specialty"), "]]>", "]]]]><![CDATA[>") & "]]></Specialty>" & vbCrLf
                        s = s & "<Note><![CDATA[" & Replace(FN(r4, "note"), "]]>", "]]]]><![CDATA[>") & "]]></Note>" & vbCrLf
                        s = s & "</Military>" & vbCrLf
                    Loop
                    s = s & "</MilitaryHistory>" & vbCrLf
                End If
                r4.Close()

                ' Clearance type and agency descriptions come from codetables entries SECTYPE and
                ' SECAG. These are the same lists returned by GetSecurityClearanceTypes and
                ' GetSecurityClearanceAgencies.
                Dim c6 As New SqlCommand("select sc.clearancetype,sc.agency,sc.dateattained,sc.dateexpires,sc.investigationdate,sc.investigationtype,sc.note,sc.active,ct.descr as clearancetypedescr, ct2.descr as agencydescr from securityclearance sc left outer join codetables ct on sc.clearancetype=ct.code and ct.wtable='SECTYPE' left outer join codetables ct2 on sc.agency=ct2.code and ct2.wtable='SECAG' where sc.applnum=" & FBN(Applnum), con)
                Dim r6 As SqlDataReader = c6.ExecuteReader
                If r6.HasRows Then
                    s = s & "<SecurityClearances>" & vbCrLf
                    Do While r6.Read
                        s = s & "<SecurityClearance>" & vbCrLf
                        s = s & "<ClearanceType>" & SecurityElement.Escape(FN(r6, "ClearanceType")) & "</ClearanceType>" & vbCrLf
                        s = s & "<ClearanceTypeDescr>" & SecurityElement.Escape(FN(r6, "ClearanceTypedescr")) & "</ClearanceTypeDescr>" & vbCrLf
                        s = s & "<Agency>" & SecurityElement.Escape(FN(r6, "Agency")) & "</Agency>" & vbCrLf
                        s = s & "<AgencyDescr>" & SecurityElement.Escape(FN(r6, "Agencydescr")) & "</AgencyDescr>" & vbCrLf
                        s = s & "<DateAttained>" & SecurityElement.Escape(FN(r6, "DateAttained")) & "</DateAttained>" & vbCrLf
                        s = s & "<DateExpires>" & SecurityElement.Escape(FN(r6, "DateExpires")) & "</DateExpires>" & vbCrLf
                        s = s & "<InvestigationType>" & SecurityElement.Escape(FN(r6, "InvestigationType")) & "</InvestigationType>" & vbCrLf
                        s = s & "<InvestigationDate>" & SecurityElement.Escape(FN(r6, "Investigationdate")) & "</InvestigationDate>" & vbCrLf
                        s = s & "<Active>" & SecurityElement.Escape(FN(r6, "Active")) & "</Active>" & vbCrLf
                        s = s & "<Note><![CDATA[" & Replace(FN(r6, "note"), "]]>", "]]]]><![CDATA[>") & "]]></Note>" & vbCrLf
                        s = s & "</SecurityClearance>" & vbCrLf
                    Loop
                    s = s & "</SecurityClearances>" & vbCrLf
                End If
                r6.Close()

                ' The recruiter column is joined to login.userid to obtain the author's username,
                ' and the note type is joined to codetables NT. A note whose recruiter has no
                ' login row still appears, with an empty AuthorName after escaping.
                Dim c5 As New SqlCommand("select n.recruiter,n.note,n.notetype,n.notedate,n.followup,l.username,ct.descr from appnote n left outer join codetables ct on n.notetype=ct.code and ct.wtable='NT' left outer join login l on n.recruiter=l.userid where n.applnum=" + FBN(Applnum), con)
                Dim r5 As SqlDataReader = c5.ExecuteReader
                If r5.HasRows Then
                    s = s & "<Notes>" & vbCrLf
                    Do While r5.Read
                        s = s & "<Note>" & vbCrLf
                        s = s & "<Author>" & SecurityElement.Escape(FN(r5, "recruiter")) & "</Author>" & vbCrLf
                        s = s & "<AuthorName>" & SecurityElement.Escape(FN(r5, "username")) & "</AuthorName>" & vbCrLf
                        s = s & "<NoteDate>" & SecurityElement.Escape(FN(r5, "notedate")) & "</NoteDate>" & vbCrLf
                        s = s & "<FollowupDate>" & SecurityElement.Escape(FN(r5, "Followup")) & "</FollowupDate>" & vbCrLf
                        s = s & "<NoteType>" & SecurityElement.Escape(FN(r5, "NoteType")) & "</NoteType>" & vbCrLf
                        s = s & "<NoteTypeDescr>" & SecurityElement.Escape(FN(r5, "descr")) & "</NoteTypeDescr>" & vbCrLf
                        s = s & "<NoteText><![CDATA[" & Replace(FN(r5, "note"), "]]>", "]]]]><![CDATA[>") & "]]></NoteText>" & vbCrLf
                        s = s & "</Note>" & vbCrLf
                    Loop
                    s = s & "</Notes>" & vbCrLf
                End If
                r5.Close()

                ' The closing tag is appended whenever the setup row exists, regardless of which
                ' sections above were emitted.
                s = s & "</Applicant>" & vbCrLf
            End If
            ' The setup reader is closed last because it has held con0 open through every detail
            ' query. The result is assigned only here, after all the sections have been added.
            setup.Close()
            MakeApplication = s
        End If
    End Function
    ''' <summary>
    ''' A size of -1 declares the parameter as varchar(max), so no value is cut at the parameter
    ''' level. Nothing is replaced by an empty string because SqlClient treats a parameter whose
    ''' Value is null as not supplied and fails the command. As a result, omitted optional values
    ''' are stored as empty strings, not NULL.
    ''' </summary>
    Private Shared Sub AddParam(cmd As SqlCommand, name As String, value As String)
        cmd.Parameters.Add(name, SqlDbType.VarChar, -1).Value = If(value, "")
    End Sub

    ''' <summary>
    ''' Reads the CSKey value from a read-only HKLM subkey and uses it to decrypt Auth into a
    ''' connection string, removing all double quotes from the result. It returns Nothing when the
    ''' subkey is missing or CSKey is not exactly 24 characters after trimming. Callers pass that
    ''' Nothing into a new SqlConnection, whose Open then fails. The registry is read again on every
    ''' call.
    ''' </summary>
    Private Function FindConString(Auth As String) As String
        Dim conKey As Microsoft.Win32.RegistryKey
        conKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\CydeVo\Cyber Recruiter", False)
        If conKey Is Nothing Then Exit Function

        Dim csKey, s As String

        ' GetValue returns Object and is converted implicitly to String. A missing value becomes
        ' Nothing, Trim turns it into an empty string, and the length test below then skips
        ' decryption.
        csKey = conKey.GetValue("CSKey")
        conKey.Close()

        If Len(Trim(csKey)) = 24 Then
            s = AllCRFunctions.DecryptString(Auth, csKey)
            s = Replace(s, """", "")
            FindConString = s
        End If

    End Function

    ''' <summary>
    ''' Case Else covers numeric values outside the enum, giving an empty letter. The result can
    ''' only be H, W or empty, and the callers write it between quotes directly in the SQL text.
    ''' </summary>
    Private Function TransPrimaryType(E As PrimaryType) As String
        Select Case E
            Case PrimaryType.Home
                TransPrimaryType = "H"
            Case PrimaryType.Work
                TransPrimaryType = "W"
            Case Else
                TransPrimaryType = ""
        End Select
    End Function
    ''' <summary>
    ''' As with TransPrimaryType, the only possible results are Y, N or empty, and callers inline
    ''' them into insert statements.
    ''' </summary>
    Private Function TransYesNo(E As YesNo) As String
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
    ''' Checks whether a requisition code exists on a connection of its own, built from Auth again,
    ''' and returns True when at least one row matches. The stored code is trimmed on the right and
    ''' uppercased in SQL before it is compared with TU(Req). CommandBehavior.CloseConnection makes
    ''' D.Close also close st, so the connection does not outlive the check.
    ''' </summary>
    Private Function ReqExists(Req As String, Auth As String) As Boolean
        ReqExists = False
        Dim C As SqlCommand
        Dim s As String
        Dim D As SqlDataReader
        Dim st As SqlConnection

        s = FindConString(Auth)

        st = New SqlConnection(s)

        st.Open()
        C = New SqlCommand("select code from requisition where rtrim(upper(code))=@code", st)
        AddParam(C, "@code", AllCRFunctions.TU(Req))
        D = C.ExecuteReader(CommandBehavior.CloseConnection)

        If D.HasRows Then
            ReqExists = True
        End If

        D.Close()
    End Function

#End Region

    <WebMethod(Description:="Get applicant by applicant number")> _
    Public Function GetApplicantByApplnum(Applnum As Integer, Auth As String) As String
        GetApplicantByApplnum = ""
        If Applnum > 0 Then
            Try
                Dim s As String
                Dim cmd As SqlCommand
                Dim adp As SqlDataAdapter
                Dim ds As DataSet
                Dim con As New SqlConnection(FindConString(Auth))
                Dim con2 As New SqlConnection(FindConString(Auth))

                ' con serves the adapter query and then becomes MakeApplication's con0 for the
                ' setup reader. con2 runs the detail readers.
                con.Open()
                con2.Open()
                cmd = New SqlCommand("select applnum from applicant where applnum=" & Applnum.ToString, con)

                adp = New SqlDataAdapter

                adp.SelectCommand = cmd
                ds = New DataSet
                ' Fill reads every row into the DataSet before the loop starts, so con has no open
                ' reader when MakeApplication opens the setup reader on it. Because con was opened
                ' explicitly, Fill leaves it open.
                adp.Fill(ds, "Main")

                If ds.Tables("Main").Rows.Count > 0 Then
                    s = "<Applicants>" & vbCrLf
                    Dim dr As DataRow
                    For Each dr In ds.Tables("Main").Rows
                        ' Each row's applnum is passed as text to MakeApplication, and the
                        ' fragments are joined inside one Applicants root element.
                        s = s & MakeApplication(AllCRFunctions.FN(dr, "applnum"), con, con2) & vbCrLf
                    Next
                    s = s & "</Applicants>" & vbCrLf
                    GetApplicantByApplnum = s
                Else
                    GetApplicantByApplnum = "No Applicants Found"
                End If
                con.Close()
                con2.Close()
            Catch Ex As Exception
                GetApplicantByApplnum = Ex.ToString
            End Try

        Else
            GetApplicantByApplnum = "No applicant number provided"
        End If
    End Function

    <WebMethod(Description:="Get applicants by overall status")> _
    Public Function GetApplicantsByStatus(StatusList As String, Auth As String) As String
        GetApplicantsByStatus = ""
        If Len(Trim(StatusList)) > 0 Then
            Try
                Dim s As String
                Dim cmd As SqlCommand
                Dim adp As SqlDataAdapter
                Dim ds As DataSet
                Dim con As New SqlConnection(FindConString(Auth))
                Dim con2 As New SqlConnection(FindConString(Auth))

                con.Open()
                con2.Open()
                ' Split produces one entry per comma-separated item. For example, three codes give
                ' entries 0 to 2 and UBound 2.
                Dim sts() As String = Split(AllCRFunctions.BE(AllCRFunctions.TU(StatusList), ","), ",")
                sts(0) = "SDGKLSGJ" & sts(0)
                sts(UBound(sts)) = sts(UBound(sts)) & "LKSDJG"
                Dim pn As String = ""
                ' One parameter is bound per entry, so the list values never enter the SQL text.
                ' For three entries, pn builds to @st0,@st1,@st2 and the query becomes select
                ' applnum from applicant where status in (@st0,@st1,@st2). The command text is set
                ' after the loop because pn is complete only then.
                cmd = New SqlCommand("", con)
                For i As Integer = 0 To UBound(sts)
                    If i > 0 Then pn = pn & ","
                    pn = pn & "@st" & i
                    AddParam(cmd, "@st" & i, sts(i))
                Next
                cmd.CommandText = "select applnum from applicant where status in (" & pn & ")"

                adp = New SqlDataAdapter

                adp.SelectCommand = cmd
                ds = New DataSet
                adp.Fill(ds, "Main")

                If ds.Tables("Main").Rows.Count > 0 Then
                    s = "<Applicants>" & vbCrLf
                    Dim dr As DataRow
                    For Each dr In ds.Tables("Main").Rows
                        s = s & MakeApplication(AllCRFunctions.FN(dr, "applnum"), con, con2) & vbCrLf
                    Next
                    s = s & "</Applicants>" & vbCrLf
                    GetApplicantsByStatus = s
                Else
                    GetApplicantsByStatus = "No Applicants Found"
                End If
                con.Close()
                con2.Close()
            Catch Ex As Exception
                GetApplicantsByStatus = Ex.ToString
            End Try

        Else
            GetApplicantsByStatus = "No statuses provided"
        End If
    End Function

    <WebMethod(Description:="Get applicants attached to a particular requisition")> _
    Public Function GetApplicantsByReq(Req As String, Auth As String) As String
        GetApplicantsByReq = ""
        If Len(Trim(Req)) > 0 Then
            Try
                Dim s As String
                Dim cmd As SqlCommand
                Dim adp As SqlDataAdapter
                Dim ds As DataSet
                Dim con As New SqlConnection(FindConString(Auth))
                Dim con2 As New SqlConnection(FindConString(Auth))

                con.Open()
                con2.Open()
                ' The correlated count() test is an existence check against appreq. Each applicant
                ' row appears once even when several appreq rows carry the same code, which a join
                ' would repeat. Stored codes are trimmed and uppercased before comparison.
                cmd = New SqlCommand("select applnum from applicant where (select count(*) from appreq where appreq.applnum=applicant.applnum and rtrim(upper(appreq.reqcode))=@req)>0", con)
                AddParam(cmd, "@req", AllCRFunctions.TU(Req))

                adp = New SqlDataAdapter

                adp.SelectCommand = cmd
                ds = New DataSet
                adp.Fill(ds, "Main")

                If ds.Tables("Main").Rows.Count > 0 Then
                    s = "<Applicants>" & vbCrLf
                    Dim dr As DataRow
                    For Each dr In ds.Tables("Main").Rows
                        s = s & MakeApplication(AllCRFunctions.FN(dr, "applnum"), con, con2) & vbCrLf
                    Next
                    s = s & "</Applicants>" & vbCrLf
                    GetApplicantsByReq = s
                Else
                    GetApplicantsByReq = "No Applicants Found"
                End If
                con.Close()
                con2.Close()
            Catch Ex As Exception
                GetApplicantsByReq = Ex.ToString
            End Try

        Else
            GetApplicantsByReq = "No requisition provided"
        End If
    End Function

    <WebMethod(Description:="Add an applicant to Cyber Recruiter")> _
   Public Function AddApplicant(AppDate As String, Status As String, StatusDate As String, FName As String, MName As String, LName As String, Add1 As String, Add2 As String, City As String, State As String, Zip As String, Country As String, HomePhone As String, WorkPhone As String, WorkExt As String, Email As String, WorkEmail As String, PrimaryEmail As PrimaryType, PrimaryPhone As PrimaryType, CellPhone As String, Hispanic As String, Ethnic As String, Gender As String, SSN As String, xResume As String, xCoverLetter As String, SSLogin As String, PIN As String, ReferralSource As String, Req As String, Auth As String) As String
        AddApplicant = ""
        Dim AD, SD As String
        Dim con, con2 As SqlConnection
        Dim S2, Re As String

        SD = ""
        ' When Status is blank the applicant is stored with status NEW. The same value is also
        ' used for the appreq status further down.
        S2 = "NEW"
        If Len(Trim(Status)) > 0 Then S2 = Status

        ' An AppDate that is blank or rejected by IsDate becomes today's date in MM/dd/yyyy form.
        ' A StatusDate that fails the same test copies AD. For example, AppDate bogus and
        ' StatusDate empty both end up as today's date.
        If Len(Trim(AppDate)) > 0 And IsDate(AppDate) Then
            AD = AppDate
        Else
            AD = Today.ToString("MM/dd/yyyy")
        End If
        If Len(Trim(StatusDate)) > 0 And IsDate(StatusDate) Then
            SD = StatusDate
        Else : SD = AD
        End If

        ' The name checks return before any connection is built, so rejected requests cause no
        ' database work.
        If Len(Trim(FName)) <= 0 Then
            Return "First Name cannot be blank"
        End If
        If Len(Trim(LName)) <= 0 Then
            Return "Last Name cannot be blank"
        End If

        Dim stg As String
        stg = FindConString(Auth)
        Re = ""
        ' Both connections are built and opened before the Try block. An exception while building
        ' or opening them is not turned into a result string. con2 is used only by
        ' PopAppReqQuestions.
        con = New SqlConnection(stg)
        con2 = New SqlConnection(stg)
        con.Open()
        con2.Open()

        Try
            Dim ss As String
            ' The dates go through FBD and the two primary-type letters are inlined. Every other
            ' caller value is a parameter. Each row is stamped with changedby API and the server's
            ' current date and time.
            ss = "insert applicant(applicationdate,firstname,middlename,lastname,HomeStreet1,HomeStreet2,homecity,homestate,homezip,homecountry,homephone,workphone,workext,email,workemail,PrimaryEmail,PrimaryPhone,cellphone,hispanic,ethnic,gender,ssn,status,statusdate,resume,coverletter,sslogin,pin,referralsource,changedby,changedate,changetime) "
            ss = ss & "values(" & FBD(AD) & ",@fname,@mname,@lname,@add1,@add2,@city,@state,@zip,@country,@homephone,@workphone,@workext,@email,@workemail,'" & TransPrimaryType(PrimaryEmail) & "','" & TransPrimaryType(PrimaryPhone) & "',@cellphone,@hispanic,@ethnic,@gender,@ssn,@status," & FBD(SD) & ",@resume,@coverletter,@sslogin,@pin,@referralsource,'API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')"
            ' The second statement in the same batch returns the identity created by the insert.
            ' ExecuteScalar returns the first column of the first row of the first result set. The
            ' insert produces no result set, so the selected applnum comes back.
            ss = ss & "; select applnum from applicant where applnum=@@IDENTITY"
            Dim ac As SqlCommand
            ac = New SqlCommand(ss, con)
            ' Each text value is passed through FL with a per-column number before binding. Resume
            ' and cover letter are bound without it.
            AddParam(ac, "@fname", AllCRFunctions.FL(FName, 30))
            AddParam(ac, "@mname", AllCRFunctions.FL(MName, 20))
            AddParam(ac, "@lname", AllCRFunctions.FL(LName, 30))
            AddParam(ac, "@add1", AllCRFunctions.FL(Add1, 100))
            AddParam(ac, "@add2", AllCRFunctions.FL(Add2, 100))
            AddParam(ac, "@city", AllCRFunctions.FL(City, 30))
            AddParam(ac, "@state", AllCRFunctions.FL(State, 2))
            AddParam(ac, "@zip", AllCRFunctions.FL(Zip, 10))
            AddParam(ac, "@country", AllCRFunctions.FL(Country, 30))
            ' Home phone, work phone, cell phone and SSN pass through AllNumeric before FL.
            AddParam(ac, "@homephone", AllCRFunctions.FL(AllCRFunctions.AllNumeric(HomePhone), 25))
            AddParam(ac, "@workphone", AllCRFunctions.FL(AllCRFunctions.AllNumeric(WorkPhone), 25))
            AddParam(ac, "@workext", AllCRFunctions.FL(WorkExt, 15))
            AddParam(ac, "@email", AllCRFunctions.FL(Email, 100))
            AddParam(ac, "@workemail", AllCRFunctions.FL(WorkEmail, 100))
            AddParam(ac, "@cellphone", AllCRFunctions.FL(AllCRFunctions.AllNumeric(CellPhone), 25))
            AddParam(ac, "@hispanic", AllCRFunctions.FL(Hispanic, 1))
            AddParam(ac, "@ethnic", AllCRFunctions.FL(Ethnic, 50))
            AddParam(ac, "@gender", AllCRFunctions.FL(Gender, 1))
            AddParam(ac, "@ssn", AllCRFunctions.FL(AllCRFunctions.AllNumeric(SSN), 11))
            AddParam(ac, "@status", AllCRFunctions.FL(S2, 50))
            AddParam(ac, "@resume", xResume)
            AddParam(ac, "@coverletter", xCoverLetter)
            AddParam(ac, "@sslogin", AllCRFunctions.FL(SSLogin, 100))
            AddParam(ac, "@pin", AllCRFunctions.FL(PIN, 300))
            AddParam(ac, "@referralsource", AllCRFunctions.FL(ReferralSource, 50))
            ' Re now holds the new applnum as text. It is reused in the later statements and
            ' returned as the method result.
            Re = ac.ExecuteScalar.ToString

            ' create an apphistory record
            Dim ac2 As SqlCommand
            ' Adds an apphistory row recording the creation, using today's date. Re is inlined as
            ' text here.
            ac2 = New SqlCommand("insert apphistory(applnum,histdate,histtype,prettyhistory,changedby,changedate,changetime) values(" & Re & ",'" & Today.ToString("MM/dd/yyyy") & "','Applicant added','Applicant added','API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')", con)
            ac2.ExecuteNonQuery()

            '' create an appreq record if necessary
            If Len(Trim(Req)) > 0 And Len(Trim(Req)) <= 50 Then
                If ReqExists(Req, Auth) Then
                    Dim ar As Integer = 0
                    Dim ac3 As SqlCommand
                    ' This uses the same batch pattern as the applicant insert. The appreq row is
                    ' inserted, and the select returns its seq identity, which is assigned to the
                    ' Integer ar by implicit conversion.
                    ac3 = New SqlCommand("insert appreq(applnum,assigndate,statusdate,status,reqcode,changedby,changedate,changetime) values(" & FBN(Re) & "," & FBD(AD) & "," & FBD(SD) & ",@status,@req,'API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "'); select seq from appreq where seq=@@IDENTITY", con)
                    AddParam(ac3, "@status", AllCRFunctions.TU(AllCRFunctions.FL(S2, 50)))
                    AddParam(ac3, "@req", AllCRFunctions.TU(AllCRFunctions.FL(Req, 50)))
                    ar = ac3.ExecuteScalar()

                    ' create a reqhistory record
                    Dim ac4 As SqlCommand
                    ' Two reqhistory texts are stored. histtype holds HTML markup linking to the
                    ' applicant's detail and resume pages, and prettyhistory holds plain text.
                    ' Both embed the name that FindApplicantName looks up on con.
                    ac4 = New SqlCommand("insert reqhistory(code,histdate,histtype,prettyhistory,changedby,changedate,changetime) values(@code," & FBD(AD) & ",@histtype,@pretty,'API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')", con)
                    AddParam(ac4, "@code", AllCRFunctions.TU(Req))
                    AddParam(ac4, "@histtype", "Applicant Assigned (<a href=AppDetail.aspx?applnum=" & FBN(Re) & ">" & AllCRFunctions.FindApplicantName(FBN(Re), con) & "</A>)  <a href=PrintResume.aspx?applnum=" & FBN(Re) & " TARGET=""_blank"">Resume</A>")
                    AddParam(ac4, "@pretty", "Applicant Assigned (" & AllCRFunctions.FindApplicantName(FBN(Re), con) & ")")
                    ac4.ExecuteNonQuery()


                    ' pop app req questions
                    AllCRFunctions.PopAppReqQuestions(Re, Req, LTrim(Str(ar)), con, con2, "API")
                End If
            End If


        Catch Ex As Exception
            ' The error text replaces Re. The inserts are not wrapped in a transaction, so a
            ' failure after the applicant insert leaves the rows already written in place while
            ' the caller receives only the message.
            Re = AllCRFunctions.FixEx(Ex)
        End Try

        con.Close()
        con2.Close()


        AddApplicant = Re

    End Function

    <WebMethod(Description:="Add an education record to an applicant")> _
    Public Function AddApplicantEducation(Applnum As String, School As String, Degree As String, Major As String, GPA As String, Grad As YesNo, GradYear As String, YearsAttended As String, Address1 As String, Address2 As String, Note As String, Auth As String) As String
        If Len(Trim(Applnum)) > 0 And IsNumeric(Applnum) Then
        Else
            Return "Applicant number invalid"
        End If
        If Len(Trim(School)) <= 0 Then
            Return "School cannot be blank"
        End If

        Dim con As SqlConnection
        Dim s As String
        Dim y As String

        AddApplicantEducation = ""
        y = FindConString(Auth)
        con = New SqlConnection(y)
        Try
            ' Only the applnum and the Y/N graduation letter are inlined. The Note is bound
            ' without FL, and the other values go through FL first.
            s = "insert education(applnum,degree,major,school,gpa,grad,gradyear,yearsattended,address1,address2,note,changedby,changedate,changetime) values(" & FBN(Applnum) & ",@degree,@major,@school,@gpa,'" & TransYesNo(Grad) & "',@gradyear,@yearsattended,@address1,@address2,@note,'API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')"
            Dim ic10 As SqlCommand
            ic10 = New SqlCommand(s, con)
            AddParam(ic10, "@degree", AllCRFunctions.FL(Degree, 50))
            AddParam(ic10, "@major", AllCRFunctions.FL(Major, 50))
            AddParam(ic10, "@school", AllCRFunctions.FL(School, 50))
            AddParam(ic10, "@gpa", AllCRFunctions.FL(GPA, 10))
            AddParam(ic10, "@gradyear", AllCRFunctions.FL(GradYear, 4))
            AddParam(ic10, "@yearsattended", AllCRFunctions.FL(YearsAttended, 25))
            AddParam(ic10, "@address1", AllCRFunctions.FL(Address1, 80))
            AddParam(ic10, "@address2", AllCRFunctions.FL(Address2, 80))
            AddParam(ic10, "@note", Note)
            con.Open()
            ic10.ExecuteNonQuery()
            con.Close()
            AddApplicantEducation = "Education record added successfully"
        Catch Ex As Exception
            AddApplicantEducation = AllCRFunctions.FixEx(Ex)
        Finally
            con.Close()
        End Try

    End Function

    <WebMethod(Description:="Add a previous employment record to an applicant")> _
    Public Function AddApplicantPreviousEmployment(Applnum As String, Employer As String, JobTitle As String, Phone As String, FromDate As String, ToDate As String, BeginSalary As String, EndSalary As String, Per As String, Supervisor As String, BusinessType As String, Address1 As String, Address2 As String, Note As String, LeaveReason As String, Responsibilities As String, CanContact As YesNo, Auth As String) As String
        If Len(Trim(Applnum)) > 0 And IsNumeric(Applnum) Then
        Else
            Return "Applicant number invalid"
        End If
        If Len(Trim(Employer)) <= 0 Then
            Return "Employer cannot be blank"
        End If

        Dim con As SqlConnection
        Dim s As String
        Dim y As String

        AddApplicantPreviousEmployment = ""
        y = FindConString(Auth)
        con = New SqlConnection(y)
        Try
            s = "insert prevemp(applnum,employer,jobtitle,phone,fromdate,todate,beginsalary,salary,per,supervisor,businesstype,address1,address2,note,leavereason,Responsibilities,cancontact,changedby,changedate,changetime) values(" & FBN(Applnum) & ",@employer,@jobtitle,@phone,@fromdate,@todate,@beginsalary,@salary,@per,@supervisor,@businesstype,@address1,@address2,@note,@leavereason,@responsibilities,'" & TransYesNo(CanContact) & "','API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')"
            Dim ic10 As SqlCommand
            ic10 = New SqlCommand(s, con)
            AddParam(ic10, "@employer", AllCRFunctions.FL(Employer, 50))
            AddParam(ic10, "@jobtitle", AllCRFunctions.FL(JobTitle, 50))
            AddParam(ic10, "@phone", AllCRFunctions.FL(Phone, 25))
            AddParam(ic10, "@fromdate", AllCRFunctions.FL(FromDate, 50))
            AddParam(ic10, "@todate", AllCRFunctions.FL(ToDate, 50))
            AddParam(ic10, "@beginsalary", AllCRFunctions.FL(BeginSalary, 50))
            AddParam(ic10, "@salary", AllCRFunctions.FL(EndSalary, 50))
            AddParam(ic10, "@per", AllCRFunctions.FL(Per, 5))
            AddParam(ic10, "@supervisor", AllCRFunctions.FL(Supervisor, 50))
            AddParam(ic10, "@businesstype", AllCRFunctions.FL(BusinessType, 50))
            AddParam(ic10, "@address1", AllCRFunctions.FL(Address1, 100))
            AddParam(ic10, "@address2", AllCRFunctions.FL(Address2, 100))
            AddParam(ic10, "@note", Note)
            AddParam(ic10, "@leavereason", LeaveReason)
            AddParam(ic10, "@responsibilities", Responsibilities)
            con.Open()
            ic10.ExecuteNonQuery()
            con.Close()
            AddApplicantPreviousEmployment = "Previous Employment record added successfully"
        Catch Ex As Exception
            AddApplicantPreviousEmployment = AllCRFunctions.FixEx(Ex)
        Finally
            con.Close()
        End Try

    End Function

    <WebMethod(Description:="Add a skill record to an applicant")> _
    Public Function AddApplicantSkill(Applnum As String, SkillCode As String, Years As Decimal, Note As String, Auth As String) As String
        If Len(Trim(Applnum)) > 0 And IsNumeric(Applnum) Then
        Else
            Return "Applicant number invalid"
        End If
        If Len(Trim(SkillCode)) <= 0 Then
            Return "Skill cannot be blank"
        End If

        Dim con As SqlConnection
        Dim s As String
        Dim y As String

        AddApplicantSkill = ""
        y = FindConString(Auth)
        con = New SqlConnection(y)
        Try
            s = "insert skills(applnum,skill,years,comment,changedby,changedate,changetime) values(" & FBN(Applnum) & ",@skill," & FBN(Years) & ",@comment,'API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')"
            Dim ic10 As SqlCommand
            ic10 = New SqlCommand(s, con)
            AddParam(ic10, "@skill", AllCRFunctions.FL(SkillCode, 50))
            AddParam(ic10, "@comment", Note)
            con.Open()
            ic10.ExecuteNonQuery()
            con.Close()
            AddApplicantSkill = "Skill record added successfully"
        Catch Ex As Exception
            AddApplicantSkill = AllCRFunctions.FixEx(Ex)
        Finally
            con.Close()
        End Try

    End Function

    <WebMethod(Description:="Add a security clearance record to an applicant")> _
    Public Function AddApplicantSecurityClearance(Applnum As String, Agency As String, ClearanceType As Decimal, IsActive As YesNo, DateAttained As String, DateExpires As String, InvestigationDate As String, InvestigationType As String, Note As String, Auth As String) As String
        ' A date that is blank or rejected by IsDate becomes an empty string here rather than
        ' being refused, and the insert still runs. Note the crossed names: db holds DateAttained
        ' and da holds DateExpires. The insert below keeps that mapping.
        Dim da, db, dc As String
        If Len(Trim(DateAttained)) > 0 And IsDate(DateAttained) Then
            db = DateAttained
        Else : db = ""
        End If
        If Len(Trim(DateExpires)) > 0 And IsDate(DateExpires) Then
            da = DateExpires
        Else : da = ""
        End If
        If Len(Trim(InvestigationDate)) > 0 And IsDate(InvestigationDate) Then
            dc = InvestigationDate
        Else : dc = ""
        End If

        If Len(Trim(Applnum)) > 0 And IsNumeric(Applnum) Then
        Else
            Return "Applicant number invalid"
        End If
        If Len(Trim(ClearanceType)) <= 0 Then
            Return "Clearance Type cannot be blank"
        End If

        Dim con As SqlConnection
        Dim s As String
        Dim y As String

        AddApplicantSecurityClearance = ""
        y = FindConString(Auth)
        con = New SqlConnection(y)
        Try
            ' The three FBD calls are in column order: attained (db), expires (da), investigation
            ' (dc). The active flag is inlined as Y or N from IsActive.
            s = "insert securityclearance(applnum,clearancetype,agency,dateattained,dateexpires,investigationdate,investigationtype,note,active,changedby,changedate,changetime) values(" & FBN(Applnum) & ",@clearancetype,@agency," & FBD(db) & "," & FBD(da) & "," & FBD(dc) & ",@investigationtype,@note,'" & TransYesNo(IsActive) & "','API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')"
            Dim ic10 As SqlCommand
            ic10 = New SqlCommand(s, con)
            ' ClearanceType arrives as a Decimal and is converted to text for FL and the varchar
            ' parameter.
            AddParam(ic10, "@clearancetype", AllCRFunctions.FL(ClearanceType, 50))
            AddParam(ic10, "@agency", AllCRFunctions.FL(Agency, 50))
            AddParam(ic10, "@investigationtype", AllCRFunctions.FL(InvestigationType, 50))
            AddParam(ic10, "@note", Note)
            con.Open()
            ic10.ExecuteNonQuery()
            con.Close()
            AddApplicantSecurityClearance = "Security Clearance record added successfully"
        Catch Ex As Exception
            AddApplicantSecurityClearance = AllCRFunctions.FixEx(Ex)
        Finally
            con.Close()
        End Try

    End Function

    <WebMethod(Description:="Add a military history record to an applicant")> _
    Public Function AddApplicantMilitaryHistory(Applnum As String, Branch As String, Rank As String, DateEntered As String, DateDischarged As String, SerialNo As String, Specialty As String, Reserves As YesNo, Note As String, Auth As String) As String
        ' da holds DateEntered and db holds DateDischarged. Each is an empty string when missing
        ' or unparseable, and the insert still runs.
        Dim da, db As String
        If Len(Trim(DateEntered)) > 0 And IsDate(DateEntered) Then
            da = DateEntered
        Else : da = ""
        End If
        If Len(Trim(DateDischarged)) > 0 And IsDate(DateDischarged) Then
            db = DateDischarged
        Else : db = ""
        End If

        If Len(Trim(Applnum)) > 0 And IsNumeric(Applnum) Then
        Else
            Return "Applicant number invalid"
        End If
        If Len(Trim(Branch)) <= 0 Then
            Return "Branch cannot be blank"
        End If

        Dim con As SqlConnection
        Dim s As String
        Dim y As String

        AddApplicantMilitaryHistory = ""
        y = FindConString(Auth)
        con = New SqlConnection(y)
        Try
            ' Rank is stored in finalrank. Specialty and Note are bound without FL, and Reserves
            ' is inlined as Y or N.
            s = "insert militaryhistory(applnum,branch,finalrank,dateentered,datedischarged,serialno,specialty,reserves,note,changedby,changedate,changetime) values(" & FBN(Applnum) & ",@branch,@finalrank," & FBD(da) & "," & FBD(db) & ",@serialno,@specialty,'" & TransYesNo(Reserves) & "',@note,'API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')"
            Dim ic10 As SqlCommand
            ic10 = New SqlCommand(s, con)
            AddParam(ic10, "@branch", AllCRFunctions.FL(Branch, 30))
            AddParam(ic10, "@finalrank", AllCRFunctions.FL(Rank, 30))
            AddParam(ic10, "@serialno", AllCRFunctions.FL(SerialNo, 30))
            AddParam(ic10, "@specialty", Specialty)
            AddParam(ic10, "@note", Note)
            con.Open()
            ic10.ExecuteNonQuery()
            con.Close()
            AddApplicantMilitaryHistory = "Military History record added successfully"
        Catch Ex As Exception
            AddApplicantMilitaryHistory = AllCRFunctions.FixEx(Ex)
        Finally
            con.Close()
        End Try

    End Function

    <WebMethod(Description:="Add a note to an applicant")> _
    Public Function AddApplicantNote(Applnum As String, NoteType As String, NoteDate As String, Followup As String, Author As String, Note As String, Auth As String) As String
        Dim db, dc As String

        If Len(Trim(NoteDate)) > 0 And IsDate(NoteDate) Then
            dc = NoteDate
        Else : dc = ""
        End If
        If Len(Trim(Followup)) > 0 And IsDate(Followup) Then
            db = Followup
        Else : db = ""
        End If

        If Len(Trim(Applnum)) > 0 And IsNumeric(Applnum) Then
        Else
            Return "Applicant number invalid"
        End If
        If Len(Trim(NoteType)) <= 0 Then
            Return "Note Type cannot be blank"
        End If
        If Len(Trim(Note)) <= 0 Then
            Return "Note cannot be blank"
        End If

        Dim con As SqlConnection
        Dim s As String
        Dim y As String

        AddApplicantNote = ""
        y = FindConString(Auth)
        con = New SqlConnection(y)
        Try
            s = "insert appnote(applnum,notetype,notedate,followup,recruiter,note,changedby,changedate,changetime) values(" & FBN(Applnum) & ",@notetype," & FBD(dc) & "," & FBD(db) & ",@recruiter,@note,'API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')"
            Dim ic10 As SqlCommand
            ic10 = New SqlCommand(s, con)
            AddParam(ic10, "@notetype", AllCRFunctions.FL(NoteType, 50))
            AddParam(ic10, "@recruiter", AllCRFunctions.FL(Author, 30))
            AddParam(ic10, "@note", Note)
            con.Open()
            ic10.ExecuteNonQuery()
            con.Close()
            AddApplicantNote = "Note added successfully"
        Catch Ex As Exception
            AddApplicantNote = AllCRFunctions.FixEx(Ex)
        Finally
            con.Close()
        End Try

    End Function

    <WebMethod(Description:="Add a history record to an applicant")> _
    Public Function AddApplicantHistory(Applnum As String, Req As String, Status As String, HistDate As String, HistItem As String, Auth As String) As String
        Dim db As String
        If Len(Trim(HistDate)) > 0 And IsDate(HistDate) Then
            db = HistDate
        Else : db = ""
        End If
        If Len(Trim(Applnum)) > 0 And IsNumeric(Applnum) Then
        Else
            Return "Applicant number invalid"
        End If
        If Len(Trim(HistDate)) <= 0 Then
            Return "Date cannot be blank"
        End If
        If Len(Trim(HistItem)) <= 0 Then
            Return "History record cannot be blank"
        End If

        Dim con As SqlConnection
        Dim s As String
        Dim y As String

        AddApplicantHistory = ""
        y = FindConString(Auth)
        con = New SqlConnection(y)
        Try
            s = "insert apphistory(applnum,statuscode,reqcode,histdate,histtype,prettyhistory,changedby,changedate,changetime) values(" & FBN(Applnum) & ",@statuscode,@reqcode," & FBD(db) & ",@histtype,@prettyhistory,'API','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')"
            Dim ic10 As SqlCommand
            ic10 = New SqlCommand(s, con)
            AddParam(ic10, "@statuscode", AllCRFunctions.FL(Status, 50))
            AddParam(ic10, "@reqcode", AllCRFunctions.FL(Req, 30))
            AddParam(ic10, "@histtype", HistItem)
            AddParam(ic10, "@prettyhistory", HistItem)
            con.Open()
            ic10.ExecuteNonQuery()
            con.Close()
            AddApplicantHistory = "History record added successfully"
        Catch Ex As Exception
            AddApplicantHistory = AllCRFunctions.FixEx(Ex)
        Finally
            con.Close()
        End Try

    End Function

    <WebMethod(Description:="Get all possible Cyber Recruiter applicant status codes")> _
   Public Function GetStatuses(Auth As String) As String()
        GetStatuses = Nothing
        Dim cmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ds As DataSet
        Dim con As New SqlConnection(FindConString(Auth))

        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='ST'", con)

        adp = New SqlDataAdapter

        adp.SelectCommand = cmd
        ds = New DataSet
        adp.Fill(ds, "Main")
        ' The connection is closed straight after Fill because the rows are already buffered in
        ' the DataSet.
        con.Close()

        If ds.Tables("Main").Rows.Count > 0 Then
            ' The array is sized by row count minus one, which is the upper bound. For example,
            ' three rows give s(0) to s(2), each written as code, a colon and space, then the
            ' description.
            Dim s(ds.Tables("Main").Rows.Count - 1) As String
            Dim i As Integer = 0
            Dim dr As DataRow
            For Each dr In ds.Tables("Main").Rows
                s(i) = AllCRFunctions.FN(dr, "code") & ": " & AllCRFunctions.FN(dr, "descr")
                i = i + 1
            Next
            GetStatuses = s
        End If

    End Function
    <WebMethod(Description:="Get all possible Cyber Recruiter applicant note types")> _
   Public Function GetNoteTypes(Auth As String) As String()
        GetNoteTypes = Nothing
        Dim cmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ds As DataSet
        Dim con As New SqlConnection(FindConString(Auth))

        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='NT'", con)

        adp = New SqlDataAdapter

        adp.SelectCommand = cmd
        ds = New DataSet
        adp.Fill(ds, "Main")
        con.Close()

        If ds.Tables("Main").Rows.Count > 0 Then
            Dim s(ds.Tables("Main").Rows.Count - 1) As String
            Dim i As Integer = 0
            Dim dr As DataRow
            For Each dr In ds.Tables("Main").Rows
                s(i) = AllCRFunctions.FN(dr, "code") & ": " & AllCRFunctions.FN(dr, "descr")
                i = i + 1
            Next
            GetNoteTypes = s
        End If
    End Function
    <WebMethod(Description:="Get all possible Cyber Recruiter security clearance agencies")> _
   Public Function GetSecurityClearanceAgencies(Auth As String) As String()
        GetSecurityClearanceAgencies = Nothing
        Dim cmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ds As DataSet
        Dim con As New SqlConnection(FindConString(Auth))

        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='SECAG'", con)

        adp = New SqlDataAdapter

        adp.SelectCommand = cmd
        ds = New DataSet
        adp.Fill(ds, "Main")
        con.Close()

        If ds.Tables("Main").Rows.Count > 0 Then
            Dim s(ds.Tables("Main").Rows.Count - 1) As String
            Dim i As Integer = 0
            Dim dr As DataRow
            For Each dr In ds.Tables("Main").Rows
                s(i) = AllCRFunctions.FN(dr, "code") & ": " & AllCRFunctions.FN(dr, "descr")
                i = i + 1
            Next
            GetSecurityClearanceAgencies = s
        End If
    End Function
    <WebMethod(Description:="Get all possible Cyber Recruiter security clearance types")> _
   Public Function GetSecurityClearanceTypes(Auth As String) As String()
        GetSecurityClearanceTypes = Nothing
        Dim cmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ds As DataSet
        Dim con As New SqlConnection(FindConString(Auth))

        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='SECTYPE'", con)

        adp = New SqlDataAdapter

        adp.SelectCommand = cmd
        ds = New DataSet
        adp.Fill(ds, "Main")
        con.Close()

        If ds.Tables("Main").Rows.Count > 0 Then
            Dim s(ds.Tables("Main").Rows.Count - 1) As String
            Dim i As Integer = 0
            Dim dr As DataRow
            For Each dr In ds.Tables("Main").Rows
                s(i) = AllCRFunctions.FN(dr, "code") & ": " & AllCRFunctions.FN(dr, "descr")
                i = i + 1
            Next
            GetSecurityClearanceTypes = s
        End If
    End Function
    <WebMethod(Description:="Get all possible Cyber Recruiter schools")> _
   Public Function GetSchools(Auth As String) As String()
        GetSchools = Nothing
        Dim cmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ds As DataSet
        Dim con As New SqlConnection(FindConString(Auth))

        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='SL'", con)

        adp = New SqlDataAdapter

        adp.SelectCommand = cmd
        ds = New DataSet
        adp.Fill(ds, "Main")
        con.Close()

        If ds.Tables("Main").Rows.Count > 0 Then
            Dim s(ds.Tables("Main").Rows.Count - 1) As String
            Dim i As Integer = 0
            Dim dr As DataRow
            For Each dr In ds.Tables("Main").Rows
                s(i) = AllCRFunctions.FN(dr, "code") & ": " & AllCRFunctions.FN(dr, "descr")
                i = i + 1
            Next
            GetSchools = s
        End If
    End Function
    <WebMethod(Description:="Get all possible Cyber Recruiter majors")> _
   Public Function GetMajors(Auth As String) As String()
        GetMajors = Nothing
        Dim cmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ds As DataSet
        Dim con As New SqlConnection(FindConString(Auth))

        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='MJ'", con)

        adp = New SqlDataAdapter

        adp.SelectCommand = cmd
        ds = New DataSet
        adp.Fill(ds, "Main")
        con.Close()

        If ds.Tables("Main").Rows.Count > 0 Then
            Dim s(ds.Tables("Main").Rows.Count - 1) As String
            Dim i As Integer = 0
            Dim dr As DataRow
            For Each dr In ds.Tables("Main").Rows
                s(i) = AllCRFunctions.FN(dr, "code") & ": " & AllCRFunctions.FN(dr, "descr")
                i = i + 1
            Next
            GetMajors = s
        End If
    End Function
    <WebMethod(Description:="Get all possible Cyber Recruiter degrees")> _
   Public Function GetDegrees(Auth As String) As String()
        GetDegrees = Nothing
        Dim cmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ds As DataSet
        Dim con As New SqlConnection(FindConString(Auth))

        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='DG'", con)

        adp = New SqlDataAdapter

        adp.SelectCommand = cmd
        ds = New DataSet
        adp.Fill(ds, "Main")
        con.Close()

        If ds.Tables("Main").Rows.Count > 0 Then
            Dim s(ds.Tables("Main").Rows.Count - 1) As String
            Dim i As Integer = 0
            Dim dr As DataRow
            For Each dr In ds.Tables("Main").Rows
                s(i) = AllCRFunctions.FN(dr, "code") & ": " & AllCRFunctions.FN(dr, "descr")
                i = i + 1
            Next
            GetDegrees = s
        End If
    End Function

    <WebMethod(Description:="Get all possible Cyber Recruiter skills")> _
  Public Function GetSkills(Auth As String) As String()
        GetSkills = Nothing
        Dim cmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ds As DataSet
        Dim con As New SqlConnection(FindConString(Auth))

        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='SK'", con)

        adp = New SqlDataAdapter

        adp.SelectCommand = cmd
        ds = New DataSet
        adp.Fill(ds, "Main")
        con.Close()

        If ds.Tables("Main").Rows.Count > 0 Then
            Dim s(ds.Tables("Main").Rows.Count - 1) As String
            Dim i As Integer = 0
            Dim dr As DataRow
            For Each dr In ds.Tables("Main").Rows
                s(i) = AllCRFunctions.FN(dr, "code") & ": " & AllCRFunctions.FN(dr, "descr")
                i = i + 1
            Next
            GetSkills = s
        End If
    End Function

    <WebMethod(Description:="Get all possible Cyber Recruiter referral sources")> _
   Public Function GetReferralSources(Auth As String) As String()
        GetReferralSources = Nothing
        Dim cmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ds As DataSet
        Dim con As New SqlConnection(FindConString(Auth))

        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='RF'", con)

        adp = New SqlDataAdapter

        adp.SelectCommand = cmd
        ds = New DataSet
        adp.Fill(ds, "Main")
        con.Close()

        If ds.Tables("Main").Rows.Count > 0 Then
            Dim s(ds.Tables("Main").Rows.Count - 1) As String
            Dim i As Integer = 0
            Dim dr As DataRow
            For Each dr In ds.Tables("Main").Rows
                s(i) = AllCRFunctions.FN(dr, "code") & ": " & AllCRFunctions.FN(dr, "descr")
                i = i + 1
            Next
            GetReferralSources = s
        End If
    End Function
    <WebMethod(Description:="Get all possible Cyber Recruiter ethnic origins")> _
  Public Function GetEthnicOrigins(Auth As String) As String()
        GetEthnicOrigins = Nothing
        Dim cmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ds As DataSet
        Dim con As New SqlConnection(FindConString(Auth))

        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='ET'", con)

        adp = New SqlDataAdapter

        adp.SelectCommand = cmd
        ds = New DataSet
        adp.Fill(ds, "Main")
        con.Close()

        If ds.Tables("Main").Rows.Count > 0 Then
            Dim s(ds.Tables("Main").Rows.Count - 1) As String
            Dim i As Integer = 0
            Dim dr As DataRow
            For Each dr In ds.Tables("Main").Rows
                s(i) = AllCRFunctions.FN(dr, "code") & ": " & AllCRFunctions.FN(dr, "descr")
                i = i + 1
            Next
            GetEthnicOrigins = s
        End If
    End Function
    <WebMethod(Description:="Get all possible Cyber Recruiter US States")> _
   Public Function GetStates(Auth As String) As String()
        GetStates = Nothing
        Dim cmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ds As DataSet
        Dim con As New SqlConnection(FindConString(Auth))

        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='SC'", con)

        adp = New SqlDataAdapter

        adp.SelectCommand = cmd
        ds = New DataSet
        adp.Fill(ds, "Main")
        con.Close()

        If ds.Tables("Main").Rows.Count > 0 Then
            Dim s(ds.Tables("Main").Rows.Count - 1) As String
            Dim i As Integer = 0
            Dim dr As DataRow
            For Each dr In ds.Tables("Main").Rows
                s(i) = AllCRFunctions.FN(dr, "code") & ": " & AllCRFunctions.FN(dr, "descr")
                i = i + 1
            Next
            GetStates = s
        End If
    End Function

    <WebMethod(Description:="Get all possible Cyber Recruiter countries")> _
   Public Function GetCountries(Auth As String) As String()
        GetCountries = Nothing
        Dim cmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ds As DataSet
        Dim con As New SqlConnection(FindConString(Auth))

        con.Open()
        cmd = New SqlCommand("select code,descr from codetables where wtable='CY'", con)

        adp = New SqlDataAdapter

        adp.SelectCommand = cmd
        ds = New DataSet
        adp.Fill(ds, "Main")
        con.Close()

        If ds.Tables("Main").Rows.Count > 0 Then
            Dim s(ds.Tables("Main").Rows.Count - 1) As String
            Dim i As Integer = 0
            Dim dr As DataRow
            For Each dr In ds.Tables("Main").Rows
                s(i) = AllCRFunctions.FN(dr, "code") & ": " & AllCRFunctions.FN(dr, "descr")
                i = i + 1
            Next
            GetCountries = s
        End If
    End Function

End Class
