Imports MyDBTools
Imports MyEMailTools
Imports DB.EMail.DAT.DataModule

Namespace DB.EMail.DAT.DAL

    ''' <summary>
    ''' 各信箱資料表共用的查詢與存檔。索引鍵值為 0 時不作為條件。
    ''' </summary>
    Friend Module DALTool

        Friend Function SelectDT(parTable As String, parKeyCols As String(), parKeyVals As Integer(), parOrderBy As String, parAddWhere As String, parSortType As String, parParams As DBBaseTool.ParameterCollection, parCn As SqlConnection, parTran As SqlTransaction) As DataTable
            Dim pc As New DBBaseTool.ParameterCollection
            ' Caller parameters are copied in first, so names used inside parAddWhere resolve in
            ' the same command as the generated key parameters.
            If parParams IsNot Nothing Then pc.AddRange(parParams)
            Dim strSql As String = "SELECT * FROM " & parTable & " WHERE 1=1 "
            For i As Integer = 0 To parKeyCols.Length - 1
                ' Zero means "any", so a stored key value of 0 can never be picked out by this
                ' method.
                If parKeyVals(i) <> 0 Then
                    strSql &= " And " & parKeyCols(i) & "=@key" & parKeyCols(i)
                    pc.Add(DBSQLTool.GetSqlParameter("@key" & parKeyCols(i), parKeyVals(i), SqlDbType.Int))
                End If
            Next
            ' parAddWhere goes in as raw SQL after the key tests and must start with And.
            ' parSortType is written after the whole ORDER BY list, so ASC or DESC applies only to
            ' the last column, as in "mailYear,mailNo DESC".
            strSql &= " " & parAddWhere & " ORDER BY " & If(String.IsNullOrEmpty(parOrderBy), String.Join(",", parKeyCols), parOrderBy) & " " & parSortType
            Return DBSQLTool.GetDBTable(strSql, pc, parCn, parTran)
        End Function

        Friend Function EmptyDT(parTable As String) As DataTable
            ' WHERE 1=0 returns no rows but the full column schema. The result is a table of the
            ' right shape that can be filled and passed to AutoUpdate.
            Return DBSQLTool.GetDBTable("SELECT * FROM " & parTable & " WHERE 1=0", Nothing)
        End Function

        ''' <summary>依索引鍵判斷：已存在的資料更新（NULL 的欄位保留原值），不存在的新增。</summary>
        Friend Sub AutoUpdate(parTable As String, parKeyCols As String(), parDT As DataTable, parCn As SqlConnection, parTran As SqlTransaction)
            ' Each row is handled on its own, with a fresh parameter set and statement, on the
            ' connection and transaction passed in.
            For Each dr As DataRow In parDT.Rows
                Dim pc As New DBBaseTool.ParameterCollection
                Dim lstWhere As New List(Of String), lstSet As New List(Of String), lstCols As New List(Of String)
                For Each col As DataColumn In parDT.Columns
                    ' Every column, key or not, gets a parameter named @ plus its column name. The
                    ' same set then serves the COUNT check, the UPDATE and the INSERT.
                    Dim p As New SqlParameter("@" & col.ColumnName, dr(col))
                    If TypeOf dr(col) Is Byte() Then p.SqlDbType = SqlDbType.VarBinary
                    pc.Add(p)
                    lstCols.Add(col.ColumnName)
                    ' Key columns go only into the WHERE list. A non-key column goes into SET only
                    ' when its value is not DBNull, so a null leaves the stored value untouched.
                    ' For mmsDraftsBox, a row with mailNo 7, a subject and a null content updates
                    ' only mailSubject where mailNo=7.
                    If Array.IndexOf(parKeyCols, col.ColumnName) >= 0 Then
                        lstWhere.Add(col.ColumnName & "=@" & col.ColumnName)
                    ElseIf Not IsDBNull(dr(col)) Then
                        lstSet.Add(col.ColumnName & "=@" & col.ColumnName)
                    End If
                Next
                Dim strWhere As String = String.Join(" And ", lstWhere)
                Dim strSql As String = "UPDATE " & parTable & " SET " & String.Join(",", lstSet) & " WHERE " & strWhere
                ' The existence check uses only the key condition. A count of 0 replaces the
                ' UPDATE with an INSERT that lists every column, nulls included, so on insert a
                ' null is written as NULL rather than skipped.
                If DBSQLTool.GetDBTable("SELECT COUNT(*) FROM " & parTable & " WHERE " & strWhere, pc, parCn, parTran).Rows(0)(0) = 0 Then
                    strSql = "INSERT INTO " & parTable & " (" & String.Join(",", lstCols) & ") VALUES (@" & String.Join(",@", lstCols) & ")"
                End If
                ' Runs whichever statement was chosen. The check and the write are separate round
                ' trips.
                DBSQLTool.GetDBExec(strSql, pc, parCn, parTran)
            Next
        End Sub
    End Module

    Public Class mmsOutBox
        Inherits DataModule.mmsOutBox
        ''' <summary>
        ''' The order matters: it is both the default ORDER BY and the order in which GetSelectDT's
        ''' arguments are matched to columns.
        ''' </summary>
        Private Shared ReadOnly KeyCols As String() = {"mailYear", "mailNo"}

        Public Shared Function GetSelectDT(parMailYear As Integer, parMailNo As Integer, Optional parOrderBy As String = Nothing, Optional parAddWhere As String = Nothing, Optional parSortType As String = Nothing, Optional parParams As DBBaseTool.ParameterCollection = Nothing, Optional parCmd As SqlCommand = Nothing, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing) As DataTable
            ' Passing 0 for either argument drops that key from the filter. A year with mailNo 0
            ' returns every outbox mail of that year.
            Return SelectDT("mmsOutBox", KeyCols, {parMailYear, parMailNo}, parOrderBy, parAddWhere, parSortType, parParams, parCn, parTran)
        End Function

        Public Shared Function GetEmptyDT() As DataTable
            Return EmptyDT("mmsOutBox")
        End Function

        Public Shared Sub AutoUpdateDataToDBSrv(parDT As DataTable, parUpdateMode As Integer, parCmd As SqlCommand, parCn As SqlConnection, parTran As SqlTransaction)
            AutoUpdate("mmsOutBox", KeyCols, parDT, parCn, parTran)
        End Sub

        Public Shared Function GetInsertSql() As String
            ' Produces "INSERT INTO mmsOutBox (mailYear,mailNo,...) VALUES
            ' (@mailYear,@mailNo,...)". Replace puts @ after every comma and the leading @ covers
            ' the first column, so the placeholders match the names from TableDBParameter.
            Return "INSERT INTO mmsOutBox (" & ColumnList & ") VALUES (@" & ColumnList.Replace(",", ",@") & ")"
        End Function
    End Class

    Public Class mmsOutBoxAttachment
        Inherits DataModule.mmsOutBoxAttachment
        ''' <summary>
        ''' The third key lets GetSelectDT narrow to a single attachment, or take all of a mail's
        ''' attachments when attNo is 0.
        ''' </summary>
        Private Shared ReadOnly KeyCols As String() = {"mailYear", "mailNo", "attNo"}

        Public Shared Function GetSelectDT(parMailYear As Integer, parMailNo As Integer, parAttNo As Integer, Optional parOrderBy As String = Nothing, Optional parAddWhere As String = Nothing, Optional parSortType As String = Nothing, Optional parParams As DBBaseTool.ParameterCollection = Nothing, Optional parCmd As SqlCommand = Nothing, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing) As DataTable
            Return SelectDT("mmsOutBoxAttachment", KeyCols, {parMailYear, parMailNo, parAttNo}, parOrderBy, parAddWhere, parSortType, parParams, parCn, parTran)
        End Function

        Public Shared Function GetEmptyDT() As DataTable
            Return EmptyDT("mmsOutBoxAttachment")
        End Function

        Public Shared Sub AutoUpdateDataToDBSrv(parDT As DataTable, parUpdateMode As Integer, parCmd As SqlCommand, parCn As SqlConnection, parTran As SqlTransaction)
            AutoUpdate("mmsOutBoxAttachment", KeyCols, parDT, parCn, parTran)
        End Sub

        Public Shared Function GetInsertSql() As String
            Return "INSERT INTO mmsOutBoxAttachment (" & ColumnList & ") VALUES (@" & ColumnList.Replace(",", ",@") & ")"
        End Function
    End Class

    Public Class mmsSentBox
        Public Shared Function GetSelectDT(parMailSentNo As Integer, Optional parOrderBy As String = Nothing, Optional parAddWhere As String = Nothing, Optional parSortType As String = Nothing, Optional parParams As DBBaseTool.ParameterCollection = Nothing, Optional parCmd As SqlCommand = Nothing, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing) As DataTable
            ' The sent table has a single key, so only that number filters. Passing 0 lists all
            ' sent mail.
            Return SelectDT("mmsSentBox", {"mailSentNo"}, {parMailSentNo}, parOrderBy, parAddWhere, parSortType, parParams, parCn, parTran)
        End Function
    End Class

    Public Class mmsSentBoxAttachment
        Public Shared Function GetSelectDT(parMailSentNo As Integer, parAttNo As Integer, Optional parOrderBy As String = Nothing, Optional parAddWhere As String = Nothing, Optional parSortType As String = Nothing, Optional parParams As DBBaseTool.ParameterCollection = Nothing, Optional parCmd As SqlCommand = Nothing, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing) As DataTable
            Return SelectDT("mmsSentBoxAttachment", {"mailSentNo", "attNo"}, {parMailSentNo, parAttNo}, parOrderBy, parAddWhere, parSortType, parParams, parCn, parTran)
        End Function
    End Class

    Public Class mmsTrashBox
        Public Shared Function GetSelectDT(parTrashNo As Integer, Optional parOrderBy As String = Nothing, Optional parAddWhere As String = Nothing, Optional parSortType As String = Nothing, Optional parParams As DBBaseTool.ParameterCollection = Nothing, Optional parCmd As SqlCommand = Nothing, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing) As DataTable
            Return SelectDT("mmsTrashBox", {"trashNo"}, {parTrashNo}, parOrderBy, parAddWhere, parSortType, parParams, parCn, parTran)
        End Function
    End Class

    Public Class mmsTrashBoxAttachment
        Public Shared Function GetSelectDT(parTrashNo As Integer, parAttNo As Integer, Optional parOrderBy As String = Nothing, Optional parAddWhere As String = Nothing, Optional parSortType As String = Nothing, Optional parParams As DBBaseTool.ParameterCollection = Nothing, Optional parCmd As SqlCommand = Nothing, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing) As DataTable
            Return SelectDT("mmsTrashBoxAttachment", {"trashNo", "attNo"}, {parTrashNo, parAttNo}, parOrderBy, parAddWhere, parSortType, parParams, parCn, parTran)
        End Function
    End Class

    Public Class mmsDraftsBox
        Public Shared Sub AutoUpdateDataToDBSrv(parDT As DataTable, parUpdateMode As Integer, parCmd As SqlCommand, parCn As SqlConnection, parTran As SqlTransaction)
            ' Drafts are keyed by mailNo alone, unlike the outbox, so AutoUpdate's existence check
            ' compares only that column.
            AutoUpdate("mmsDraftsBox", {"mailNo"}, parDT, parCn, parTran)
        End Sub
    End Class

    Public Class mmsDraftsBoxAttachment
        Public Shared Function GetSelectDT(parMailNo As Integer, parAttNo As Integer, Optional parOrderBy As String = Nothing, Optional parAddWhere As String = Nothing, Optional parSortType As String = Nothing, Optional parParams As DBBaseTool.ParameterCollection = Nothing, Optional parCmd As SqlCommand = Nothing, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing) As DataTable
            Return SelectDT("mmsDraftsBoxAttachment", {"mailNo", "attNo"}, {parMailNo, parAttNo}, parOrderBy, parAddWhere, parSortType, parParams, parCn, parTran)
        End Function

        Public Shared Sub AutoUpdateDataToDBSrv(parDT As DataTable, parUpdateMode As Integer, parCmd As SqlCommand, parCn As SqlConnection, parTran As SqlTransaction)
            AutoUpdate("mmsDraftsBoxAttachment", {"mailNo", "attNo"}, parDT, parCn, parTran)
        End Sub
    End Class

End Namespace

Namespace DB.EMail.DAT

    Public Class EMailFun
        ''' <summary>由信件資料列與其附件資料表組成郵件。</summary>
        Public Shared Function CreateMail(parRow As DataRow, parDTAttachment As DataTable) As Net.Mail.MailMessage
            Dim mh As New MailHelper
            With mh
                ' Each column is read through its TableColName constant and turned to text with
                ' ToString. DBNull therefore arrives as an empty string before MailFun converts
                ' it.
                .MailAddressReply = MailFun.GetEMailAddr(parRow(mmsOutBox.TableColName.mailAddrReply).ToString)
                .MailAddressFrom = MailFun.GetEMailAddr(parRow(mmsOutBox.TableColName.mailFrom).ToString)
                .MailAddressTo = MailFun.GetEMailAddrs(parRow(mmsOutBox.TableColName.mailTo).ToString)
                .MailAddressCC = MailFun.GetEMailAddrs(parRow(mmsOutBox.TableColName.mailCC).ToString)
                .MailAddressBCC = MailFun.GetEMailAddrs(parRow(mmsOutBox.TableColName.mailBCC).ToString)
                .MailSubject = parRow(mmsOutBox.TableColName.mailSubject).ToString
                .MailContent = parRow(mmsOutBox.TableColName.mailContent).ToString
                .MailContentFormat = MailFun.GetEMailContentFormat(parRow(mmsOutBox.TableColName.mailContentFormat).ToString)
                .MailContentEncoding = MailFun.GetEMailContentEncoding(parRow(mmsOutBox.TableColName.mailContentEncoding).ToString)
                .MailSubjectEncoding = MailFun.GetEMailContentEncoding(parRow(mmsOutBox.TableColName.mailSubjectEncoding).ToString)
                .MailReadNotification = MyTools.BooleanTool.StringToBoolean(parRow(mmsOutBox.TableColName.mailReadNotification).ToString)
                .MailDeliveryNotification = MyTools.BooleanTool.StringToBoolean(parRow(mmsOutBox.TableColName.mailDeliveryNotification).ToString)
                .MailPriority = MailFun.GetEMailPriority(parRow(mmsOutBox.TableColName.mailPriority).ToString)
                ' The whole attachment table is handed on. Which attachments a mail gets is
                ' decided by the query the caller ran.
                .MailAttachment = MailFun.GetEMailAttachments(parDTAttachment, False)
                Return .GetMailMessage
            End With
        End Function
    End Class

    Public Class mmsOutBoxFun

        ''' <summary>
        ''' 寄出寄件匣的信件（年度；序號為 0 時不限；可再限批號），每封寄出後移到寄件備份。
        ''' </summary>
        Public Shared Sub SendMail(parMailYear As Integer, parMailNo As Integer, Optional parMailGroupCode As String = Nothing, Optional parIsAsync As Boolean = False, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing)
            ' When parMailGroupCode is given, it becomes an extra filter passed through
            ' parAddWhere with its own parameter. Nothing or an empty string sends every matching
            ' mail regardless of group.
            Dim strWhere As String = ""
            Dim pc As New DBBaseTool.ParameterCollection
            If Not String.IsNullOrEmpty(parMailGroupCode) Then
                strWhere = " And mailGroupCode=@parMailGroupCode "
                pc.Add(DBSQLTool.GetSqlParameter("@parMailGroupCode", parMailGroupCode, SqlDbType.VarChar))
            End If
            ' With the optional arguments left out, ordering falls back to the keys, so mail goes
            ' out by year, then number. A parMailYear of 0 also drops the year filter.
            Dim dtOutBox As DataTable = DAL.mmsOutBox.GetSelectDT(parMailYear, parMailNo, , strWhere, , pc, , parCn, parTran)
            ' One SMTP client is obtained before the loop and reused for every message.
            Dim smtp As Net.Mail.SmtpClient = SmtpServer.GetHiNetSmtpSrv
            For Each dr As DataRow In dtOutBox.Rows
                ' attNo 0 fetches all attachments of this mail, read on the same connection and
                ' transaction as the outbox query.
                Dim dtAtt As DataTable = DAL.mmsOutBoxAttachment.GetSelectDT(dr("mailYear"), dr("mailNo"), 0, , , , , , parCn, parTran)
                ' Using disposes the message, and the attachments it holds, once sending returns.
                Using msg As Net.Mail.MailMessage = EMailFun.CreateMail(dr, dtAtt)
                    MailTool.SendMail(msg, smtp)
                End Using
                ' The move happens only after SendMail returns. A failed send stops the loop with
                ' that mail still in the outbox and earlier mails already moved. Deleting outbox
                ' rows does not disturb the loop, which walks the DataTable already in memory.
                UpdateSentDateData(dr("mailYear"), dr("mailNo"), parCn, parTran)
            Next
        End Sub

        ''' <summary>寄出的信件連同附件移到寄件備份，寄件時間記為現在。</summary>
        Public Shared Sub UpdateSentDateData(parMailYear As Integer, parMailNo As Integer, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing)
            ' The sent copy gets mailSentDTime set to the current time. Every other column is
            ' copied unchanged.
            MoveData("mmsSentBox", "mailSentNo", "mailSentDTime", parMailYear, parMailNo, parCn, parTran)
        End Sub

        ''' <summary>信件連同附件移到垃圾桶，刪除時間（異動時間）記為現在。</summary>
        Public Shared Sub MoveDataToTrashBox(parMailYear As Integer, parMailNo As Integer, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing)
            ' Here mailModifyDTime takes the current time instead, and the new rows in the trash
            ' tables are numbered by trashNo.
            MoveData("mmsTrashBox", "trashNo", "mailModifyDTime", parMailYear, parMailNo, parCn, parTran)
        End Sub

        Private Shared Sub MoveData(parTable As String, parNoCol As String, parDTimeCol As String, parMailYear As Integer, parMailNo As Integer, parCn As SqlConnection, parTran As SqlTransaction)
            ' Removing the two leading key names leaves "attNo,attFileName,...,attDesc", the
            ' attachment columns that are copied unchanged.
            Dim strAttCols As String = mmsOutBoxAttachment.ColumnList.Replace("mailYear,mailNo,", "")
            Dim strWhere As String = " WHERE mailYear=@parMailYear And mailNo=@parMailNo "
            ' Four statements run as one batch: copy the mail, copy its attachments, delete the
            ' attachments, delete the mail. The copies come first because they read the outbox
            ' rows. Replace swaps the chosen time column for @parDTime, so for the sent table the
            ' list reads "...,mailSentUser,@parDTime,mailCreateUser,...". parNoCol is not in the
            ' copied list, so the target table supplies it. The attachment rows take the largest
            ' such number among target rows with the same mailYear and mailNo.
            Dim strSql As String =
                " INSERT INTO " & parTable & " (" & mmsOutBox.ColumnList & ") SELECT " & mmsOutBox.ColumnList.Replace(parDTimeCol, "@parDTime") & " FROM mmsOutBox " & strWhere & ";" & vbCrLf &
                " INSERT INTO " & parTable & "Attachment (" & parNoCol & "," & strAttCols & ") SELECT (SELECT MAX(" & parNoCol & ") FROM " & parTable & strWhere & ")," & strAttCols & " FROM mmsOutBoxAttachment " & strWhere & ";" & vbCrLf &
                " DELETE FROM mmsOutBoxAttachment " & strWhere & ";" & vbCrLf &
                " DELETE FROM mmsOutBox " & strWhere
            Dim pc As New DBBaseTool.ParameterCollection
            pc.Add(DBSQLTool.GetSqlParameter("@parMailYear", parMailYear, SqlDbType.SmallInt))
            pc.Add(DBSQLTool.GetSqlParameter("@parMailNo", parMailNo, SqlDbType.Int))
            ' The time is written as text in yyyy/MM/dd HH:mm:ss form, matching the VarChar type
            ' used for time columns.
            pc.Add(DBSQLTool.GetSqlParameter("@parDTime", Format(Now, "yyyy/MM/dd HH:mm:ss"), SqlDbType.VarChar))
            Dim cmd As SqlCommand = Nothing
            ' CheckConnection receives cmd, parTran and parCn. Only when it returns True does this
            ' method commit, roll back on error and close. Otherwise the caller's transaction is
            ' left for the caller to finish.
            Dim IsNewTrans As Boolean = DBSQLTool.CheckConnection(cmd, parTran, parCn)
            Try
                DBSQLTool.GetDBExec(strSql, pc, parCn, parTran)
                If IsNewTrans Then parTran.Commit()
            Catch ex As Exception
                If IsNewTrans Then parTran.Rollback()
                ' Throw with no argument rethrows the original exception, stack trace intact,
                ' after the rollback.
                Throw
            Finally
                If IsNewTrans Then DBSQLTool.CloseCn(parCn, cmd, parTran)
            End Try
        End Sub
    End Class

    Public Class mmsSentBoxFun
        ''' <summary>寄件備份中的信件連同附件再寄一次。</summary>
        Public Shared Sub ReSentMail(parMailSentNo As Integer)
            ' The resend reads the sent copy only. The sent row is neither changed nor duplicated,
            ' so no new send time is recorded.
            Dim dtSent As DataTable = DAL.mmsSentBox.GetSelectDT(parMailSentNo)
            If dtSent.Rows.Count = 0 Then Throw New Exception("找不到寄件備份 " & parMailSentNo & "。")
            ' Attachment number 0 takes every attachment stored under this sent number.
            Using msg As Net.Mail.MailMessage = EMailFun.CreateMail(dtSent.Rows(0), DAL.mmsSentBoxAttachment.GetSelectDT(parMailSentNo, 0))
                MailTool.SendMail(msg, SmtpServer.GetHiNetSmtpSrv)
            End Using
        End Sub
    End Class

End Namespace

Namespace UI.EMail.DAT

    ''' <summary>寄件匣：欄位定義與資料存取。</summary>
    Public Class mmsOutBox
        Inherits DB.EMail.DAT.DAL.mmsOutBox
    End Class

    ''' <summary>
    ''' Gives pages this namespace path to the attachment columns, parameter factories and data
    ''' access, without adding members.
    ''' </summary>
    Public Class mmsOutBoxAttachment
        Inherits DB.EMail.DAT.DAL.mmsOutBoxAttachment
    End Class

End Namespace
