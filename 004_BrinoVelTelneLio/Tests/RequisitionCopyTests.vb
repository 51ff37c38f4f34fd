Imports System.Data.SqlClient

Public Class RequisitionCopyTests
    <Fact>
    Public Sub Copies_requisition_and_its_questions_remapping_question_seq_by_text()
        ' err starts non-empty, so the later empty check shows that a successful copy clears it.
        Dim src = NewDatabase(), dst = NewDatabase(), err = "x"
        Exec(src, "insert requisition(code,descr,opendate,openings,jobdesc) values('R1','Welder','03/15/2024',2,'Welds')")
        ' Source and destination insert the same texts in different orders. Can you weld? is 1 in
        ' the source and 3 in the destination, while Do you drive? is 2 in both.
        For Each q In {"Can you weld?", "Do you drive?", "Only in source?"}
            Exec(src, "insert reqquestionsgeneral(question) values(@p0)", q)
        Next
        For Each q In {"Other", "Do you drive?", "Can you weld?"}
            Exec(dst, "insert reqquestionsgeneral(question) values(@p0)", q)
        Next
        ' qseq 3 has no match in the destination and qseq 0 no general question: both are skipped
        For Each s In {1, 2, 3, 0}
            Exec(src, "insert reqquestions(code,qorder,question,qseq,isrequired) values('R1',@p0,'q',@p0,'Y')", s)
        Next
        Using cs = Open(src), cd = Open(dst)
            Assert.True(Requisition.RequisitionCopyDB("R1", cs, cd, err))
            Assert.Equal("", err)
            Assert.True(Requisition.ReqQuestionCopyDB("R1", cs, cd, err))
            Assert.True(Requisition.ReqQuestionCopyDB("R1", cs, cd, err)) ' a second copy adds no duplicates
        End Using
        Assert.Equal("Welder|Welds", Exec(dst, "select descr+'|'+jobdesc from requisition where code='R1'"))
        Assert.Equal(2, CInt(Exec(dst, "select openings from requisition")))
        Assert.Equal(#3/15/2024#, CDate(Exec(dst, "select opendate from requisition")))
        ' qorder 1 pointed at source question 1 and now points at destination question 3. qorder 2
        ' keeps 2, and the skipped rows leave no entries.
        Assert.Equal("1:3 2:2 ", QSeqs(dst))
    End Sub

    ''' <summary>
    ''' Lists each R1 question as qorder:qseq in qorder order, with a space after every pair, so an
    ''' exact comparison must include the trailing space.
    ''' </summary>
    Private Shared Function QSeqs(ByVal con As String) As String
        Dim s = ""
        Using c = Open(con), r = New SqlCommand("select qorder,qseq from reqquestions where code='R1' order by qorder", c).ExecuteReader()
            While r.Read()
                s &= r(0) & ":" & r(1) & " "
            End While
        End Using
        Return s
    End Function

    <Fact>
    Public Sub Refuses_a_code_already_in_the_destination()
        Dim src = NewDatabase(), dst = NewDatabase(), err = ""
        Exec(src, "insert requisition(code,descr) values('R1','New')")
        ' The lower-case r1 counts as the same code, so the copy is refused and the existing row
        ' keeps its description.
        Exec(dst, "insert requisition(code,descr) values('r1','Old')")
        Using cs = Open(src), cd = Open(dst)
            Assert.False(Requisition.RequisitionCopyDB("R1", cs, cd, err))
            Assert.Equal("Req R1 already exists In destination database.", err)
            ' a code the source lacks copies nothing and still succeeds
            Assert.True(Requisition.RequisitionCopyDB("R9", cs, cd, err))
            ' With the source connection closed, the copy reports failure as False with a message
            ' instead of throwing.
            cs.Close()
            Assert.False(Requisition.RequisitionCopyDB("R2", cs, cd, err))
            Assert.NotEqual("", err)
        End Using
        Assert.Equal("Old", Exec(dst, "select descr from requisition"))
        Assert.Equal(1, CInt(Exec(dst, "select count(*) from requisition")))
    End Sub
End Class
