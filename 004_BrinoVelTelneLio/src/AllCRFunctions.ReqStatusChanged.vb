Imports System.Data.SqlClient
Imports System.Math
Imports System.Xml
Imports System.IO
Imports System.Net
Imports System.Text
Imports Microsoft.VisualBasic


Partial Public Class AllCRFunctions

    ''' <summary>
    ''' Records a requisition status change in up to three steps. For new status "C" it may first
    ''' ask eQuest to remove the requisition's board postings. It then writes a reqhistory row and
    ''' emails each user listed for the new status. con serves reads and the history insert; conX
    ''' serves the board updates, the code descriptions and the email error logging. Both
    ''' connections must be open. A new status with no "RS" code table row skips both the history
    ''' row and the emails.
    ''' </summary>
    Public Shared Sub ReqStatusChangedCon(ByVal xNewStatus As String, ByVal xOldStatus As String, ByVal xReq As String, _
                                      ByRef con As SqlConnection, ByRef conX As SqlConnection, ByVal xUser As String, _
                                      ByVal ChangeDate As String)
        Dim cmd As SqlCommand

        Dim rs As SqlDataReader
        Dim xNotif As String = ""
        Dim bError As Boolean = False
        Dim xChangeDate As String = ""

        ' A blank or unparsable ChangeDate falls back to today. It sets only the history date;
        ' changedate and changetime always record the actual moment.
        If Len(Trim(ChangeDate)) > 0 And IsDate(ChangeDate) Then
            xChangeDate = ChangeDate
        Else
            xChangeDate = Today.ToString("MM/dd/yyyy")
        End If

        If TU(xNewStatus) = "C" Then
            ' The posting removal runs only when setupequest is enabled.
            If TU(FindSetupField("enabled", "setupequest", con, "")) = "Y" Then
                Dim xURL As String = ""

                xURL &= "<input type=hidden name=""username"" value=""" & WebUtility.HtmlEncode(FindeQuestUserField(xUser, "equser", con)) & """>"
                xURL &= "<input type=hidden name=""password"" value=""" & WebUtility.HtmlEncode(FindeQuestUserField(xUser, "eqpwd", con)) & """>"
                xURL &= "<input type=hidden name=""action"" value=""Delete"">"
                xURL &= "<input type=hidden name=""return_url"" value=""" & WebUtility.HtmlEncode(FindSetupField("returnurldelete", "setupequest", con, "")) & """>"
                xURL &= "<input type=hidden name=""requisition_number"" value=""" & WebUtility.HtmlEncode(xReq) & """>"

                ' xCount numbers the board fields from 1 (board_id_1, board_id_2, ...), so after
                ' the loop a value above 1 means at least one board was found.
                Dim xCount As Integer = 1
                Dim cmd0 As New SqlCommand("select * from reqequestboards where rtrim(upper(code))='" & FQ(xReq) & "'", con)
                Dim rs0 As SqlDataReader
                Dim cmdStamps As New List(Of SqlCommand)

                rs0 = cmd0.ExecuteReader
                If rs0.HasRows Then
                    Do While rs0.Read
                        xURL &= "<input type=hidden name=""board_id_" & xCount.ToString & """ value=""" & WebUtility.HtmlEncode(FN(rs0, "boardid")) & """>"
                        xCount += 1
                        ' Run below, once the removal has been posted.
                        Dim cmdC As New SqlCommand("update reqequestboards set dateremoved='" & Today.ToString("MM/dd/yyyy") & "' where rtrim(upper(boardid))='" & FQ(FN(rs0, "boardid")) & "' and rtrim(upper(code))='" & FQ(xReq) & "'", conX)
                        ' Each dateremoved update is queued rather than run now. The queue runs on
                        ' conX only after the post succeeds and its response is read, so a failed
                        ' post leaves the boards unstamped.
                        cmdStamps.Add(cmdC)
                    Loop
                End If
                rs0.Close()

                If xCount > 1 Then
                    Try
                        Dim byteArray As Byte()
                        Dim encode As ASCIIEncoding = New ASCIIEncoding()
                        ' The hidden-field markup is sent as ASCII bytes in the body of a POST to
                        ' the configured posturl.
                        byteArray = encode.GetBytes(xURL)

                        Dim requestX As HttpWebRequest
                        Dim responseX As System.Net.HttpWebResponse
                        Dim requestStream As Stream
                        requestX = CType(Net.WebRequest.Create(FindSetupField("posturl", "setupequest", con, "")), HttpWebRequest)
                        requestX.Method = "POST"
                        requestX.ContentType = "text/xml"
                        requestX.ContentLength = byteArray.Length

                        requestStream = requestX.GetRequestStream()
                        requestStream.Write(byteArray, 0, byteArray.Length)
                        requestStream.Close()

                        Dim receiveStream As Stream
                        responseX = CType(requestX.GetResponse, HttpWebResponse)
                        receiveStream = responseX.GetResponseStream()
                        Dim reader As New StreamReader(receiveStream)

                        Dim xResp As String = reader.ReadToEnd
                        reader.Close()
                        responseX.Close()
                        For Each cmdC As SqlCommand In cmdStamps
                            cmdC.ExecuteNonQuery()
                        Next
                    Catch ex As Exception
                        ' A failed post is logged, and the status change is still recorded below.
                        WriteLogCon(ex, xUser, con)
                    End Try
                End If
            End If
        End If


        ' The syn column of the new status's RS code holds the comma-separated user ids to notify.
        cmd = New SqlCommand("select syn from codetables where rtrim(upper(code))='" & FQ(TU(xNewStatus)) & "' and rtrim(upper(wtable))='RS'", con)

        rs = cmd.ExecuteReader
        If rs.HasRows Then
            rs.Read()
            xNotif = FN(rs, "syn")
        Else
            bError = True
        End If
        rs.Close()

        If bError Then

        Else
            ' The history row keeps both a bold HTML form and a plain text form of the change,
            ' with old and new codes turned into descriptions by FD.
            Dim cmd1 As New SqlCommand("insert reqhistory(code,histdate,histtype,prettyhistory,changedby,changedate,changetime) values('" & FQ(xReq) & "'," & FBD(xChangeDate) & ",'Status changed from <B>" & FQ(WebUtility.HtmlEncode(FD(xOldStatus, "RS", conX))) & "</B> to <B>" & FQ(WebUtility.HtmlEncode(FD(xNewStatus, "RS", conX))) & "</B>','Status changed from " & FQ(FD(xOldStatus, "RS", conX)) & " to " & FQ(FD(xNewStatus, "RS", conX)) & "','" & FQ(TU(xUser)) & "','" & Today.ToString("MM/dd/yyyy") & "','" & TimeOfDay.ToString("T") & "')", con)
            cmd1.ExecuteNonQuery()

            If Len(Trim(xNotif)) > 0 Then

                ' A trailing comma makes the last id end like the others. Example: "U1,U2" becomes
                ' "U1,U2,"; the loop mails U1, then U2, then stops on the empty remainder.
                xNotif &= ","

                Do While InStr(xNotif, ",") <> 0
                    Try
                        Dim yNotif As String = ""
                        ' When there was no old status, the message leaves out the "from" part.
                        If Len(Trim(xOldStatus)) > 0 Then
                            yNotif = "This is to inform you that <B>" & WebUtility.HtmlEncode(FUFCon("username", xUser, con)) & "</B> has changed the status of requisition <B>" & WebUtility.HtmlEncode(TU(xReq)) & ": " & WebUtility.HtmlEncode(FindReqFieldCon(xReq, "descr", con)) & "</B> from <B>" & WebUtility.HtmlEncode(FD(xOldStatus, "RS", conX)) & "</B> to <B>" & WebUtility.HtmlEncode(FD(xNewStatus, "RS", conX)) & "</B> on <B>" & Today.ToString("MM/dd/yyyy") & "</B> at <B>" & TimeOfDay.ToString("T") & "</B>"
                        Else
                            yNotif = "This is to inform you that <B>" & WebUtility.HtmlEncode(FUFCon("username", xUser, con)) & "</B> has changed the status of requisition <B>" & WebUtility.HtmlEncode(TU(xReq)) & ": " & WebUtility.HtmlEncode(FindReqFieldCon(xReq, "descr", con)) & "</B> to <B>" & WebUtility.HtmlEncode(FD(xNewStatus, "RS", conX)) & "</B> on <B>" & Today.ToString("MM/dd/yyyy") & "</B> at <B>" & TimeOfDay.ToString("T") & "</B>"
                        End If
                        ' The sender is found from xUser and the recipient address from the id
                        ' before the first comma. Each send has its own Try, so one failed
                        ' recipient does not stop the rest.
                        SendCREmailCon(FindUserFromEmail(xUser, con), FindUserEmail(TU(Left(xNotif, InStr(xNotif, ",") - 1)), con), "Requisition Status Change - " & TU(xReq) & ": " & FindReqFieldCon(xReq, "descr", con), yNotif, con, xUser, True, Nothing, "H")
                    Catch ex As Exception
                        WriteLogCon(ex, xUser, conX)
                    End Try

                    ' Drops the handled id and its comma; Mid keeps at most 1000 characters of the
                    ' remainder.
                    xNotif = Trim(Mid(xNotif, InStr(xNotif, ",") + 1, 1000))
                Loop
            End If
        End If

    End Sub


End Class
