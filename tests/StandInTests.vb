Imports System.Data.SqlClient
Imports MyDBTools

''' <summary>The SQL Server stand-in as the libraries reach it through System.Data.SqlClient.</summary>
Public Class StandInTests

    <Fact>
    Public Sub DalReadsRowsAsSpelledAndRollsBack()
        ' The filter text is appended to the query with @parExt bound as VarChar, then the test
        ' checks that columns arrive as Short and Byte() and that every row matches the filter.
        Dim dt As DataTable = DB.EMail.DAT.DAL.mmsOutBoxAttachment.GetSelectDT(115, 0, 0, "attNo", " And attExtension=@parExt", "DESC", New DBBaseTool.ParameterCollection From {DBSQLTool.GetSqlParameter("@parExt", "xls", SqlDbType.VarChar)})
        Assert.Equal(GetType(Short), dt.Columns("mailYear").DataType)
        Assert.Equal(GetType(Byte()), dt.Columns("attContent").DataType)
        Assert.All(dt.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("xls", r("attExtension")))

        ' CheckConnection fills these three variables; the later Rollback depends on it having set
        ' tran.
        Dim cmd As SqlCommand = Nothing, tran As SqlTransaction = Nothing, cn As SqlConnection = Nothing
        Assert.True(DBSQLTool.CheckConnection(cmd, tran, cn))
        ' next1 is the next mailNo for year 115 as seen inside the transaction, so after inserting
        ' it the same call must return next1 + 1.
        Dim next1 As Integer = ToolsFun.MsDbFun.GetDbTableYearInc("mmsOutBox", "mailYear", 115, "mailNo", 1, False, cn, tran)
        Dim pc As New DBBaseTool.ParameterCollection From {DBSQLTool.GetSqlParameter("@y", 115, SqlDbType.SmallInt), DBSQLTool.GetSqlParameter("@n", next1, SqlDbType.Int)}
        Assert.Equal(1, DBSQLTool.GetDBExec("INSERT INTO mmsOutBox (mailYear, mailNo) VALUES (@y, @n)", pc, cn, tran))
        Assert.Equal(next1 + 1, ToolsFun.MsDbFun.GetDbTableYearInc("mmsOutBox", "mailYear", 115, "mailNo", 1, False, cn, tran))
        ' Rolling back undoes the insert, so the final call, made outside any transaction, returns
        ' next1 again.
        tran.Rollback()
        DBSQLTool.CloseCn(cn, cmd, tran)
        Assert.Equal(next1, ToolsFun.MsDbFun.GetDbTableYearInc("mmsOutBox", "mailYear", 115, "mailNo", 1))
    End Sub

    <Fact>
    Public Sub ErrorsCarryTheDatabaseMessageAndChineseArrivesIntact()
        Using cn As SqlConnection = DBSQLTool.NewCn()
            cn.Open()
            ' The database's own message must reach Errors(0), with the table name in lower case.
            Dim ex As SqlException = Assert.Throws(Of SqlException)(Sub() DBSQLTool.GetDBExec("SELECT * FROM mmsNoSuchBox", Nothing, cn))
            Assert.Contains("mmsnosuchbox"" does not exist", ex.Errors(0).Message)

            ' Chinese text is sent as both VarChar and NVarChar and must come back unchanged, even
            ' under a Chinese column alias.
            Dim pc As New DBBaseTool.ParameterCollection From {DBSQLTool.GetSqlParameter("@a", "陳大文<chen@example.com>", SqlDbType.VarChar), DBSQLTool.GetSqlParameter("@b", "中文郵件", SqlDbType.NVarChar)}
            Dim row As DataRow = DBSQLTool.GetDBTable("SELECT @a AS [收件人], @b AS mailSubject", pc, cn).Rows(0)
            Assert.Equal("陳大文<chen@example.com>", row("收件人"))
            Assert.Equal("中文郵件", row("mailSubject"))
        End Using
    End Sub

End Class
