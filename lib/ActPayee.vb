Imports MyDBTools

Namespace DB.ActPayee.DAT

    ''' <summary>應付批次的領款人資料，供產生電子郵件。</summary>
    Public Class actPayeeSqlFun

        ''' <summary>批次的每一筆明細，連同領款人的部門、姓名與電子郵件。</summary>
        Private Const DetailSql As String =
            " SELECT a.aceYear AS [年度], a.aceNo AS [系統號], d.acdNo AS [明細號], a.aceWordNum AS [批號], a.aceMonth AS [月份]" &
            "      , e.deptName AS [部門名稱], d.empCode AS [員工代碼], e.empName AS [員工姓名], e.empEMail AS [電子郵件]" &
            "      , k.pekName AS [費用種類名稱], d.acdAmount AS [金額], d.acdMemo AS [說明]" &
            "   FROM actPayeeDetail d" &
            "   JOIN actPayee a ON a.aceYear=d.aceYear And a.aceNo=d.aceNo" &
            "   JOIN actPayeeEmp e ON e.empCode=d.empCode" &
            "   LEFT JOIN CodActPayeeKind k ON k.pekCode=a.pekCode" &
            "  WHERE a.aceYear=@parAceYear And a.aceNo=@parAceNo "

        Private Shared Function GetParams(parAceYear As Integer, parAceNo As Integer) As DBBaseTool.ParameterCollection
            Dim pc As New DBBaseTool.ParameterCollection
            pc.Add(DBSQLTool.GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
            pc.Add(DBSQLTool.GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))
            Return pc
        End Function

        ''' <summary>每位員工一列（明細號取最小的一筆）。</summary>
        Public Shared Function GetActPayeeForEMailGroupDT(parAceYear As Integer, parAceNo As Integer, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing) As DataTable
            ' The detail query is wrapped as a derived table and grouped on every column except
            ' detail number, amount and memo, so amounts and memos drop out. Department, name and
            ' e-mail come from the employee row and the kind from the batch header, so with one
            ' actPayeeEmp row per code each employee gives one row carrying their smallest detail
            ' number. Details whose employee code has no actPayeeEmp row never appear because of
            ' the inner join. A missing kind code gives a null kind name.
            Dim strSql As String =
                " SELECT [年度], [系統號], MIN([明細號]) AS [明細號], [批號], [月份], [部門名稱], [員工代碼], [員工姓名], [電子郵件], [費用種類名稱]" &
                "   FROM (" & DetailSql & ") t" &
                "  GROUP BY [年度], [系統號], [批號], [月份], [部門名稱], [員工代碼], [員工姓名], [電子郵件], [費用種類名稱]" &
                "  ORDER BY [員工代碼]"
            Return DBSQLTool.GetDBTable(strSql, GetParams(parAceYear, parAceNo), parCn, parTran)
        End Function

        ''' <summary>每筆明細一列；parByEmployee 為 True 時依員工排序，否則依明細號。</summary>
        Public Shared Function GetActPayeeForEMailDT(parAceYear As Integer, parAceNo As Integer, parByEmployee As Boolean, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing) As DataTable
            ' The sort is appended straight to DetailSql with no wrapper, so it can refer to the
            ' underlying d columns. With parByEmployee, each employee's details stay together in
            ' detail-number order.
            Dim strSql As String = DetailSql & If(parByEmployee, " ORDER BY d.empCode, d.acdNo", " ORDER BY d.acdNo")
            Return DBSQLTool.GetDBTable(strSql, GetParams(parAceYear, parAceNo), parCn, parTran)
        End Function
    End Class

End Namespace

Namespace DB.ActPayee.DAT.DAL

    Public Class CodActPayeeKind
        ''' <summary>費用種類的代碼與名稱，供下拉選單。</summary>
        Public Shared Function GetSelectDataForDDL(Optional parValueField As String = "pekCode", Optional parTextField As String = "pekName", Optional parAddWhere As String = "") As DataTable
            ' The value column is also the sort column. Any parAddWhere text lands right after
            ' WHERE 1=1, so a filter has to begin with And.
            Return DBSQLTool.GetDBTable("SELECT " & parValueField & ", " & parTextField & " FROM CodActPayeeKind WHERE 1=1 " & parAddWhere & " ORDER BY " & parValueField, Nothing)
        End Function
    End Class

End Namespace

Namespace DB.CDCEMail.DAT

    ''' <summary>領款人資料寫成附件檔的文字（以 Tab 分隔，第一列為欄名）。</summary>
    Public Class AttachTrlCreate

        Public Shared Function GetMailAttachmentFile(parRow As DataRow) As String
            ' Clone copies only the schema, then ImportRow adds a copy of the one row. The table
            ' overload therefore writes the header line followed by exactly this row, and the
            ' source table is left unchanged.
            Dim dt As DataTable = parRow.Table.Clone
            dt.ImportRow(parRow)
            Return GetMailAttachmentFile(dt)
        End Function

        ''' <summary>parTitleRow 有值時，先寫一列「姓名 月份 費用種類」的標題。</summary>
        Public Shared Function GetMailAttachmentFile(parDT As DataTable, Optional parTitleRow As DataRow = Nothing) As String
            Dim sb As New Text.StringBuilder
            ' For a title row whose month is 3, the first line reads the employee name, a space,
            ' then "3月份 ", then the expense kind name.
            If parTitleRow IsNot Nothing Then sb.AppendLine(parTitleRow("員工姓名") & " " & parTitleRow("月份") & "月份 " & parTitleRow("費用種類名稱"))
            Dim lstCells As New List(Of String)
            For Each col As DataColumn In parDT.Columns
                lstCells.Add(col.ColumnName)
            Next
            ' Column names form the header line in table column order, tab separated, so each data
            ' line below lines up with it.
            sb.AppendLine(String.Join(vbTab, lstCells))
            For Each dr As DataRow In parDT.Rows
                lstCells.Clear()
                For Each objValue As Object In dr.ItemArray
                    ' Appending "" turns DBNull into an empty cell and every other value into its
                    ' default text form.
                    lstCells.Add(objValue & "")
                Next
                sb.AppendLine(String.Join(vbTab, lstCells))
            Next
            ' Every line, the last one included, ends with the newline that AppendLine adds.
            Return sb.ToString
        End Function
    End Class

End Namespace

Namespace BL.SysData.Biz

    Public Class sysBaseUser
        ''' <summary>使用者的電子郵件；parWithName 為 True 時為「姓名&lt;地址&gt;」。</summary>
        Public Shared Function GetUserEMail(parUserSysNo As Integer, parWithName As Boolean) As String
            Dim pc As New DBBaseTool.ParameterCollection
            pc.Add(DBSQLTool.GetSqlParameter("@parUserSysNo", parUserSysNo, SqlDbType.Int))
            Dim dt As DataTable = DBSQLTool.GetDBTable("SELECT userName, userEMail FROM sysBaseUser WHERE userSysNo=@parUserSysNo", pc)
            ' An unknown user number gives an empty string instead of an exception.
            If dt.Rows.Count = 0 Then Return ""
            ' The named form has no space before the bracket: name A with address a@b gives
            ' "A<a@b>". A null address becomes "" through the concatenation in either form.
            Return If(parWithName, dt.Rows(0)("userName") & "<" & dt.Rows(0)("userEMail") & ">", dt.Rows(0)("userEMail") & "")
        End Function
    End Class

End Namespace
