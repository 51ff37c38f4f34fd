' Builds an HTML table of the visible offer approval questions and their saved answers for one
' application and offer sequence. Questions are read on con, and while that reader stays open each
' question's answer is queried on conA, so the two connections must allow two readers open at
' once.
Imports Microsoft.VisualBasic
Imports System.Web.Configuration
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports TSHAK.Components
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Math
Imports System.Linq

Partial Public Class AllCRFunctions


    Public Shared Function GetOLQuestions(ByVal WhichApplnum As String, ByVal WhichReq As String, ByRef con As SqlConnection, ByRef conA As SqlConnection, ByVal OfferSeq As String, ByVal AnswersOnly As Boolean) As String
        ' A blank or whitespace-only application number or requirement returns an empty string,
        ' not an empty table.
        If Len(Trim(WhichApplnum)) <= 0 Or Len(Trim(WhichReq)) <= 0 Then
            Return ""
        End If

        Dim ReturnVal As String = "<table cellspacing=4>" & _
            "<TR>" & _
            "<TD><B><span style=""font-family: verdana; font-size: 10pt"">Offer Approval Questions</span></B></TD></TR>"
        ReturnVal = ReturnVal & "<TR><TD colspan=4><HR color=black noshade></TD></TR>"


        Dim holdapp As String
        ' Rows with qhidden 'Y' are skipped, and isnull makes a NULL qhidden count as visible; seq
        ' breaks ties within the same qorder.
        Dim cmdOAQuestions As New SqlCommand("select seq,question,answertype,ddchoices,qhidden from offerquestions where isnull(qhidden,'')<>'Y' order by qorder, seq", con)
        Dim readerOAQuestions As SqlDataReader
        readerOAQuestions = cmdOAQuestions.ExecuteReader()

        If readerOAQuestions.HasRows = True Then
            Do While readerOAQuestions.Read()
                holdapp = ""
                Dim cmdOAnswers As New SqlCommand("select seq,answer from offeranswers where applnum=@applnum and qseq=@qseq and offerseq=@offerseq", conA)
                cmdOAnswers.Parameters.AddWithValue("@applnum", WhichApplnum)
                cmdOAnswers.Parameters.AddWithValue("@qseq", FN(readerOAQuestions, "seq"))
                cmdOAnswers.Parameters.AddWithValue("@offerseq", Trim(OfferSeq))
                Dim readerOAnswers As SqlDataReader
                readerOAnswers = cmdOAnswers.ExecuteReader()
                If readerOAnswers.HasRows = True Then
                    ' If several answer rows match, only the first one read is shown.
                    readerOAnswers.Read()
                    holdapp = HttpUtility.HtmlEncode(FN(readerOAnswers, "answer"))
                End If
                ' The answer reader is closed on every pass so that conA is free for the next
                ' question's query.
                readerOAnswers.Close()
                ' With AnswersOnly, a question with no answer or a blank answer is left out;
                ' otherwise every visible question is listed, with an empty cell when unanswered.
                If AnswersOnly = True Then
                    If Len(Trim(holdapp)) > 0 Then
                        ReturnVal = ReturnVal & "<TR><TD><B><span style=""font-family: verdana; font-size: 8pt"">" & FN(readerOAQuestions, "question") & "</span></B></TD></TR>"
                        ReturnVal = ReturnVal & "<TR><TD>" & holdapp & "</TD></TR>"
                        ReturnVal = ReturnVal & "<TR><TD>&nbsp;</TD></TR>"
                    End If
                Else
                    ReturnVal = ReturnVal & "<TR><TD><B><span style=""font-family: verdana; font-size: 8pt"">" & FN(readerOAQuestions, "question") & "</span></B></TD></TR>"
                    ReturnVal = ReturnVal & "<TR><TD>" & holdapp & "</TD></TR>"
                    ReturnVal = ReturnVal & "<TR><TD>&nbsp;</TD></TR>"
                End If
            Loop
        End If
        readerOAQuestions.Close()
        ' When there are no questions, the result is still a closed table holding only the heading
        ' and rule.
        ReturnVal = ReturnVal & "</table>"
        Return ReturnVal
    End Function

End Class
