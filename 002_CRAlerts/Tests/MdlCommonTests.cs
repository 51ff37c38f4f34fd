using System;
using System.Data;
using System.Data.SqlClient;
using Xunit;
using static CRAlerts.mdlCommon;

public class MdlCommonTests
{
    static readonly string Server = "Server=127.0.0.1," + (Environment.GetEnvironmentVariable("CR_SQL_PORT") ?? "1433") + ";User ID=sa;Password=x;Database=";

    // An open connection to a new database on the SQL Server stand-in (made from database/schema.sql).
    static SqlConnection NewDb()
    {
        var name = "a" + Guid.NewGuid().ToString("N").Substring(0, 12);
        using (var m = new SqlConnection(Server + "master")) { m.Open(); Exec(m, "create database " + name); }
        var con = new SqlConnection(Server + name);
        con.Open();
        return con;
    }

    static void Exec(SqlConnection con, string sql, params object[] v)
    {
        var cmd = new SqlCommand(sql, con);
        for (int i = 0; i < v.Length; i++) cmd.Parameters.AddWithValue("@p" + i, v[i]);
        cmd.ExecuteNonQuery();
    }

    [Fact]
    public void FN_OnReaderAndRow_BlanksNullsAndPlaceholderDates_RemovesCrLfAndTabs_FN2KeepsCrLf()
    {
        var con = NewDb();
        Exec(con, "insert apphistory(changedate,histdate,changedby,changetime,reqcode,histsource,statuscode,prettyhistory) values(@p0,@p1,@p2,@p3,@p4,@p5,null,@p6)",
            new DateTime(1900, 1, 1), new DateTime(1899, 12, 30), " a\r\nb\tc ", "1/1/1900 12:00:00 AM", "12/30/1899", "01/01/1900", "x\r\n\ty");
        const string select = "select * from apphistory";
        var table = new DataTable();
        new SqlDataAdapter(select, con).Fill(table);
        using (var rdr = new SqlCommand(select, con).ExecuteReader())
        {
            rdr.Read();
            foreach (var fn in new Func<string, string>[] { f => FN(rdr, f), f => FN(table.Rows[0], f) })
            {
                Assert.Equal("", fn("changedate"));
                Assert.Equal("", fn("histdate")); // VB shows 12/30/1899 as "12:00:00 AM"
                Assert.Equal("abc", fn("changedby"));
                Assert.Equal("1/1/1900 12:00:00 AM", fn("changetime"));
                Assert.Equal("", fn("reqcode"));
                Assert.Equal("", fn("histsource"));
                Assert.Equal("", fn("statuscode"));
                Assert.Equal("xy", fn("prettyhistory"));
            }
            Assert.Equal("x\r\ny", FN2(rdr, "prettyhistory"));
            Assert.Equal("a\r\nbc", FN2(rdr, "changedby"));
            Assert.Equal("", FN2(rdr, "changedate"));
            Assert.Equal("", FN2(rdr, "histdate"));
            Assert.Equal("", FN2(rdr, "reqcode"));
            Assert.Equal("", FN2(rdr, "histsource"));
            Assert.Equal("", FN2(rdr, "statuscode"));
        }
    }

    [Fact]
    public void FixPhone_FormatsTenAndSevenDigits_LeavesOthers()
    {
        Assert.Equal("(555) 123-4567", FixPhone("5551234567"));
        Assert.Equal("123-4567", FixPhone("1234567"));
        Assert.Equal("555.123.4567", FixPhone("555.123.4567"));
        Assert.Equal("", FixPhone("   "));
    }

    [Fact]
    public void FBN_StripsCommasAndDollars_BlankOrNonNumericGiveZero()
    {
        Assert.Equal("1234.50", FBN(" $1,234.50 "));
        Assert.Equal("0", FBN(" "));
        Assert.Equal("0", FBN("12abc"));
    }

    [Fact]
    public void FindTemplateSubjectAndText_ReadTheRowBySeq()
    {
        var con = NewDb();
        Exec(con, "insert correspondenceadmin(csubject,ctext) values(@p0,@p1)", " Interview\t invite ", "Dear @name,\r\n\tSee you.");
        Assert.Equal("Interview invite", FindTemplateSubject("1", ref con));
        Assert.Equal("Dear @name,\r\nSee you.", FindTemplateText("1", ref con));
    }

    [Fact]
    public void FindTemplate_BlankOrMissingGiveEmpty_NonNumericSeqLooksUpSeq0()
    {
        var con = NewDb();
        Exec(con, "insert correspondenceadmin(csubject,ctext) values(@p0,@p1)", " \t ", "  \t ");
        Exec(con, "insert correspondenceadmin(seq,csubject,ctext) values(0,@p0,@p1)", "Zero", "Zero text");
        Assert.Equal("", FindTemplateSubject("1", ref con));
        Assert.Equal("", FindTemplateText("1", ref con));
        Assert.Equal("", FindTemplateSubject("7", ref con));
        Assert.Equal("Zero", FindTemplateSubject("next", ref con));
        Assert.Equal("Zero text", FindTemplateText("", ref con));
    }
}
