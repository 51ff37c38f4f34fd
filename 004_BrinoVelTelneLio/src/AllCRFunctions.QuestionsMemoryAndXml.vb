' Shared helpers on AllCRFunctions build Telerik panel and menu items, look up question answer
' types and acceptable drop-down answers, map search field codes to an input kind, edit a
' fixed-width 200-character memory string of one-character flags, and post an XML document over
' HTTP. The question helpers use the caller's SqlConnection, which must already be open. Each one
' opens a single data reader and closes it before returning, so they can call one another on the
' same connection; AnswerIsAcceptable calls QuestionIsDropDown first. Memory edits go through
' ReadMemory and WriteMemoryNoSave, or through WriteMemoryCon, which also stores the result in the
' login table.
Imports System
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Xml

Imports PelroNex.xRecord
Imports PelroNex.xFieldObject

Imports Telerik.Web.UI


Partial Public Class AllCRFunctions

    ''' <summary>
    ''' Appends a panel item with the given text and URL under xParent. When NewWindow is set,
    ''' Target "_blank" makes the link open in a new browser window.
    ''' </summary>
    Public Shared Sub AddPI(ByVal xName As String, ByVal xLink As String, ByVal xParent As RadPanelItem, ByVal NewWindow As Boolean)

        Dim thetab1 As New Telerik.Web.UI.RadPanelItem

        thetab1.Text = xName
        thetab1.NavigateUrl = xLink
        If NewWindow Then
            thetab1.Target = "_blank"
        End If

        xParent.Items.Add(thetab1)

    End Sub

    ''' <summary>
    ''' Adds a menu item with trimmed text and URL. It sets no CSS classes and no target, unlike the
    ''' overload below.
    ''' </summary>
    Public Shared Sub AddMenuItem(ByVal mName As String, ByVal mLink As String, ByVal mGroup As RadMenuItem, ByVal WhichLevel As Integer)

        Dim thetab1 As New Telerik.Web.UI.RadMenuItem
        thetab1.Text = Trim(mName)
        thetab1.NavigateUrl = Trim(mLink)
        mGroup.Items.Add(thetab1)

    End Sub

    ''' <summary>
    ''' Level 2 gets the Child2MenuItem class set, and any other level, such as 0 or 3, gets the
    ''' ChildMenuItem set. Each set covers the normal, focused and clicked states.
    ''' </summary>
    Public Shared Sub AddMenuItem(ByVal mName As String, ByVal mLink As String, ByVal mGroup As RadMenuItem, ByVal WhichLevel As Integer, ByVal NewWindow As Boolean)

        Dim thetab1 As New Telerik.Web.UI.RadMenuItem
        thetab1.Text = Trim(mName)
        thetab1.NavigateUrl = Trim(mLink)
        If NewWindow Then
            thetab1.Target = "_blank"
        End If

        If WhichLevel = 2 Then
            thetab1.CssClass = "Child2MenuItem"
            thetab1.FocusedCssClass = "Child2MenuItemOver"
            thetab1.ClickedCssClass = "Child2MenuItemClicked"
        Else
            thetab1.CssClass = "ChildMenuItem"
            thetab1.FocusedCssClass = "ChildMenuItemOver"
            thetab1.ClickedCssClass = "ChildMenuItemClicked"
        End If

        mGroup.Items.Add(thetab1)

    End Sub

    ''' <summary>
    ''' Returns True only when the row exists in reqquestionsgeneral and its answertype reads "DD";
    ''' a missing row or any other type gives False. The reader is closed before returning so the
    ''' same connection can run the caller's next command.
    ''' </summary>
    Public Shared Function QuestionIsDropDown(ByVal WhichQ As String, ByRef con As SqlClient.SqlConnection) As Boolean

        Dim tSQL As String
        tSQL = "select answertype from reqquestionsgeneral where seq=" & FBN(WhichQ)
        Dim mytest As New SqlClient.SqlCommand(tSQL, con)
        Dim RsTest As SqlClient.SqlDataReader
        RsTest = mytest.ExecuteReader
        If RsTest.HasRows Then
            RsTest.Read()
            If TU(FN(RsTest, "answertype")) = "DD" Then
                QuestionIsDropDown = True
            Else
                QuestionIsDropDown = False
            End If

        Else
            QuestionIsDropDown = False
        End If
        RsTest.Close()

    End Function

    ''' <summary>
    ''' Makes the same drop-down check as QuestionIsDropDown, but against the application questions
    ''' in appapplication.
    ''' </summary>
    Public Shared Function AppQuestionIsDropDown(ByVal WhichQ As String, ByRef con As SqlClient.SqlConnection) As Boolean

        Dim tSQL As String
        tSQL = "select answertype from appapplication where seq=" & FBN(WhichQ)
        Dim mytest As New SqlClient.SqlCommand(tSQL, con)
        Dim RsTest As SqlClient.SqlDataReader
        RsTest = mytest.ExecuteReader
        If RsTest.HasRows Then
            RsTest.Read()
            If TU(FN(RsTest, "answertype")) = "DD" Then
                AppQuestionIsDropDown = True
            Else
                AppQuestionIsDropDown = False
            End If
        Else
            AppQuestionIsDropDown = False
        End If
        RsTest.Close()

    End Function

    ''' <summary>
    ''' The result starts as True so non-drop-down questions pass. For a drop-down, the answer is
    ''' compared with each stored choice after that choice is right-trimmed and upper-cased; a
    ''' stored "Yes " is compared as "YES". No matching choice counts as unacceptable, as does any
    ''' acceptable flag other than "Y".
    ''' </summary>
    Public Shared Function AnswerIsAcceptable(ByVal WhichQ As String, ByVal WhichAnswer As String, ByRef con As SqlClient.SqlConnection) As Boolean

        AnswerIsAcceptable = True
        Dim tSQL As String
        ' QuestionIsDropDown runs and closes its own reader before this branch opens another
        ' reader on the same connection.
        If QuestionIsDropDown(WhichQ, con) Then
            'only check answers for drop downs
            tSQL = "select acceptable from reqquestionsgeneraldd where qseq=" & FBN(WhichQ) & " and rtrim(upper(ddchoice))='" & FQ(WhichAnswer) & "'"
            Dim mytest As New SqlClient.SqlCommand(tSQL, con)
            Dim RsTest As SqlClient.SqlDataReader
            RsTest = mytest.ExecuteReader
            If RsTest.HasRows Then
                RsTest.Read()
                If TU(FN(RsTest, "acceptable")) = "Y" Then
                    AnswerIsAcceptable = True
                Else
                    AnswerIsAcceptable = False
                End If
            Else
                AnswerIsAcceptable = False
            End If
            RsTest.Close()

        Else
            AnswerIsAcceptable = True
            'txt and memos are always acceptable
        End If

    End Function

    ''' <summary>
    ''' Application-question version of AnswerIsAcceptable. The type comes from appapplication and
    ''' the choices from appapplicationdd, with the same rules for unmatched choices and the "Y"
    ''' flag.
    ''' </summary>
    Public Shared Function AppQAnswerIsAcceptable(ByVal WhichQ As String, ByVal WhichAnswer As String, ByRef con As SqlClient.SqlConnection) As Boolean

        AppQAnswerIsAcceptable = True
        Dim tSQL As String
        If AppQuestionIsDropDown(WhichQ, con) Then
            'only check answers for drop downs
            tSQL = "select acceptable from appapplicationdd where qseq=" & FBN(WhichQ) & " and rtrim(upper(ddchoice))='" & FQ(WhichAnswer) & "'"
            Dim mytest As New SqlClient.SqlCommand(tSQL, con)
            Dim RsTest As SqlClient.SqlDataReader
            RsTest = mytest.ExecuteReader
            If RsTest.HasRows Then
                RsTest.Read()
                If TU(FN(RsTest, "acceptable")) = "Y" Then
                    AppQAnswerIsAcceptable = True
                Else
                    AppQAnswerIsAcceptable = False
                End If
            Else
                AppQAnswerIsAcceptable = False
            End If
            RsTest.Close()

        Else
            AppQAnswerIsAcceptable = True
            'txt and memos are always acceptable
        End If

    End Function

    ''' <summary>
    ''' Returns the answer type of an appapplication row that is a question (qatype 'Q'), with the
    ''' sequence passed as a parameter. When no such row exists the result is Nothing, not an empty
    ''' string, so callers comparing it must allow for that.
    ''' </summary>
    Public Shared Function AppQType(ByVal WhichSeq As String, ByRef con As SqlClient.SqlConnection) As String

        Dim tSQL As String
        tSQL = "select answertype from appapplication where seq=@seq and qatype='Q'"
        Dim mytest As New SqlClient.SqlCommand(tSQL, con)
        mytest.Parameters.AddWithValue("@seq", WhichSeq)
        Dim RsTest As SqlClient.SqlDataReader
        RsTest = mytest.ExecuteReader
        If RsTest.HasRows Then
            RsTest.Read()
            AppQType = TU(FN(RsTest, "answertype"))
        End If
        RsTest.Close()

    End Function

    ''' <summary>
    ''' Makes the same lookup against reqquestionsgeneral, with no qatype filter; a missing row
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function ReqQType(ByVal WhichSeq As String, ByRef con As SqlClient.SqlConnection) As String

        Dim tSQL As String
        tSQL = "select answertype from reqquestionsgeneral where seq=@seq"
        Dim mytest As New SqlClient.SqlCommand(tSQL, con)
        mytest.Parameters.AddWithValue("@seq", WhichSeq)
        Dim RsTest As SqlClient.SqlDataReader
        RsTest = mytest.ExecuteReader
        If RsTest.HasRows Then
            RsTest.Read()
            ReqQType = TU(FN(RsTest, "answertype"))
        End If
        RsTest.Close()

    End Function

    ''' <summary>
    ''' Makes the same lookup against invitequestions; a missing row returns Nothing.
    ''' </summary>
    Public Shared Function InvQType(ByVal WhichSeq As String, ByRef con As SqlClient.SqlConnection) As String

        Dim tSQL As String
        tSQL = "select answertype from invitequestions where seq=@seq"
        Dim mytest As New SqlClient.SqlCommand(tSQL, con)
        mytest.Parameters.AddWithValue("@seq", WhichSeq)
        Dim RsTest As SqlClient.SqlDataReader
        RsTest = mytest.ExecuteReader
        If RsTest.HasRows Then
            RsTest.Read()
            InvQType = TU(FN(RsTest, "answertype"))
        End If
        RsTest.Close()

    End Function

    ''' <summary>
    ''' Returns True for exactly seven field codes (SKILL, DEGREE, MAJOR, ROUTEDTO, INTERVIEWEDBY,
    ''' OFFERS, SC), compared after TU. Every other code, including an empty one, gives False.
    ''' </summary>
    Public Shared Function HasAllOrAny(ByVal WhichField As String) As Boolean

        HasAllOrAny = False
        If TU(WhichField) = "SKILL" Or _
            TU(WhichField) = "DEGREE" Or _
            TU(WhichField) = "MAJOR" Or _
            TU(WhichField) = "ROUTEDTO" Or _
            TU(WhichField) = "INTERVIEWEDBY" Or _
            TU(WhichField) = "OFFERS" Or _
            TU(WhichField) = "SC" Then
            HasAllOrAny = True
        End If

    End Function

    ''' <summary>
    ''' Classifies a search field code as NONE, TXT, CMB, CUSTOM, DATE, APPQ, REQQ, INVQ, SAVED or
    ''' LST. Codes starting with MISC are settled from the setup table instead of the fixed list.
    ''' </summary>
    Public Shared Function WhatType(ByVal WhichField As String, ByRef con As SqlClient.SqlConnection) As String

        ' For a MISC field the kind is read from a setup column named after the field, so "Misc3"
        ' reads column [aMisc3type]. A "Y" there means LST and anything else means TXT; if setup
        ' has no rows the result stays Nothing. Doubling any ] keeps the field name inside one
        ' bracketed column name.
        If TU(Microsoft.VisualBasic.Left(WhichField, 4)) = "MISC" Then

            'could be misc text or list
            Dim mycommand2 As New SqlClient.SqlCommand("select [a" & Trim(WhichField).Replace("]", "]]") & "type] as duh from setup", con)
            Dim RsTest As SqlClient.SqlDataReader
            RsTest = mycommand2.ExecuteReader
            If RsTest.HasRows() Then
                RsTest.Read()
                If TU(FN(RsTest, "duh")) = "Y" Then
                    WhatType = "LST"
                Else
                    WhatType = "TXT"
                End If
            End If
            RsTest.Close()

            ' Leaving here keeps a MISC code from reaching the Select Case and its LST default.
            Exit Function

        End If

        Select Case TU(WhichField)


            Case "ONEREQ" : WhatType = "NONE"
            Case "NOREQS" : WhatType = "NONE"
            Case "NOREFS" : WhatType = "NONE"

            Case "RESP" : WhatType = "TXT"
            Case "RESUMETEXT" : WhatType = "TXT"
            Case "MHBRANCH" : WhatType = "TXT"
            Case "MHRANK" : WhatType = "TXT"
            Case "EMPREF" : WhatType = "TXT"
            Case "EMAIL" : WhatType = "TXT"
            Case "FIRSTNAME" : WhatType = "TXT"
            Case "LASTNAME" : WhatType = "TXT"
            Case "HOMECITY" : WhatType = "TXT"
            Case "HOMEZIP" : WhatType = "TXT"
            Case "APPNOTE" : WhatType = "TXT"
            Case "REQNOTE" : WhatType = "TXT"

            Case "APPDATERANGE" : WhatType = "CMB"
            Case "LASTDATERANGE" : WhatType = "CMB"

            Case "CUSTOM" : WhatType = "CUSTOM"

            Case "APPDATES" : WhatType = "DATE"
            Case "LASTLOGIN" : WhatType = "DATE"
            Case "LASTDATES" : WhatType = "DATE"

            Case "APPQ" : WhatType = "APPQ"
            Case "REQQ" : WhatType = "REQQ"
            Case "INVQ" : WhatType = "INVQ"

            Case "SAVED" : WhatType = "SAVED"

            ' Any code not listed, including an empty string, is treated as a list field.
            Case Else : WhatType = "LST"

        End Select

    End Function

    ''' <summary>
    ''' Returns the one-character flag at 1-based position xValue after padding the memory with
    ''' spaces to 200 characters, so a short or empty memory reads as a space. A position of 201 or
    ''' more returns an empty string, and a position below 1 makes Mid throw.
    ''' </summary>
    Public Shared Function ReadMemory(ByVal xMemory As String, ByVal xValue As Integer) As String

        Dim mString As String
        mString = Microsoft.VisualBasic.Left(xMemory & Microsoft.VisualBasic.Space(201), 200)

        Return Microsoft.VisualBasic.Mid(mString, xValue, 1)

    End Function

    ''' <summary>
    ''' Returns a copy of the memory with position xValue replaced by the first character of the
    ''' trimmed xNew, or by a space when xNew is blank; nothing is stored. For example, memory
    ''' "ABC", xNew "x" and xValue 2 give "AxC" padded to 200. A position above 200 falls past the
    ''' cut and is dropped, and xValue 0 or less makes Left throw.
    ''' </summary>
    Public Shared Function WriteMemoryNoSave(ByVal xMemory As String, ByVal xNew As String, ByVal xValue As Integer) As String

        Dim mString As String
        mString = Microsoft.VisualBasic.Left(RTrim(xMemory) & Microsoft.VisualBasic.Space(201), 200)

        WriteMemoryNoSave = ""
        WriteMemoryNoSave = Microsoft.VisualBasic.Left(mString, xValue - 1) & Microsoft.VisualBasic.Left(Trim(xNew) & Microsoft.VisualBasic.Space(2), 1) & Microsoft.VisualBasic.Mid(mString, xValue + 1, 200)
        ' The result is always exactly 200 characters.
        WriteMemoryNoSave = Microsoft.VisualBasic.Left(RTrim(WriteMemoryNoSave) & Microsoft.VisualBasic.Space(201), 200)

    End Function

    ''' <summary>
    ''' Builds the new memory exactly as WriteMemoryNoSave does, writes it to the memory column of
    ''' the login rows whose trimmed, upper-cased userid equals the parameter, and returns it. A
    ''' Nothing from TU(xUserID) is sent as an empty string. The affected row count is not checked,
    ''' so an unmatched user still gets the edited string back.
    ''' </summary>
    Public Shared Function WriteMemoryCon(ByVal xMemory As String, ByVal xNew As String, ByVal xValue As Integer _
        , ByRef con As SqlClient.SqlConnection, ByVal xUserID As String) As String

        Dim mString As String
        mString = Microsoft.VisualBasic.Left(RTrim(xMemory) & Microsoft.VisualBasic.Space(201), 200)

        WriteMemoryCon = ""
        WriteMemoryCon = Microsoft.VisualBasic.Left(mString, xValue - 1) & Microsoft.VisualBasic.Left(Trim(xNew) & Microsoft.VisualBasic.Space(2), 1) & Microsoft.VisualBasic.Mid(mString, xValue + 1, 200)
        WriteMemoryCon = Microsoft.VisualBasic.Left(RTrim(WriteMemoryCon) & Microsoft.VisualBasic.Space(201), 200)

        Dim tSQL As String
        tSQL = "update login set memory='" & FQ(WriteMemoryCon) & "' where rtrim(upper(userid))=@userid"
        Dim mycommand As New SqlClient.SqlCommand(tSQL, con)
        mycommand.Parameters.AddWithValue("@userid", If(TU(xUserID), ""))
        mycommand.ExecuteNonQuery()

    End Function

    ''' <summary>
    ''' Posts the document's InnerXml to v_strURL and returns the response parsed into a new
    ''' XmlDocument. The result is Nothing when the status is not OK or when any step throws,
    ''' because the Catch block does nothing with the exception. GetResponse throws WebException for
    ''' most error statuses, so those also end as Nothing.
    ''' </summary>
    Public Shared Function PostXMLTransaction(ByVal v_strURL As String, ByVal v_objXMLDoc As System.Xml.XmlDocument) As System.Xml.XmlDocument

        Dim l_strPostData As String = ""
        l_strPostData = v_objXMLDoc.InnerXml()

        Dim l_objWebReq As HttpWebRequest
        Dim l_objWebResp As HttpWebResponse = Nothing
        Dim l_objReqStream As Stream = Nothing
        Dim l_objRespStream As Stream = Nothing
        Dim l_objTextReader As XmlTextReader
        PostXMLTransaction = Nothing
        ' The body runs once, since Exit Do follows the Try block on every path.
        Do While True
            l_objWebReq = HttpWebRequest.Create(v_strURL)
            Try
                ' Sent as UTF-8, the encoding the content type names.
                Dim l_arrPostData As Byte() = Encoding.UTF8.GetBytes(l_strPostData)
                l_objWebReq.Method = "POST"
                ' ContentLength is the byte count of the UTF-8 data, which can be larger than the
                ' character count for non-ASCII text.
                l_objWebReq.ContentLength = l_arrPostData.Length()
                l_objWebReq.ContentType = "text/xml; encoding='utf-8'"

                l_objReqStream = l_objWebReq.GetRequestStream()
                l_objReqStream.Write(l_arrPostData, 0, l_arrPostData.Length)
                l_objReqStream.Close()

                l_objWebResp = l_objWebReq.GetResponse
                ' Only a 200 status reads the response body; any other status leaves the result as
                ' Nothing.
                If l_objWebResp.StatusCode() = HttpStatusCode.OK Then
                    l_objRespStream = l_objWebResp.GetResponseStream
                    l_objTextReader = New XmlTextReader(l_objRespStream)
                    Dim l_objXMLResponse As XmlDocument = New XmlDocument()
                    l_objXMLResponse.Load(l_objTextReader)
                    PostXMLTransaction = l_objXMLResponse
                    l_objTextReader.Close()
                End If

                l_objWebResp.Close()
            Catch ex As Exception
            Finally
                ' Finally closes the request stream, the response stream and the response on both
                ' success and failure, even when the Try block has already closed them.
                If l_objReqStream IsNot Nothing Then l_objReqStream.Close()
                If l_objRespStream IsNot Nothing Then l_objRespStream.Close()
                If l_objWebResp IsNot Nothing Then l_objWebResp.Close()

                l_objTextReader = Nothing
                l_objReqStream = Nothing
                l_objRespStream = Nothing
                l_objWebResp = Nothing
                l_objWebReq = Nothing
            End Try
            Exit Do
        Loop

    End Function

End Class
