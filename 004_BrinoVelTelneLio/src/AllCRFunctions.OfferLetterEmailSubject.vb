' Builds the subject line for an offer-letter approval email by filling a configured subject
' template with data about one approval request, its offer letter, the applicant and the linked
' requisition. The only method reads a single joined row by approval sequence and then runs a
' fixed series of literal marker substitutions on the template, pulling extra values through
' helper lookups for user names, requisition fields and code descriptions. A blank template falls
' back to a generic subject built from the applicant's name, and a sequence that matches no row
' gives an empty string.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Security

Partial Public Class AllCRFunctions

    ''' <summary>
    ''' Seq selects a row of offerletterapprovals by its own seq, not the offer letter's.
    ''' JustApproved, when not blank, takes the place of the stored requestedby user for the
    ''' RequestedBy markers. Approver and UserName are not read here.
    ''' </summary>
    Public Shared Function OfferLetterEmailSubject(ByVal Seq As String, ByVal Approver As String, ByVal UserName As String, _
        ByVal ConString As String, ByVal JustApproved As String) As String
        ' locate replace markers in the setup form subject and replace them with the new fields
        Dim OfferEmailSubject As String
        ' Stays empty unless the query returns a row, so callers get "" for an unknown Seq.
        OfferEmailSubject = ""
        Dim sSQL As String
        Dim tmpSubject As String
        ' Template read from setupsystem before any connection is opened; its blankness later
        ' picks between substitution and the fallback subject.
        tmpSubject = FindSetupField("emailolapprovalsubject", "setupsystem", ConString, "")
        ' Two connections on the same string are needed: conApplication is kept busy by the open
        ' data reader, so lookups that take a connection (FD, FindApplicantName) use con instead.
        Dim conApplication As New SqlConnection(ConString)
        Dim con As New SqlConnection(ConString)
        conApplication.Open()
        con.Open()
        sSQL = "select o.seq,o.applnum,o.daterequested,o.expires,o.offernote,o.offerreq,ola.approver,ola.olseq," & _
            "o.startdate,o.startingsal,ola.requestedby,a.lastname,a.firstname,a.nickname,a.homestreet1,a.homestreet2," & _
            "a.homecity,a.homestate,a.homezip,a.homephone,a.email,a.workemail,a.primaryemail,a." & _
            "applicationdate,a.resume,a.coverletter,a.misc1,a.misc2,a.misc3,a.misc4,a.misc5,a.misc6,a.misc7,a.misc8,a.misc9," & _
            "a.misc10,a.misc11,a.misc12,a.misc13,a.misc14,a.misc15,a.misc16,a.misc17,a.misc18,a.misc19,a.misc20 " & _
            "from offerletter o left outer join offerletterapprovals ola on o.seq=ola.olseq inner join applicant a " & _
            "on o.applnum=a.applnum where ola.seq=@seq"
        Dim cmd As New SqlCommand(sSQL, conApplication)
        ' A Nothing Seq is sent as an empty string rather than a null parameter.
        cmd.Parameters.AddWithValue("@seq", If(Seq, ""))
        Dim reader As SqlDataReader = cmd.ExecuteReader()
        If reader.HasRows Then
            ' Only the first returned row is used; any further rows are ignored.
            reader.Read()
            ' if there are records, we can start.
            If Len(Trim(tmpSubject)) > 0 Then
                ' Each marker, braces included, is matched literally and every occurrence is
                ' replaced. Because the closing brace is part of the marker, "{RMisc1}" does not
                ' match inside "{RMisc10}", and "{OfferDate}" does not match inside
                ' "{OfferDateMonth}", so the order of these steps does not cause partial matches.
                ' Markers with no step here are left in the subject as typed.
                tmpSubject = Replace(tmpSubject, "{Applnum}", Trim(FN(reader, "applnum")))
                tmpSubject = Replace(tmpSubject, "{LastName}", Trim(FN(reader, "lastname")))
                tmpSubject = Replace(tmpSubject, "{FirstName}", Trim(FN(reader, "firstname")))
                tmpSubject = Replace(tmpSubject, "{NickName}", Trim(FN(reader, "nickname")))
                ' LastName "Smith" and FirstName "Ann" give "Smith, Ann"; when both are empty the
                ' result is ", ".
                tmpSubject = Replace(tmpSubject, "{LastFirst}", Trim(FN(reader, "lastname")) & ", " & Trim(FN(reader, "firstname")))
                tmpSubject = Replace(tmpSubject, "{FirstLast}", Trim(FN(reader, "firstname")) & " " & Trim(FN(reader, "lastname")))
                tmpSubject = Replace(tmpSubject, "{Address}", Trim(FN(reader, "homestreet1")) & " " & Trim(FN(reader, "homestreet2")))
                tmpSubject = Replace(tmpSubject, "{CityStZip}", Trim(FN(reader, "homecity")) & ", " & Trim(FN(reader, "homestate")) & " " & Trim(FN(reader, "homezip")))
                tmpSubject = Replace(tmpSubject, "{HPhone}", Trim(FN(reader, "homephone")))
                ' A primaryemail of "W", after TU, picks the work address; any other value, empty
                ' included, picks the home email column.
                If TU(FN(reader, "primaryemail")) = "W" Then
                    tmpSubject = Replace(tmpSubject, "{Email}", Trim(FN(reader, "workemail")))
                Else
                    tmpSubject = Replace(tmpSubject, "{Email}", Trim(FN(reader, "email")))
                End If
                tmpSubject = Replace(tmpSubject, "{AppDate}", Trim(FN(reader, "applicationdate")))
                ' to get other fields, we have to look up information outside this record set
                tmpSubject = Replace(tmpSubject, "{RequestedFrom}", FUF("username", Trim(FN(reader, "approver")), ConString))
                tmpSubject = Replace(tmpSubject, "{RequestedFromID}", Trim(FN(reader, "approver")))
                ' A non-blank JustApproved is used for both RequestedBy markers, so the subject
                ' names the user who just acted instead of the original requester.
                If Len(Trim(JustApproved)) > 0 Then
                    tmpSubject = Replace(tmpSubject, "{RequestedBy}", FUF("username", Trim(JustApproved), ConString))
                    tmpSubject = Replace(tmpSubject, "{RequestedByID}", Trim(JustApproved))
                Else
                    tmpSubject = Replace(tmpSubject, "{RequestedBy}", FUF("username", Trim(FN(reader, "requestedby")), ConString))
                    tmpSubject = Replace(tmpSubject, "{RequestedByID}", Trim(FN(reader, "requestedby")))
                End If
                ' {OfferDate} gets the start date as it comes back from FN, trimmed. Its parts are
                ' only filled when that text parses as a date.
                tmpSubject = Replace(tmpSubject, "{OfferDate}", Trim(FN(reader, "startdate")))
                ' Empty or unparseable start dates clear the three part markers, so the subject
                ' never shows "{OfferDateMonth}" and the like.
                If Len(Trim(FN(reader, "startdate"))) > 0 Then
                    If IsDate(Trim(FN(reader, "startdate"))) Then
                        ' Month, Day and Year come out without padding; a start date in March
                        ' yields "3", not "03".
                        tmpSubject = Replace(tmpSubject, "{OfferDateMonth}", Month(CDate(FN(reader, "startdate"))).ToString)
                        tmpSubject = Replace(tmpSubject, "{OfferDateDay}", Day(CDate(FN(reader, "startdate"))).ToString)
                        tmpSubject = Replace(tmpSubject, "{OfferDateYear}", Year(CDate(FN(reader, "startdate"))).ToString)
                    Else
                        tmpSubject = Replace(tmpSubject, "{OfferDateMonth}", "")
                        tmpSubject = Replace(tmpSubject, "{OfferDateDay}", "")
                        tmpSubject = Replace(tmpSubject, "{OfferDateYear}", "")
                    End If
                Else
                    tmpSubject = Replace(tmpSubject, "{OfferDateMonth}", "")
                    tmpSubject = Replace(tmpSubject, "{OfferDateDay}", "")
                    tmpSubject = Replace(tmpSubject, "{OfferDateYear}", "")
                End If

                tmpSubject = Replace(tmpSubject, "{OfferSal}", Trim(FN(reader, "startingsal")))
                ' The expiry date follows the same rules as the start date: the full text goes in
                ' as is, and the parts are filled only for a date that parses, otherwise cleared.
                tmpSubject = Replace(tmpSubject, "{Expires}", Trim(FN(reader, "expires")))
                If Len(Trim(FN(reader, "expires"))) > 0 Then
                    If IsDate(Trim(FN(reader, "expires"))) Then
                        tmpSubject = Replace(tmpSubject, "{ExpiresMonth}", Month(CDate(FN(reader, "expires"))).ToString)
                        tmpSubject = Replace(tmpSubject, "{ExpiresDay}", Day(CDate(FN(reader, "expires"))).ToString)
                        tmpSubject = Replace(tmpSubject, "{ExpiresYear}", Year(CDate(FN(reader, "expires"))).ToString)
                    Else
                        tmpSubject = Replace(tmpSubject, "{ExpiresMonth}", "")
                        tmpSubject = Replace(tmpSubject, "{ExpiresDay}", "")
                        tmpSubject = Replace(tmpSubject, "{ExpiresYear}", "")
                    End If
                Else
                    tmpSubject = Replace(tmpSubject, "{ExpiresMonth}", "")
                    tmpSubject = Replace(tmpSubject, "{ExpiresDay}", "")
                    tmpSubject = Replace(tmpSubject, "{ExpiresYear}", "")
                End If

                ' The requisition code from offerreq is the key for every requisition marker
                ' below; it passes through TU for all lookups except the description.
                tmpSubject = Replace(tmpSubject, "{ReqCode}", TU(FN(reader, "offerreq")))
                tmpSubject = Replace(tmpSubject, "{ReqDescr}", FindReqField(FN(reader, "offerreq"), "descr", ConString))
                ' Supervisor and recruiter are each fetched from the requisition twice, once for
                ' FUF with "username" and once for the raw ID.
                tmpSubject = Replace(tmpSubject, "{Supervisor}", FUF("username", FindReqField(TU(FN(reader, "offerreq")), "supervisor", ConString), ConString))
                tmpSubject = Replace(tmpSubject, "{SupervisorID}", FindReqField(TU(FN(reader, "offerreq")), "supervisor", ConString))
                tmpSubject = Replace(tmpSubject, "{Recruiter}", FUF("username", FindReqField(TU(FN(reader, "offerreq")), "recruiter", ConString), ConString))
                tmpSubject = Replace(tmpSubject, "{RecruiterID}", FindReqField(TU(FN(reader, "offerreq")), "recruiter", ConString))
                ' Requisition field values pass through FD with a category tag ("SG", "O1" to
                ' "O5", "R1" to "R20") and the second connection.
                tmpSubject = Replace(tmpSubject, "{SalGrade}", FD(FindReqField(TU(FN(reader, "offerreq")), "salarygrade", ConString), "SG", con))
                tmpSubject = Replace(tmpSubject, "{ReqOrg1}", FD(FindReqField(TU(FN(reader, "offerreq")), "olevel1", ConString), "O1", con))
                tmpSubject = Replace(tmpSubject, "{ReqOrg2}", FD(FindReqField(TU(FN(reader, "offerreq")), "olevel2", ConString), "O2", con))
                tmpSubject = Replace(tmpSubject, "{ReqOrg3}", FD(FindReqField(TU(FN(reader, "offerreq")), "olevel3", ConString), "O3", con))
                tmpSubject = Replace(tmpSubject, "{ReqOrg4}", FD(FindReqField(TU(FN(reader, "offerreq")), "olevel4", ConString), "O4", con))
                tmpSubject = Replace(tmpSubject, "{ReqOrg5}", FD(FindReqField(TU(FN(reader, "offerreq")), "olevel5", ConString), "O5", con))
                tmpSubject = Replace(tmpSubject, "{RMisc1}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc1", ConString), "R1", con))
                tmpSubject = Replace(tmpSubject, "{RMisc2}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc2", ConString), "R2", con))
                tmpSubject = Replace(tmpSubject, "{RMisc3}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc3", ConString), "R3", con))
                tmpSubject = Replace(tmpSubject, "{RMisc4}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc4", ConString), "R4", con))
                tmpSubject = Replace(tmpSubject, "{RMisc5}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc5", ConString), "R5", con))
                tmpSubject = Replace(tmpSubject, "{RMisc6}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc6", ConString), "R6", con))
                tmpSubject = Replace(tmpSubject, "{RMisc7}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc7", ConString), "R7", con))
                tmpSubject = Replace(tmpSubject, "{RMisc8}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc8", ConString), "R8", con))
                tmpSubject = Replace(tmpSubject, "{RMisc9}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc9", ConString), "R9", con))
                tmpSubject = Replace(tmpSubject, "{RMisc10}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc10", ConString), "R10", con))
                tmpSubject = Replace(tmpSubject, "{RMisc11}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc11", ConString), "R11", con))
                tmpSubject = Replace(tmpSubject, "{RMisc12}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc12", ConString), "R12", con))
                tmpSubject = Replace(tmpSubject, "{RMisc13}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc13", ConString), "R13", con))
                tmpSubject = Replace(tmpSubject, "{RMisc14}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc14", ConString), "R14", con))
                tmpSubject = Replace(tmpSubject, "{RMisc15}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc15", ConString), "R15", con))
                tmpSubject = Replace(tmpSubject, "{RMisc16}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc16", ConString), "R16", con))
                tmpSubject = Replace(tmpSubject, "{RMisc17}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc17", ConString), "R17", con))
                tmpSubject = Replace(tmpSubject, "{RMisc18}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc18", ConString), "R18", con))
                tmpSubject = Replace(tmpSubject, "{RMisc19}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc19", ConString), "R19", con))
                tmpSubject = Replace(tmpSubject, "{RMisc20}", FD(FindReqField(TU(FN(reader, "offerreq")), "misc20", ConString), "R20", con))
                ' Applicant misc fields come from the joined row itself, not from a lookup, and go
                ' through TU and then FD with tags "A1" to "A20".
                tmpSubject = Replace(tmpSubject, "{AMisc1}", FD(TU(FN(reader, "misc1")), "A1", con))
                tmpSubject = Replace(tmpSubject, "{AMisc2}", FD(TU(FN(reader, "misc2")), "A2", con))
                tmpSubject = Replace(tmpSubject, "{AMisc3}", FD(TU(FN(reader, "misc3")), "A3", con))
                tmpSubject = Replace(tmpSubject, "{AMisc4}", FD(TU(FN(reader, "misc4")), "A4", con))
                tmpSubject = Replace(tmpSubject, "{AMisc5}", FD(TU(FN(reader, "misc5")), "A5", con))
                tmpSubject = Replace(tmpSubject, "{AMisc6}", FD(TU(FN(reader, "misc6")), "A6", con))
                tmpSubject = Replace(tmpSubject, "{AMisc7}", FD(TU(FN(reader, "misc7")), "A7", con))
                tmpSubject = Replace(tmpSubject, "{AMisc8}", FD(TU(FN(reader, "misc8")), "A8", con))
                tmpSubject = Replace(tmpSubject, "{AMisc9}", FD(TU(FN(reader, "misc9")), "A9", con))
                tmpSubject = Replace(tmpSubject, "{AMisc10}", FD(TU(FN(reader, "misc10")), "A10", con))
                tmpSubject = Replace(tmpSubject, "{AMisc11}", FD(TU(FN(reader, "misc11")), "A11", con))
                tmpSubject = Replace(tmpSubject, "{AMisc12}", FD(TU(FN(reader, "misc12")), "A12", con))
                tmpSubject = Replace(tmpSubject, "{AMisc13}", FD(TU(FN(reader, "misc13")), "A13", con))
                tmpSubject = Replace(tmpSubject, "{AMisc14}", FD(TU(FN(reader, "misc14")), "A14", con))
                tmpSubject = Replace(tmpSubject, "{AMisc15}", FD(TU(FN(reader, "misc15")), "A15", con))
                tmpSubject = Replace(tmpSubject, "{AMisc16}", FD(TU(FN(reader, "misc16")), "A16", con))
                tmpSubject = Replace(tmpSubject, "{AMisc17}", FD(TU(FN(reader, "misc17")), "A17", con))
                tmpSubject = Replace(tmpSubject, "{AMisc18}", FD(TU(FN(reader, "misc18")), "A18", con))
                tmpSubject = Replace(tmpSubject, "{AMisc19}", FD(TU(FN(reader, "misc19")), "A19", con))
                tmpSubject = Replace(tmpSubject, "{AMisc20}", FD(TU(FN(reader, "misc20")), "A20", con))
                ' The current date is written as two-digit month, two-digit day and four-digit
                ' year, with slashes.
                tmpSubject = Replace(tmpSubject, "{CurDate}", Today.ToString("MM/dd/yyyy"))
                ' "T" is the long time pattern of the current thread culture, so the text depends
                ' on the server's culture settings.
                tmpSubject = Replace(tmpSubject, "{CurTime}", TimeOfDay.ToString("T"))
                ' Substitution runs in sequence on one string, so text put in by an earlier step
                ' that itself contains a later marker would be substituted again.
                OfferEmailSubject = tmpSubject
            Else
                ' With no template configured the subject is "Offer Approval - " plus the name
                ' from FindApplicantName, looked up on the second connection by applicant number.
                OfferEmailSubject = "Offer Approval - " & FindApplicantName(FN(reader, "applnum"), con)

            End If
        End If
        ' The reader is closed before its connection; both connections are closed only on this
        ' normal path.
        reader.Close()
        conApplication.Close()
        con.Close()
        ' Returns the filled template, the fallback subject, or "" when no approval row matched.
        Return OfferEmailSubject
    End Function

End Class
