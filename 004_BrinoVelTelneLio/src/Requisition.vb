' Copies one requisition and its question rows from a source database to a destination database
' over two open connections owned by the caller. RequisitionCopyDB copies the single requisition
' row column by column and refuses when the code already exists at the destination.
' ReqQuestionCopyDB copies the question rows, translating each row's sequence number through the
' question text held in each side's ReqQuestionsGeneral table. Both report success as a Boolean
' and put any message in pError. The remaining functions are small parameterized lookups run on
' whichever connection they are given; each closes its reader before returning.
Imports System.Data.SqlClient

Public Class Requisition
    ''' <summary>
    ''' pError is cleared first, so a True result always comes with an empty message. The existence
    ''' check runs outside the Try, so an exception from it reaches the caller instead of being
    ''' turned into pError.
    ''' </summary>
    Shared Function RequisitionCopyDB(pReqCode As String, pConSource As SqlConnection, pConDest As SqlConnection, ByRef pError As String) As Boolean
        pError = ""
        ' ReqExists returns its Boolean converted to the string "True" or "False", which CBool
        ' turns back into a Boolean.
        If Not CBool(ReqExists(pReqCode, pConDest)) Then
            Try
                Dim cmd As New SqlClient.SqlCommand
                With cmd
                    .Connection = pConSource
                    .CommandType = CommandType.Text
                    .Parameters.AddWithValue("@code", pReqCode)
                    .CommandText = "SELECT [Code],  [Descr],  [CloseDate],  [Direct],  [EEO],  [Exempt],  [FilledBy],  [JobType],  [FTPT],  [OLevel1],  [OLevel2],  [OLevel3],  [OLevel4],  [OLevel5],  [Status],  [StatusDate],  [OpenDate],  [StatusReason],  [Recruiter],  [FromSalary],  [ToSalary],  [SalaryGrade],  [Supervisor],  [WhyOpen],  [Misc1],  [Misc2],  [Misc3],  [Misc4],  [Misc5],  [JobDesc],  [KSA],  [ChangedBy],  [ChangeDate],  [ChangeTime],  [Misc6],  [Misc7],  [Misc8],  [Misc9],  [Misc10],  [MiscText1],  [MiscText2],  [JobDescPublic],  [FunctionalTitle],  [Posted],  [Misc11],  [Misc12],  [Misc13],  [Misc14],  [Misc15],  [Misc16],  [Misc17],  [Misc18],  [Misc19],  [Misc20],  [OtherDesc],  [DateNeeded],  [CreateDate],  [CreateTime],  [AutoPost],  [CreatedBy],  [EmployeeReplacing],  [AppTemplate],  [HotJob],  [WizComplete],  [Openings],  [PostUntil],  [PostExternal],  [PostInternalUntil],  [PostDate],  [SkipRecruiter],  [SkipRec],  [FBDate],  [TemplateUsed],  [ZipCode],  [ApplyToURL] From requisition where code = @code"

                End With
                ' The insert below runs on pConDest while this reader is still open on pConSource.
                ' Passing one connection for both would need multiple active result sets enabled
                ' on it.
                Using myReader As SqlClient.SqlDataReader = cmd.ExecuteReader
                ' When the source has no row for the code, nothing is inserted and the function
                ' still returns True. When it has several, only the first one read is copied.
                If myReader.HasRows Then
                    myReader.Read()
                    '  'do the insert
                    Dim dCmd As New SqlClient.SqlCommand
                    With dCmd
                        .Connection = pConDest
                        .CommandType = CommandType.Text
                        ' The column list, the values list and the SELECT above must name the same
                        ' columns in the same order as the AddWithValue lines below, so adding a
                        ' column means editing all four places. AddWithValue infers each
                        ' parameter's SQL type from whatever value FN returns.
                        .CommandText = "insert requisition( [Code],  [Descr],  [CloseDate],  [Direct],  [EEO],  [Exempt],  [FilledBy],  [JobType],  [FTPT],  [OLevel1],  [OLevel2],  [OLevel3],  [OLevel4],  [OLevel5],  [Status],  [StatusDate],  [OpenDate],  [StatusReason],  [Recruiter],  [FromSalary],  [ToSalary],  [SalaryGrade],  [Supervisor],  [WhyOpen],  [Misc1],  [Misc2],  [Misc3],  [Misc4],  [Misc5],  [JobDesc],  [KSA],  [ChangedBy],  [ChangeDate],  [ChangeTime],  [Misc6],  [Misc7],  [Misc8],  [Misc9],  [Misc10],  [MiscText1],  [MiscText2],  [JobDescPublic],  [FunctionalTitle],  [Posted],  [Misc11],  [Misc12],  [Misc13],  [Misc14],  [Misc15],  [Misc16],  [Misc17],  [Misc18],  [Misc19],  [Misc20],  [OtherDesc],  [DateNeeded],  [CreateDate],  [CreateTime],  [AutoPost],  [CreatedBy],  [EmployeeReplacing],  [AppTemplate],  [HotJob],  [WizComplete],  [Openings],  [PostUntil],  [PostExternal],  [PostInternalUntil],  [PostDate],  [SkipRecruiter],  [SkipRec],  [FBDate], [TemplateUsed],  [ZipCode],  [ApplyToURL])  " &
                               " values (@Code,@Descr,@CloseDate,@Direct,@EEO,@Exempt,@FilledBy,@JobType,@FTPT,@OLevel1,@OLevel2,@OLevel3,@OLevel4,@OLevel5,@Status,@StatusDate,@OpenDate,@StatusReason,@Recruiter,@FromSalary,@ToSalary,@SalaryGrade,@Supervisor,@WhyOpen,@Misc1,@Misc2,@Misc3,@Misc4,@Misc5,@JobDesc,@KSA,@ChangedBy,@ChangeDate,@ChangeTime,@Misc6,@Misc7,@Misc8,@Misc9,@Misc10,@MiscText1,@MiscText2,@JobDescPublic,@FunctionalTitle,@Posted,@Misc11,@Misc12,@Misc13,@Misc14,@Misc15,@Misc16,@Misc17,@Misc18,@Misc19,@Misc20,@OtherDesc,@DateNeeded,@CreateDate,@CreateTime,@AutoPost,@CreatedBy,@EmployeeReplacing,@AppTemplate,@HotJob,@WizComplete,@Openings,@PostUntil,@PostExternal,@PostInternalUntil,@PostDate,@SkipRecruiter,@SkipRec,@FBDate,@TemplateUsed,@ZipCode,@ApplyToURL)"
                        ' Every column, including ChangedBy, ChangeDate, CreatedBy and CreateDate,
                        ' is filled from the same-named column of the current source row rather
                        ' than set afresh for the copy.
                        .Parameters.AddWithValue("@Code", FN(myReader, "Code"))
                        .Parameters.AddWithValue("@Descr", FN(myReader, "Descr"))
                        .Parameters.AddWithValue("@CloseDate", FN(myReader, "CloseDate"))
                        .Parameters.AddWithValue("@Direct", FN(myReader, "Direct"))
                        .Parameters.AddWithValue("@EEO", FN(myReader, "EEO"))
                        .Parameters.AddWithValue("@Exempt", FN(myReader, "Exempt"))
                        .Parameters.AddWithValue("@FilledBy", FN(myReader, "FilledBy"))
                        .Parameters.AddWithValue("@JobType", FN(myReader, "JobType"))
                        .Parameters.AddWithValue("@FTPT", FN(myReader, "FTPT"))
                        .Parameters.AddWithValue("@OLevel1", FN(myReader, "OLevel1"))
                        .Parameters.AddWithValue("@OLevel2", FN(myReader, "OLevel2"))
                        .Parameters.AddWithValue("@OLevel3", FN(myReader, "OLevel3"))
                        .Parameters.AddWithValue("@OLevel4", FN(myReader, "OLevel4"))
                        .Parameters.AddWithValue("@OLevel5", FN(myReader, "OLevel5"))
                        .Parameters.AddWithValue("@Status", FN(myReader, "Status"))
                        .Parameters.AddWithValue("@StatusDate", FN(myReader, "StatusDate"))
                        .Parameters.AddWithValue("@OpenDate", FN(myReader, "OpenDate"))
                        .Parameters.AddWithValue("@StatusReason", FN(myReader, "StatusReason"))
                        .Parameters.AddWithValue("@Recruiter", FN(myReader, "Recruiter"))
                        .Parameters.AddWithValue("@FromSalary", FN(myReader, "FromSalary"))
                        .Parameters.AddWithValue("@ToSalary", FN(myReader, "ToSalary"))
                        .Parameters.AddWithValue("@SalaryGrade", FN(myReader, "SalaryGrade"))
                        .Parameters.AddWithValue("@Supervisor", FN(myReader, "Supervisor"))
                        .Parameters.AddWithValue("@WhyOpen", FN(myReader, "WhyOpen"))
                        .Parameters.AddWithValue("@Misc1", FN(myReader, "Misc1"))
                        .Parameters.AddWithValue("@Misc2", FN(myReader, "Misc2"))
                        .Parameters.AddWithValue("@Misc3", FN(myReader, "Misc3"))
                        .Parameters.AddWithValue("@Misc4", FN(myReader, "Misc4"))
                        .Parameters.AddWithValue("@Misc5", FN(myReader, "Misc5"))
                        .Parameters.AddWithValue("@JobDesc", FN(myReader, "JobDesc"))
                        .Parameters.AddWithValue("@KSA", FN(myReader, "KSA"))
                        .Parameters.AddWithValue("@ChangedBy", FN(myReader, "ChangedBy"))
                        .Parameters.AddWithValue("@ChangeDate", FN(myReader, "ChangeDate"))
                        .Parameters.AddWithValue("@ChangeTime", FN(myReader, "ChangeTime"))
                        .Parameters.AddWithValue("@Misc6", FN(myReader, "Misc6"))
                        .Parameters.AddWithValue("@Misc7", FN(myReader, "Misc7"))
                        .Parameters.AddWithValue("@Misc8", FN(myReader, "Misc8"))
                        .Parameters.AddWithValue("@Misc9", FN(myReader, "Misc9"))
                        .Parameters.AddWithValue("@Misc10", FN(myReader, "Misc10"))
                        .Parameters.AddWithValue("@MiscText1", FN(myReader, "MiscText1"))
                        .Parameters.AddWithValue("@MiscText2", FN(myReader, "MiscText2"))
                        .Parameters.AddWithValue("@JobDescPublic", FN(myReader, "JobDescPublic"))
                        .Parameters.AddWithValue("@FunctionalTitle", FN(myReader, "FunctionalTitle"))
                        .Parameters.AddWithValue("@Posted", FN(myReader, "Posted"))
                        .Parameters.AddWithValue("@Misc11", FN(myReader, "Misc11"))
                        .Parameters.AddWithValue("@Misc12", FN(myReader, "Misc12"))
                        .Parameters.AddWithValue("@Misc13", FN(myReader, "Misc13"))
                        .Parameters.AddWithValue("@Misc14", FN(myReader, "Misc14"))
                        .Parameters.AddWithValue("@Misc15", FN(myReader, "Misc15"))
                        .Parameters.AddWithValue("@Misc16", FN(myReader, "Misc16"))
                        .Parameters.AddWithValue("@Misc17", FN(myReader, "Misc17"))
                        .Parameters.AddWithValue("@Misc18", FN(myReader, "Misc18"))
                        .Parameters.AddWithValue("@Misc19", FN(myReader, "Misc19"))
                        .Parameters.AddWithValue("@Misc20", FN(myReader, "Misc20"))
                        .Parameters.AddWithValue("@OtherDesc", FN(myReader, "OtherDesc"))
                        .Parameters.AddWithValue("@DateNeeded", FN(myReader, "DateNeeded"))
                        .Parameters.AddWithValue("@CreateDate", FN(myReader, "CreateDate"))
                        .Parameters.AddWithValue("@CreateTime", FN(myReader, "CreateTime"))
                        .Parameters.AddWithValue("@AutoPost", FN(myReader, "AutoPost"))
                        .Parameters.AddWithValue("@CreatedBy", FN(myReader, "CreatedBy"))
                        .Parameters.AddWithValue("@EmployeeReplacing", FN(myReader, "EmployeeReplacing"))
                        .Parameters.AddWithValue("@AppTemplate", FN(myReader, "AppTemplate"))
                        .Parameters.AddWithValue("@HotJob", FN(myReader, "HotJob"))
                        .Parameters.AddWithValue("@WizComplete", FN(myReader, "WizComplete"))
                        .Parameters.AddWithValue("@Openings", FN(myReader, "openings"))
                        .Parameters.AddWithValue("@PostUntil", FN(myReader, "PostUntil"))
                        .Parameters.AddWithValue("@PostExternal", FN(myReader, "PostExternal"))
                        .Parameters.AddWithValue("@PostInternalUntil", FN(myReader, "PostInternalUntil"))
                        .Parameters.AddWithValue("@PostDate", FN(myReader, "PostDate"))
                        .Parameters.AddWithValue("@SkipRecruiter", FN(myReader, "SkipRecruiter"))
                        .Parameters.AddWithValue("@SkipRec", FN(myReader, "SkipRec"))
                        .Parameters.AddWithValue("@FBDate", FN(myReader, "FBDate"))
                        .Parameters.AddWithValue("@TemplateUsed", FN(myReader, "TemplateUsed"))
                        .Parameters.AddWithValue("@ZipCode", FN(myReader, "ZipCode"))
                        .Parameters.AddWithValue("@ApplyToURL", FN(myReader, "ApplyToURL"))
                        .ExecuteNonQuery()
                    End With
                End If
                myReader.Close()
                End Using
            Catch ex As Exception
                ' Any failure in the read or in the single insert returns False with FixEx's text.
                ' Because only one statement writes, no partial requisition row is left behind.
                pError = FixEx(ex)
                Return False
            End Try
        Else
            ' This branch reads nothing from the source database.
            pError = "Req " & pReqCode & " already exists In destination database."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Copies every question row of the requisition without checking that the requisition itself
    ''' exists at the destination. A row is skipped silently when its question text has no match in
    ''' the destination's ReqQuestionsGeneral, or when the destination already has a row with the
    ''' same code and mapped sequence. The function still returns True in those cases.
    ''' </summary>
    Public Shared Function ReqQuestionCopyDB(pReqCode As String, pConSource As SqlConnection, pConDest As SqlConnection, ByRef pError As String) As Boolean
        pError = ""
        Dim myQuestion As String = ""

        Try
            Dim cmd As New SqlClient.SqlCommand
            With cmd
                .Connection = pConSource
                .CommandType = CommandType.Text
                .Parameters.AddWithValue("@code", pReqCode)
                .CommandText = "SELECT  [Code],  [QOrder],  [Question],  [ChangedBy],  [ChangeDate],  [ChangeTime],  [GroupName],  [IsRequired],  [QSeq],  [IsPublic] From reqquestions where code = @code"
            End With
            ' Filling a DataSet reads all source rows up front and releases pConSource, which the
            ' loop needs free for its per-row GetReqQuestionQuestion lookups.
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            Dim dr As DataSet = New DataSet
            ' Holds the destination sequence for the current row; 0 means no matching question was
            ' found.
            Dim intQSeq As Integer = 0
            da.Fill(dr, "Main")
            ' One insert command is reused for every row. Its parameters are cleared on each pass
            ' so the names are not added twice.
            Dim dCmd As New SqlClient.SqlCommand
            With dCmd
                .Connection = pConDest
                .CommandType = CommandType.Text
                .CommandText = "insert reqquestions( [Code],  [QOrder],  [Question],  [ChangedBy],  [ChangeDate],  [ChangeTime],  [GroupName],  [IsRequired],  [QSeq],  [IsPublic] )  " &
                               "values (@code,@qorder,@question,@changedby,@changedate,@changetime,@groupname,@isrequired,@qseq,@ispublic)"
            End With
            Dim strQuestion = ""
            For Each row As DataRow In dr.Tables("Main").Rows
                ' The same question can have different sequence numbers in the two databases, so
                ' the link goes through its text. Example: a source row with qseq 7 looks up the
                ' text of source seq 7; the destination holds that same text under seq 12, so the
                ' row is inserted with qseq 12. When the text is missing at the destination, the
                ' lookup returns 0 and the row is skipped.
                strQuestion = GetReqQuestionQuestion(FN(row, "qseq"), pConSource)
                intQSeq = GetReqQuestionSeqNumber(strQuestion, pConDest)
                If intQSeq > 0 Then
                    ' Checking code plus mapped sequence lets a repeated copy skip rows already
                    ' present instead of inserting duplicates.
                    If Not CBool(ReqQuestionExists(FN(row, "Code"), intQSeq, pConDest)) Then
                        With dCmd
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@code", FN(row, "Code"))
                            .Parameters.AddWithValue("@qorder", FN(row, "QOrder"))
                            .Parameters.AddWithValue("@question", FN(row, "Question"))
                            .Parameters.AddWithValue("@changedby", FN(row, "Changedby"))
                            .Parameters.AddWithValue("@changedate", FN(row, "ChangeDate"))
                            .Parameters.AddWithValue("@changetime", FN(row, "ChangeTime"))
                            .Parameters.AddWithValue("@groupname", FN(row, "GroupName"))
                            .Parameters.AddWithValue("@isrequired", FN(row, "IsRequired"))
                            ' The destination sequence is written, never the source qseq.
                            .Parameters.AddWithValue("@qseq", intQSeq)
                            .Parameters.AddWithValue("@ispublic", FN(row, "IsPublic"))
                            .ExecuteNonQuery()
                        End With
                    End If
                End If
            Next

        Catch ex As Exception
            ' An exception partway through the loop returns False, but rows inserted on earlier
            ' passes stay in the destination.
            pError = FixEx(ex)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Declared As String, so the Boolean result reaches callers as "True" or "False". Any row with
    ''' the code makes it True. The reader is closed before returning, which leaves the connection
    ''' free for the next command; an exception from the query propagates to the caller.
    ''' </summary>
    Shared Function ReqExists(pReqcode As String, ByRef pCon As SqlConnection) As String
        Dim myreturn As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .Parameters.AddWithValue("@code", pReqcode)
            .CommandText = "Select code From requisition Where code =@code"
        End With
        Dim myreader As SqlClient.SqlDataReader = cmd.ExecuteReader
        If myreader.HasRows Then
            myreturn = True
        End If

        myreader.Close()
        Return myreturn
    End Function
    ''' <summary>
    ''' Same pattern as ReqExists, but a match needs both the requisition code and the question
    ''' sequence. ReqQuestionCopyDB uses it to avoid inserting the same question twice.
    ''' </summary>
    Shared Function ReqQuestionExists(pReqcode As String, pQseq As Integer, ByRef pCon As SqlConnection) As String
        Dim myreturn As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .Parameters.AddWithValue("@code", pReqcode)
            .Parameters.AddWithValue("@qseq", pQseq)
            .CommandText = "Select * From reqquestions where code=@code and qseq=@qseq"
        End With
        Dim myreader As SqlClient.SqlDataReader = cmd.ExecuteReader
        If myreader.HasRows Then
            myreturn = True
        End If

        myreader.Close()
        Return myreturn
    End Function
    ''' <summary>
    ''' Returns 0 for Nothing, when TU of the text gives an empty string, and when no row matches;
    ''' ReqQuestionCopyDB reads 0 as no match. The text is compared with LIKE, so any % or _ it
    ''' contains acts as a wildcard. When several rows match, only the first one read is used.
    ''' </summary>
    Shared Function GetReqQuestionSeqNumber(pReqQuestion As String, ByRef pCon As SqlConnection) As Integer
        Dim intSeq As Integer = 0

        If pReqQuestion Is Nothing = True Or TU(pReqQuestion) = "" Then
            Return 0
        End If
        Dim cmd As New SqlClient.SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .Parameters.Add("@question", SqlDbType.Text).Value = TU(pReqQuestion)
            .CommandText = "SELECT seq from ReqQuestionsGeneral where question like @question"
        End With
        Dim myreader As SqlClient.SqlDataReader = cmd.ExecuteReader
        If myreader.HasRows Then
            myreader.Read()
            intSeq = FN(myreader, "seq")
        End If
        myreader.Close()
        Return intSeq
    End Function
    ''' <summary>
    ''' Returns an empty string for seq 0 without querying, and also when no row has that seq. That
    ''' empty result makes GetReqQuestionSeqNumber return 0, so the question row is skipped by the
    ''' copy.
    ''' </summary>
    Shared Function GetReqQuestionQuestion(pSeq As Integer, ByRef pCon As SqlConnection) As String
        Dim myreturn As String = ""
        If pSeq = 0 Then
            Return ""
        End If
        Dim cmd As New SqlClient.SqlCommand
        With cmd
            .Connection = pCon
            .CommandType = CommandType.Text
            .Parameters.AddWithValue("@seq", pSeq)
            .CommandText = "SELECT question from ReqQuestionsGeneral where seq=@seq"
        End With
        Dim myreader As SqlClient.SqlDataReader = cmd.ExecuteReader
        If myreader.HasRows Then
            myreader.Read()
            myreturn = FN(myreader, "question")
        End If
        myreader.Close()
        Return myreturn
    End Function

End Class
