' Regenerates the outgoing mail records for one payment batch, storing each mail in mmsOutBox with
' a single attachment row in mmsOutBoxAttachment so that a later send step can deliver them.
' Page_Load reads the batch year, number and word number from objParamBox. The button handler then
' deletes the mails already stored under that word number for the session's default year and
' rebuilds them. With the grouping box ticked it writes one mail per employee group, otherwise one
' mail per detail row. The delete and the inserts share one connection and transaction, so a
' failure rolls both back and the earlier mails remain.
Imports System.Security.Cryptography
Imports MyCoreTools
Imports MyEMailTools
Imports MyWebTools
Imports MySessionTools
Imports MyDBTools.DBBaseTool
Imports MyDBTools
Imports MyDBTools.DBSQLTool
Imports DB.EMail.DAT
Imports DB.EMail.DAT.DAL
Imports DB.EMail.DAT.DataModule
Imports DB.CDCEMail.DAT
Imports DB.ActPayee.DAT

Public Class FrmEMailCreate
    Inherits MyBasePage

    ''' <summary>
    ''' Batch year, number and word number, refilled from objParamBox on every load (postbacks
    ''' included) because btnGenMail_Click runs after Page_Load and relies on them.
    ''' </summary>
    Dim intDefAceYear As Integer
    Dim intDefAceNo As Integer
    ''' <summary>
    ''' Used only as the mailGroupCode that DeleteEMailInDB clears before regeneration.
    ''' </summary>
    Dim strDefAceWordNum As String


    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' These base-page flags are set in Init so they are in place before the base page's later
        ' stages.
        CheckAuthentication = False


        CheckSession = True
        AddMetaNoCache = True
    End Sub

    Private Sub Page_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete

    End Sub

    Private Sub Page_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreInit

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs outside the IsPostBack test on purpose: the instance fields do not survive between
        ' requests, so a click postback needs them read again.
        intDefAceYear = CInt(objParamBox("aceYear"))
        intDefAceNo = CInt(objParamBox("aceNo"))
        strDefAceWordNum = objParamBox("aceWordNum").ToString

        If (Not IsPostBack) Then
            '若不是回傳資料
        End If
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

    End Sub

    Private Sub Page_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete

    End Sub

    ''' <summary>
    ''' Clears the batch's previously generated mails, regenerates them and reports the count. It
    ''' does not send anything.
    ''' </summary>
    Protected Sub btnGenMail_Click(sender As Object, e As EventArgs) Handles btnGenMail.Click
        Dim intTotalEMail As Integer = 0

        ' The two branches differ only in the save function. Grouped builds one mail per employee
        ' from a grouped query, ungrouped builds one mail per detail row.
        If CBGouping.Checked Then
            Dim sqlCmd As SqlClient.SqlCommand
            Dim sqlTrans As SqlClient.SqlTransaction
            Dim sqlCn As SqlClient.SqlConnection
            ' IsNewTrans tells whether this handler owns the transaction. Only then does it
            ' commit, roll back and close, so the nested calls reuse sqlCn and sqlTrans without
            ' finishing them.
            Dim IsNewTrans As Boolean = DBSQLTool.CheckConnection(sqlCmd, sqlTrans, sqlCn)
            Try
                ' Delete first so a second click replaces the batch's mails instead of adding
                ' duplicates. Because it shares the transaction, a failed insert also restores the
                ' deleted rows.
                DeleteEMailInDB(SessionManager.Default_Year, strDefAceWordNum, sqlCn, sqlTrans)
                intTotalEMail = SaveEMailToDBByAcnEmpCode(intDefAceYear, intDefAceNo, sqlCn, sqlTrans)
                If IsNewTrans Then sqlTrans.Commit()
                ' The count is the number of mails inserted, which equals the number of source
                ' rows processed, since any failure jumps to Catch instead.
                WebMsgBox.Show("共有" & intTotalEMail & "筆郵件產生完畢。請回主畫面點選寄送功能。")
            Catch ex As Exception
                ' Undoes both the delete and any inserts made before the error, then shows the
                ' exception text to the user.
                If IsNewTrans Then sqlTrans.Rollback()
                WebMsgBox.Show(ex.Message)
            Finally
                If IsNewTrans Then DBSQLTool.CloseCn(sqlCn, sqlCmd, sqlTrans)
            End Try
        Else
            Dim sqlCmd As SqlClient.SqlCommand
            Dim sqlTrans As SqlClient.SqlTransaction
            Dim sqlCn As SqlClient.SqlConnection
            Dim IsNewTrans As Boolean = DBSQLTool.CheckConnection(sqlCmd, sqlTrans, sqlCn)
            Try
                DeleteEMailInDB(SessionManager.Default_Year, strDefAceWordNum, sqlCn, sqlTrans)
                intTotalEMail = SaveEMailToDBByAcdNo(intDefAceYear, intDefAceNo, sqlCn, sqlTrans)
                If IsNewTrans Then sqlTrans.Commit()
                WebMsgBox.Show("共有" & intTotalEMail & "筆郵件產生完畢。請回主畫面點選寄送功能。")
            Catch ex As Exception
                If IsNewTrans Then sqlTrans.Rollback()
                WebMsgBox.Show(ex.Message)
            Finally
                If IsNewTrans Then DBSQLTool.CloseCn(sqlCn, sqlCmd, sqlTrans)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds one mail per row of the grouped payee table. Each mail's attachment comes from the
    ''' detail rows whose department, employee code and employee name match that group row. It
    ''' returns the number of mails written. It either finishes every row or throws, so no partial
    ''' count is returned.
    ''' </summary>
    Private Function SaveEMailToDBByAcnEmpCode(parAceYear As Integer, parAceNo As Integer, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim sCmd As SqlClient.SqlCommand
        ' When the caller passes its own connection and transaction, commit and close are left to
        ' the caller unless CheckConnection reports a new transaction here.
        Dim IsNewTrans As Boolean = DBSQLTool.CheckConnection(sCmd, parSqlTrans, parSqlCn)
        Dim dtActPayee As DataTable = actPayeeSqlFun.GetActPayeeForEMailGroupDT(parAceYear, parAceNo, parSqlCn, parSqlTrans)
        Dim dtActPayeeDetail As DataTable = actPayeeSqlFun.GetActPayeeForEMailDT(parAceYear, parAceNo, True, parSqlCn, parSqlTrans)

        Dim strAttachFile As String = ""
        Dim strFrom As String = BL.SysData.Biz.sysBaseUser.GetUserEMail(SessionManager.Default_UserSysNo, True)
        Dim pMailNo As Integer
        Dim pParams As MyDBTools.DBBaseTool.ParameterCollection
        Dim strSentDate As String
        Dim intTotalEMailSuccess As Integer = 0

        Try
            For Each dr As DataRow In dtActPayee.Rows
                pParams = New MyDBTools.DBBaseTool.ParameterCollection
                ' One timestamp per mail is shared by the sent, created and modified columns, so
                ' all three always match.
                strSentDate = Format(Now(), "yyyy/MM/dd HH:mm:ss")
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailYear(SessionManager.Default_Year))
                ' Gets the next mailNo from a per-year counter inside the same transaction. The
                ' same number keys the attachment row inserted below.
                pMailNo = ToolsFun.MsDbFun.GetDbTableYearInc("mmsOutBox", "mailYear", SessionManager.Default_Year, "mailNo", 1, False, parSqlCn, parSqlTrans)
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailNo(pMailNo))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailFrom(strFrom))
                ' Recipient is formatted as name followed by the address in angle brackets. For
                ' example, name N and address n@x give "N<n@x>".
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailTo(dr("員工姓名") & "<" & dr("電子郵件") & ">"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailCC(""))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailBCC(""))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailSubject(dr("員工姓名") & " " & dr("費用種類名稱")))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailContent(dr("費用種類名稱")))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailAddrReply(""))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailContentFormat("1"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailContentEncoding("0"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailSubjectEncoding("0"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailReadNotification("0"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailPriority("0"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailAttachmentCode(""))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailAppointmentDTime(""))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailDeliveryNotification("0"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailGroupCode(dr("批號")))
                ' Source key joins three fields with colons. For example, year 113, system number
                ' 5 and detail number 2 give "113:5:2".
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailDataSourCode(dr("年度") & ":" & dr("系統號") & ":" & dr("明細號")))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailSentIP(srvVariables.GetClientIP))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailSentUser(SessionManager.Login_UserName))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailSentDTime(strSentDate))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailCreateUser(SessionManager.Login_UserName))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailCreateDTime(strSentDate))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailModifyUser(SessionManager.Login_UserName))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailModifyDTime(strSentDate))
                DBSQLTool.GetDBExec(DAL.mmsOutBox.GetInsertSql, pParams, parSqlCn, parSqlTrans)
                strAttachFile = ""
                ' Single quotes in values are doubled so the filter string stays valid, and IsNull
                ' maps a null department to '' so it matches a group row whose department is
                ' empty. The filter is reset on every pass, so each group sees only its own rows.
                dtActPayeeDetail.DefaultView.RowFilter = "IsNull([部門名稱],'')='" & dr("部門名稱").ToString.Replace("'", "''") & "' And [員工代碼]='" & dr("員工代碼").ToString.Replace("'", "''") & "' And [員工姓名]= '" & dr("員工姓名").ToString.Replace("'", "''") & "'"
                ' ToTable copies only the filtered rows, and the group row is passed along as
                ' well.
                strAttachFile = AttachTrlCreate.GetMailAttachmentFile(dtActPayeeDetail.DefaultView.ToTable, dr)
                '增加附件
                pParams = New DBBaseTool.ParameterCollection
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.mailYear(SessionManager.Default_Year))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.mailNo(pMailNo))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attNo(1))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attFileName(dr("員工姓名") & "_" & dr("月份") & "_Salary"))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attExtension("xls"))
                ' attLength stores the UTF-8 byte count, not the character count. Three Chinese
                ' characters, for example, give 9 bytes.
                Dim aryContent() As Byte = System.Text.Encoding.UTF8.GetBytes(strAttachFile)
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attContent(aryContent))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attContentType(""))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attLength(aryContent.Length))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attMemo(dr("員工姓名") & "_" & dr("月份") & "月份" & dr("費用種類名稱")))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attDesc(""))
                DBSQLTool.GetDBExec(DAL.mmsOutBoxAttachment.GetInsertSql, pParams, parSqlCn, parSqlTrans)
                ' Counts a mail only after both its outbox row and attachment row are inserted.
                intTotalEMailSuccess += 1
            Next
            If IsNewTrans Then parSqlTrans.Commit()
            Return intTotalEMailSuccess
        Catch ex As Exception
            ' Rethrows after any local rollback so that btnGenMail_Click's own rollback and
            ' message run as well.
            If IsNewTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If IsNewTrans Then DBSQLTool.CloseCn(parSqlCn, sCmd, parSqlTrans)
        End Try
    End Function

    ''' <summary>
    ''' Builds one mail per detail row, with its attachment made from that row alone. The detail
    ''' query is called with False here, while the grouped path passes True.
    ''' </summary>
    Private Function SaveEMailToDBByAcdNo(parAceYear As Integer, parAceNo As Integer, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim sCmd As SqlClient.SqlCommand
        Dim IsNewTrans As Boolean = DBSQLTool.CheckConnection(sCmd, parSqlTrans, parSqlCn)
        Dim dtActPayeeDetail As DataTable = actPayeeSqlFun.GetActPayeeForEMailDT(parAceYear, parAceNo, False, parSqlCn, parSqlTrans)
        Dim strAttachFile As String = ""
        Dim strFrom As String = BL.SysData.Biz.sysBaseUser.GetUserEMail(SessionManager.Default_UserSysNo, True)
        Dim pMailNo As Integer
        Dim pParams As MyDBTools.DBBaseTool.ParameterCollection
        Dim strSentDate As String
        Dim intTotalEMailSuccess As Integer = 0

        Try
            For Each dr As DataRow In dtActPayeeDetail.Rows
                pParams = New MyDBTools.DBBaseTool.ParameterCollection
                ' Timestamp is per mail, as in the grouped path.
                strSentDate = Format(Now(), "yyyy/MM/dd HH:mm:ss")
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailYear(SessionManager.Default_Year))
                pMailNo = ToolsFun.MsDbFun.GetDbTableYearInc("mmsOutBox", "mailYear", SessionManager.Default_Year, "mailNo", 1, False, parSqlCn, parSqlTrans)
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailNo(pMailNo))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailFrom(strFrom))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailTo(dr("員工姓名") & "<" & dr("電子郵件") & ">"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailCC(""))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailBCC(""))
                ' Subject is name, month, "月份" and expense type run together. For example, month 3
                ' gives name + "3月份" + type.
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailSubject(dr("員工姓名") & dr("月份") & "月份" & dr("費用種類名稱")))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailContent(dr("月份") & "月份" & dr("費用種類名稱")))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailAddrReply(""))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailContentFormat("1"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailContentEncoding("0"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailSubjectEncoding("0"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailReadNotification("0"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailPriority("0"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailAttachmentCode(""))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailAppointmentDTime(""))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailDeliveryNotification("0"))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailGroupCode(dr("批號")))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailDataSourCode(dr("年度") & ":" & dr("系統號") & ":" & dr("明細號")))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailSentIP(srvVariables.GetClientIP))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailSentUser(SessionManager.Login_UserName))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailSentDTime(strSentDate))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailCreateUser(SessionManager.Login_UserName))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailCreateDTime(strSentDate))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailModifyUser(SessionManager.Login_UserName))
                pParams.Add(DataModule.mmsOutBox.TableDBParameter.mailModifyDTime(strSentDate))
                DBSQLTool.GetDBExec(DAL.mmsOutBox.GetInsertSql, pParams, parSqlCn, parSqlTrans)

                ' Attachment text is built from this single row, so no RowFilter is needed.
                strAttachFile = AttachTrlCreate.GetMailAttachmentFile(dr)

                '增加附件
                pParams = New DBBaseTool.ParameterCollection
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.mailYear(SessionManager.Default_Year))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.mailNo(pMailNo))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attNo(1))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attFileName(dr("員工姓名") & "_" & dr("月份") & "_Salary"))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attExtension("xls"))
                Dim aryContent() As Byte = System.Text.Encoding.UTF8.GetBytes(strAttachFile)
                ' An empty attachment is stored as SQL NULL rather than as zero bytes, while
                ' attLength below still records 0.
                If strAttachFile = "" Then
                    pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attContent(SqlTypes.SqlBinary.Null))
                Else
                    pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attContent(System.Text.Encoding.UTF8.GetBytes(strAttachFile)))
                End If
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attContentType(""))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attLength(aryContent.Length))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attMemo(dr("員工姓名") & "_" & dr("月份") & "月份" & dr("費用種類名稱")))
                pParams.Add(DataModule.mmsOutBoxAttachment.TableDBParameter.attDesc(""))
                DBSQLTool.GetDBExec(DAL.mmsOutBoxAttachment.GetInsertSql, pParams, parSqlCn, parSqlTrans)
                intTotalEMailSuccess += 1
            Next
            ' Commits only a transaction opened here. Otherwise the caller decides the outcome.
            If IsNewTrans Then parSqlTrans.Commit()
            Return intTotalEMailSuccess
        Catch ex As Exception
            If IsNewTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If IsNewTrans Then DBSQLTool.CloseCn(parSqlCn, sCmd, parSqlTrans)
        End Try
    End Function


    ''' <summary>
    ''' Removes every outbox mail and its attachments for the given year and group code, through the
    ''' caller's connection and transaction when these are supplied.
    ''' </summary>
    Private Sub DeleteEMailInDB(parMailYear As Integer, parMailGroupCode As String, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSql As String
        Dim pParams As MyDBTools.DBBaseTool.ParameterCollection

        ' Attachments are deleted first because they are located through outbox rows with that
        ' group code. Deleting the outbox rows first would leave the subquery empty and the
        ' attachments behind.
        strSql = " Delete From mmsOutBoxAttachment 
       Where mailYear=@parMailYear  
       And mailNo In (Select mailNo From mmsOutBox B  
                       Where B.mailYear=@parMailYear And mailGroupCode=@parMailGroupCode) 
 ; 
 Delete From mmsOutBox Where mailYear=@parMailYear And mailGroupCode=@parMailGroupCode 
"
        pParams = New MyDBTools.DBBaseTool.ParameterCollection
        ' The year is sent as SmallInt and the group code as VarChar to match the parameter types
        ' the SQL compares against.
        pParams.Add(DBSQLTool.GetSqlParameter("@parMailYear", parMailYear, SqlDbType.SmallInt))
        pParams.Add(DBSQLTool.GetSqlParameter("@parMailGroupCode", parMailGroupCode, SqlDbType.VarChar))
        DBSQLTool.GetDBExec(strSql, pParams, parSqlCn, parSqlTrans)
   End Sub

End Class
