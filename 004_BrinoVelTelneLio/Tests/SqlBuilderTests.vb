' The SQL builders of CRSQLFunctions.
Public Class SqlBuilderTests
    <Fact>
    Public Sub Rows_are_inserted_updated_read_and_deleted()
        Dim cs = NewDatabase()
        Dim err = "x", seq = 0, key = "R3"
        Using c = Open(cs)
            ' The GetSeq variant returns the new row's identity through seq; the table starts
            ' empty, so seq is 1.
            Assert.True(CRSQLFunctions.InsertToTableGetSeq(c, "reqexport", {"code", "jobboard"}, {"R1", "DICE"}, seq, err))
            Assert.Equal(1, seq)
            Assert.True(CRSQLFunctions.InsertToTable(c, "reqexport", {"code", "jobboard"}, {"R1", "MONSTER"}, err))
            ' The value is matched regardless of case.
            Assert.True(CRSQLFunctions.RowExists("reqexport", "jobboard", "monster", c))
            Assert.False(CRSQLFunctions.RowExists("reqexport", "jobboard", "CB", c))
            ' The filter column and value are optional; without them the first row's value comes
            ' back.
            Assert.Equal("MONSTER", CRSQLFunctions.SelectFieldFromTableUsingFilter("jobboard", "reqexport", c, "seq", "2"))
            Assert.Equal("DICE", CRSQLFunctions.SelectFieldFromTableUsingFilter("jobboard", "reqexport", c))
        End Using
        ' The connection-string overload adds a third row, which gets seq 3.
        Assert.True(CRSQLFunctions.InsertToTable(cs, "reqexport", {"code", "jobboard"}, {"R2", "DICE"}, err))
        Assert.Equal(3, CRSQLFunctions.CountRowsInTable(cs, "reqexport", err))
        ' Only rows matching both where pairs are updated, so only seq 2 changes to CB.
        Assert.True(CRSQLFunctions.UpdateTable(cs, "reqexport", {"jobboard"}, {"CB"}, err, {"code", "seq"}, {"R1", "2"}))
        Assert.Equal("CB", Exec(cs, "select jobboard from reqexport where seq=2"))
        ' "dice" removes both DICE rows, seq 1 and 3. The repeat finds none and returns False
        ' while leaving err empty.
        Assert.True(CRSQLFunctions.DeleteFromTable(cs, "reqexport", {"jobboard"}, {"dice"}, err))
        Assert.False(CRSQLFunctions.DeleteFromTable(cs, "reqexport", {"jobboard"}, {"DICE"}, err))
        Assert.Equal("", err)
        ' No row has code R3, so InsertUpdateTable inserts one and returns its identity, 4,
        ' through seq.
        Assert.True(CRSQLFunctions.InsertUpdateTable(cs, "reqexport", {"code", "jobboard"}, {"R3", "HJ"}, "code", key, seq, err))
        Assert.Equal(4, seq)
        ' Code R3 is now present and seq 4 is the where pair, so the same call updates instead of
        ' inserting. seq 2 is untouched, which leaves two rows.
        Assert.True(CRSQLFunctions.InsertUpdateTable(cs, "reqexport", {"jobboard"}, {"LI"}, "code", key, seq, err, {"seq"}, {"4"}))
        Assert.Equal("LI", Exec(cs, "select jobboard from reqexport where seq=4"))
        Assert.Equal("CB", Exec(cs, "select jobboard from reqexport where seq=2"))
        Assert.Equal(2, CRSQLFunctions.CountRowsInTable(cs, "reqexport", err))
    End Sub

    <Fact>
    Public Sub Count_mismatches_and_failed_sql_give_false_and_a_message()
        Dim cs = NewDatabase()
        Dim err = "", seq = 0, key = "R1"
        ' Count checks run before any SQL and put a fixed message in err, which is compared word
        ' for word.
        Assert.False(CRSQLFunctions.UpdateTable(cs, "reqexport", {"code"}, {"R1"}, err, {"code", "seq"}, {"R1"}))
        Assert.Equal("UpdateTable error: Number of where fields must match number of whre values.", err)
        ' Nothing for the where arrays means there are no where pairs, so only the field count is
        ' checked.
        Assert.False(CRSQLFunctions.UpdateTable(cs, "reqexport", {"code", "jobboard"}, {"R1"}, err, Nothing, Nothing))
        Assert.Equal("UpdateTable error: Number of fields must match number of values.", err)
        Assert.False(CRSQLFunctions.InsertToTable(cs, "reqexport", {"code"}, {"R1", "x"}, err))
        Assert.Equal("InsertTable error: Number of fields must match number of values.", err)
        Assert.False(CRSQLFunctions.DeleteFromTable(cs, "reqexport", {}, {"x"}, err))
        Assert.Equal("Delete Table error: Number of fields must match number of values.", err)
        ' Mismatched counts on a key with no row reach the insert path and get its message.
        Assert.False(CRSQLFunctions.InsertUpdateTable(cs, "reqexport", {"code"}, {}, "code", key, seq, err))
        Assert.StartsWith("InsertTable error", err)
        ' A bad column name appears in the SQL Server message returned in err.
        Assert.False(CRSQLFunctions.InsertUpdateTable(cs, "reqexport", {"nosuch"}, {"x"}, "code", key, seq, err))
        Assert.Contains("nosuch", err)
        ' a key column that isn't there is an error, not a missing row to insert
        Assert.ThrowsAny(Of Exception)(Function() CRSQLFunctions.InsertUpdateTable(cs, "reqexport", {"code"}, {"R9"}, "nokey", key, seq, err))
        ' None of the failed calls left a row behind.
        Assert.Equal(0, CInt(Exec(cs, "select count(*) from reqexport")))
        Assert.False(CRSQLFunctions.InsertToTable(cs, "reqexport", {"nosuch"}, {"x"}, err))
        Assert.Contains("nosuch", err)
        ' Empty arrays have matching counts but still fail with a message.
        Assert.False(CRSQLFunctions.DeleteFromTable(cs, "reqexport", {}, {}, err))
        Assert.NotEqual("", err)
        ' A failed count returns -1 and names the missing table in err.
        Assert.Equal(-1, CRSQLFunctions.CountRowsInTable(cs, "nosuchtable", err))
        Assert.Contains("nosuchtable", err)
        Assert.Equal(0, CInt(Exec(cs, "select count(*) from reqexport")))
    End Sub
End Class
