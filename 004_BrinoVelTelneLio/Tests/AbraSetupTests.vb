Imports System.Data.SqlClient

Public Class AbraSetupTests
    ''' <summary>
    ''' The 40 setupabra columns in the order SetupAbraInsert and SetupAbraUpdate take their
    ''' arguments. Index i of Columns, of Values and of Row therefore describes the same field;
    ''' sqlpassword is at index 7.
    ''' </summary>
    Private Shared ReadOnly Columns() As String = ("abradsn,enabled,payroll,abraversion,sqlserver,sqldbase,sqluserid,sqlpassword,p_misc1,p_misc2,p_misc3,p_misc4," &
        "p_jmisc1,p_jmisc2,p_jmisc3,p_jmisc4,advancedsql,capall,incbenefits,inctaxes,incdeductions,webapiurl,webapiauth,adjustsenioritydate,showeeoinfo," &
        "requiremaritalstatus,requirebirthdate,usei9default,usepayfreqdefault,supervisors,orglevel1,orglevel2,orglevel3,orglevel4,orglevel5," &
        "orglevel1req,orglevel2req,orglevel3req,orglevel4req,orglevel5req").Split(","c)

    ' The argument values in order: prefix & argument position.
    Private Shared Function Values(ByVal prefix As String) As String()
        ' Every argument gets a distinct value such as "a7", so a value stored in the wrong column
        ' shows up as a mismatch at a known index.
        Return Enumerable.Range(0, 40).Select(Function(i) prefix & i).ToArray()
    End Function

    Private Shared Function Row(ByVal con As String) As String()
        ' Runs one scalar query per column in Columns order, giving an array that compares
        ' directly with the output of Values.
        Return Columns.Select(Function(c) CStr(Exec(con, "select " & c & " from setupabra"))).ToArray()
    End Function

    <Fact>
    Public Sub Insert_update_and_read_back_the_settings_row()
        ' Two value sets, "a" for the insert and "b" for the updates, show which call last wrote
        ' each column.
        Dim cs = NewDatabase(), err = "", v = Values("a"), u = Values("b")
        Using c = Open(cs)
            setupabra.SetupAbraInsert(v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8), v(9), v(10), v(11), v(12), v(13), v(14), v(15), v(16), v(17), v(18), v(19),
                v(20), v(21), v(22), v(23), v(24), v(25), v(26), v(27), v(28), v(29), v(30), v(31), v(32), v(33), v(34), v(35), v(36), v(37), v(38), v(39), c, err)
            Assert.Equal("", err)
            Assert.Equal(v, Row(cs))
            ' without pUpdatePassword the stored sqlpassword stays
            setupabra.SetupAbraUpdate(u(0), u(1), u(2), u(3), u(4), u(5), u(6), u(7), u(8), u(9), u(10), u(11), u(12), u(13), u(14), u(15), u(16), u(17), u(18), u(19),
                u(20), u(21), u(22), u(23), u(24), u(25), u(26), u(27), u(28), u(29), u(30), u(31), u(32), u(33), u(34), u(35), u(36), u(37), u(38), u(39), False, c, err)
            ' Expected row: u.Take(7) gives "b0" to "b6", then "a7" from the insert, then
            ' u.Skip(8) gives "b8" to "b39". So an update with False writes every column except
            ' sqlpassword.
            Assert.Equal(u.Take(7).Concat({"a7"}).Concat(u.Skip(8)), Row(cs))
            setupabra.SetupAbraUpdate(u(0), u(1), u(2), u(3), u(4), u(5), u(6), u(7), u(8), u(9), u(10), u(11), u(12), u(13), u(14), u(15), u(16), u(17), u(18), u(19),
                u(20), u(21), u(22), u(23), u(24), u(25), u(26), u(27), u(28), u(29), u(30), u(31), u(32), u(33), u(34), u(35), u(36), u(37), u(38), u(39), True, c, err)
            Assert.Equal("", err)
            Assert.Equal(u, Row(cs))
            ' incearnings is not one of the 40 written columns, so it is set directly to give the
            ' read-back a known value.
            Exec(cs, "update setupabra set incearnings='E'")
            ' o(30) has 31 elements, one for each output argument of SetupAbraGetFields.
            Dim o(30) As String
            setupabra.SetupAbraGetFields(c, o(0), o(1), o(2), o(3), o(4), o(5), o(6), o(7), o(8), o(9), o(10), o(11), o(12), o(13), o(14), o(15), o(16), o(17), o(18),
                o(19), o(20), o(21), o(22), o(23), o(24), o(25), o(26), o(27), o(28), o(29), o(30))
            ' Traced by value, the outputs in order are: payroll (b2) and abraversion (b3);
            ' incbenefits, inctaxes and incdeductions (b18-b20); incearnings; the eight misc
            ' columns (b8-b15); four flags (b23-b26); supervisors (b29); the ten orglevel columns
            ' (b30-b39); and last usei9default and usepayfreqdefault (b27, b28).
            Assert.Equal({"b2", "b3", "b18", "b19", "b20", "E", "b8", "b9", "b10", "b11", "b12", "b13", "b14", "b15", "b23", "b24", "b25", "b26", "b29",
                          "b30", "b31", "b32", "b33", "b34", "b35", "b36", "b37", "b38", "b39", "b27", "b28"}, o)
        End Using
    End Sub

    <Fact>
    Public Sub Insert_with_a_Nothing_argument_reports_the_error()
        Dim cs = NewDatabase(), err = "", v = Values("a")
        Using c = Open(cs)
            ' Nothing is passed in the sqlpassword position, index 7.
            setupabra.SetupAbraInsert(v(0), v(1), v(2), v(3), v(4), v(5), v(6), Nothing, v(8), v(9), v(10), v(11), v(12), v(13), v(14), v(15), v(16), v(17), v(18), v(19),
                v(20), v(21), v(22), v(23), v(24), v(25), v(26), v(27), v(28), v(29), v(30), v(31), v(32), v(33), v(34), v(35), v(36), v(37), v(38), v(39), c, err)
            Dim o(30) As String
            ' The preset value shows that GetFields leaves its outputs as they were when setupabra
            ' has no row.
            o(0) = "kept"
            setupabra.SetupAbraGetFields(c, o(0), o(1), o(2), o(3), o(4), o(5), o(6), o(7), o(8), o(9), o(10), o(11), o(12), o(13), o(14), o(15), o(16), o(17), o(18),
                o(19), o(20), o(21), o(22), o(23), o(24), o(25), o(26), o(27), o(28), o(29), o(30))
            Assert.Equal("kept", o(0)) ' no row: the arguments keep their values
        End Using
        ' The failed insert names the offending parameter in err and writes no row.
        Assert.Contains("@sqlpassword", err)
        Assert.Equal(0, CInt(Exec(cs, "select count(*) from setupabra")))
    End Sub
End Class
