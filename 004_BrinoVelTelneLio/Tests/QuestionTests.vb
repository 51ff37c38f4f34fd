''' <summary>
''' Exercises the question helpers in AllCRFunctions and their BrinoVel.PopStuff module copies
''' against seeded choice and question tables. Drop-down lists come back as option tags sorted by
''' trimmed choice, with the trimmed answer marked selected, and InviteQDDMaxLength gives the
''' longest choice or 0. Only drop-down questions restrict answers, matching acceptable choices
''' without regard to case, while other or unknown questions accept anything. PopAppReqQuestions
''' copies a requisition's questions into appreqquestions in qorder, once each, skipping NULL seqs.
''' ReqQList and GetOLQuestions render the questions as HTML with encoded answers, leaving out
''' hidden offer questions and, when asked, unanswered ones.
''' </summary>
Public Class QuestionTests
    <Fact>
    Public Sub Choice_lists_mark_the_answer_selected()
        Dim cs = NewDatabase()
        Exec(cs, "insert reqquestionsgeneraldd(qseq,ddchoice) values(7,'Yes'),(7,' No '),(8,'Other')")
        Exec(cs, "insert appapplicationdd(qseq,ddchoice) values(3,'Day'),(3,'Night')")
        Exec(cs, "insert invitequestionsdd(qseq,ddchoice) values(4,'Good'),(4,'Excellent'),(5,'Much longer choice')")
        Using con = Open(cs)
            Assert.Equal("<option value=""No"">No" & vbCrLf & "<option selected value=""Yes"">Yes" & vbCrLf, AllCRFunctions.FindReqQDD("7", con, " Yes"))
            Assert.Equal("<option value=""No"">No" & vbCrLf & "<option value=""Yes"">Yes" & vbCrLf, AllCRFunctions.FindReqQDD("7", con, ""))
            Assert.Equal("<option value=""Day"">Day" & vbCrLf & "<option  selected value=""Night"">Night" & vbCrLf, AllCRFunctions.PopAppQDD("3", con, "Night"))
            Assert.Equal("<option  selected value=""Excellent"">Excellent" & vbCrLf & "<option value=""Good"">Good" & vbCrLf, AllCRFunctions.PopInviteQDD("4", con, "Excellent"))
            Assert.Equal(9, AllCRFunctions.InviteQDDMaxLength("4", con))
            Assert.Equal(0, AllCRFunctions.InviteQDDMaxLength("6", con))
            ' the module copies send a blank seq as NULL
            Assert.Equal("<option value=""Day"">Day" & vbCrLf & "<option value=""Night"">Night" & vbCrLf, BrinoVel.PopStuff.PopAppQDD("3", con, ""))
            Assert.Equal("", BrinoVel.PopStuff.PopInviteQDD(" ", con, ""))
        End Using
    End Sub

    <Fact>
    Public Sub Answers_are_checked_against_drop_down_choices()
        Dim cs = NewDatabase()
        Dim dd = Exec(cs, "insert reqquestionsgeneral(answertype,question) values('dd','Licensed?'); select @@identity")
        Dim txt = Exec(cs, "insert reqquestionsgeneral(answertype,question) values('TXT','Why?'); select @@identity")
        Exec(cs, "insert reqquestionsgeneraldd(qseq,ddchoice,acceptable) values(@p0,'YES','Y'),(@p0,'NO','N')", dd)
        Dim app = Exec(cs, "insert appapplication(answertype,qatype) values('DD','Q'); select @@identity")
        Dim appText = Exec(cs, "insert appapplication(answertype,qatype) values('MEMO','A'); select @@identity")
        Exec(cs, "insert appapplicationdd(qseq,ddchoice,acceptable) values(@p0,'DAY','y')", app)
        Dim inv = Exec(cs, "insert invitequestions(answertype) values('dd '); select @@identity")
        Using con = Open(cs)
            Assert.True(AllCRFunctions.QuestionIsDropDown(dd.ToString(), con))
            Assert.False(AllCRFunctions.QuestionIsDropDown(txt.ToString(), con))
            Assert.True(AllCRFunctions.AnswerIsAcceptable(dd.ToString(), "yes", con))
            Assert.False(AllCRFunctions.AnswerIsAcceptable(dd.ToString(), "NO", con))
            Assert.False(AllCRFunctions.AnswerIsAcceptable(dd.ToString(), "MAYBE", con))
            Assert.True(AllCRFunctions.AnswerIsAcceptable(txt.ToString(), "anything", con))
            Assert.True(AllCRFunctions.AnswerIsAcceptable("999", "anything", con))
            Assert.True(AllCRFunctions.AppQAnswerIsAcceptable(app.ToString(), "Day", con))
            Assert.False(AllCRFunctions.AppQAnswerIsAcceptable(app.ToString(), "Night", con))
            Assert.True(AllCRFunctions.AppQAnswerIsAcceptable(appText.ToString(), "Night", con))
            Assert.Equal("DD", AllCRFunctions.ReqQType(dd.ToString(), con))
            Assert.Equal("DD", AllCRFunctions.AppQType(app.ToString(), con))
            Assert.Null(AllCRFunctions.AppQType(appText.ToString(), con))
            Assert.Equal("DD", AllCRFunctions.InvQType(inv.ToString(), con))
            Assert.Null(AllCRFunctions.InvQType("999", con))
        End Using
    End Sub

    <Fact>
    Public Sub PopAppReqQuestions_attaches_each_requisition_question_once()
        Dim cs = NewDatabase()
        Dim q1 = Exec(cs, "insert reqquestionsgeneral(answertype,question) values('TXT','Years of experience?'); select @@identity")
        Dim q2 = Exec(cs, "insert reqquestionsgeneral(answertype,question) values('DD','Licensed?'); select @@identity")
        Exec(cs, "insert reqquestions(code,qseq,qorder) values('REQ1',@p0,2),('REQ1',@p1,1),('REQ1',NULL,3),('REQ2',@p0,1)", q1, q2)
        Dim applnum = Exec(cs, "insert applicant(lastname,firstname) values('Doe','Jane'); select @@identity").ToString()
        Dim ar = CInt(Exec(cs, "insert appreq(applnum,reqcode) values(@p0,'REQ1'); select @@identity", applnum))
        Using con = Open(cs), con2 = Open(cs)
            ' as 001's AddApplicant calls it
            AllCRFunctions.PopAppReqQuestions(applnum, "req1", LTrim(Str(ar)), con, con2, "api")
            AllCRFunctions.PopAppReqQuestions(applnum, "REQ1", LTrim(Str(ar)), con, con2, "API")
            AllCRFunctions.PopAppReqQuestions("", "REQ1", LTrim(Str(ar)), con, con2, "API")
        End Using
        Assert.Equal("1:2:" & q2.ToString() & ":API|2:1:" & q1.ToString() & ":API", RowText(cs, "select qorder,qseq,oseq,changedby from appreqquestions where applnum=@p0 and appreqseq=@p1 and answer='' order by qorder", applnum, ar))
        Exec(cs, "update appreqquestions set answer='5 & more' where oseq=@p0", q1)
        Using con = Open(cs)
            Dim html = AllCRFunctions.ReqQList("req1", applnum, con)
            Assert.StartsWith("<table cellspacing=4>", html)
            Assert.Contains("<TR><TD><B>Years of experience?</B></TD></TR><TR><TD>5 &amp; more</TD></TR><TR><TD>&nbsp;</TD></TR>", html)
            Assert.Equal("", AllCRFunctions.ReqQList("REQ1", " ", con))
        End Using
        ' the module copy does the same
        Dim ar2 = Exec(cs, "insert appreq(applnum,reqcode) values(@p0,'REQ2'); select @@identity", applnum).ToString()
        Using con = Open(cs), con2 = Open(cs)
            BrinoVel.PopStuff.PopAppReqQuestions(applnum, "REQ2", ar2, con, con2, "x")
        End Using
        Assert.Equal("1", RowText(cs, "select count(*) from appreqquestions where appreqseq=@p0", ar2))
    End Sub

    <Fact>
    Public Sub GetOLQuestions_lists_visible_offer_questions_with_answers()
        Dim cs = NewDatabase()
        Dim q1 = Exec(cs, "insert offerquestions(question,qorder) values('Start date?',1); select @@identity")
        Exec(cs, "insert offerquestions(question,qorder,qhidden) values('Hidden?',2,'Y')")
        Exec(cs, "insert offerquestions(question,qorder) values('Bonus?',3)")
        Exec(cs, "insert offeranswers(applnum,qseq,offerseq,answer) values(12,@p0,4,'<soon>'),(12,@p0,5,'later')", q1)
        Using con = Open(cs), conA = Open(cs)
            Dim all = AllCRFunctions.GetOLQuestions("12", "REQ1", con, conA, " 4 ", False)
            Assert.Contains("8pt"">Start date?</span></B></TD></TR><TR><TD>&lt;soon&gt;</TD></TR>", all)
            Assert.Contains("8pt"">Bonus?</span></B></TD></TR><TR><TD></TD></TR>", all)
            Assert.DoesNotContain("Hidden?", all)
            Dim answered = AllCRFunctions.GetOLQuestions("12", "REQ1", con, conA, "4", True)
            Assert.Contains("Start date?", answered)
            Assert.DoesNotContain("Bonus?", answered)
            Assert.Equal("", AllCRFunctions.GetOLQuestions("12", "", con, conA, "4", True))
        End Using
    End Sub
End Class
