Imports MyCoreTools
Imports MyDBTools
Imports MyExtensionsTools

Partial Class FrmSendMail
    Inherits MyBasePage

    ''' <summary>
    ''' These are filled by SendMail from the request parameters. SendMailV0 also reads them, so
    ''' they must be set before it runs.
    ''' </summary>
    Dim intDefMailYear As Integer
    Dim strDefMailGroupCode As String
    Dim intDefMailNo As Integer


	Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
		CheckAuthentication = False
		CheckSession = True
		AddMetaNoCache = True
	End Sub

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		' Sending happens only on the first request, so a postback does not send again.
		If Not IsPostBack Then
			'執行Page初始動作
            Call SendMail()
		End If
	End Sub

    Private Sub SendMail()
        strDefMailGroupCode = objParamBox.Item("MailGroupCode").ToString
        intDefMailYear = objParamBox.Item("MailYear").ToString.ToMyInteger
        intDefMailNo = objParamBox.Item("MailNo").ToString.ToMyInteger

        ' The request is rejected only when both the group code is empty and the mail number is 0.
        ' Either one on its own is enough to go ahead, and the year is not checked. For example,
        ' MailGroupCode="G1" with MailNo missing passes MailNo 0 to SendMail.
        If String.IsNullOrEmpty(strDefMailGroupCode) AndAlso intDefMailNo = Nothing Then
            MyWebScriptTools.ScriptTool.CloseWebPageShowMsg("傳入參數不正確，無法寄送電子信件。")
        Else
            Try
                Call DB.EMail.DAT.mmsOutBoxFun.SendMail(intDefMailYear, intDefMailNo, strDefMailGroupCode)
                MyWebScriptTools.ScriptTool.CloseWebPageShowMsg("寄送完成。")

            Catch ex As Exception
                ' On failure the page stays open and shows a message box. Only success closes the
                ' window.
                MyWebTools.WebMsgBox.Show(ex.Message)
            End Try
        End If
    End Sub


#Region "Create Mail from DB Fun"

    ''' <summary>
    ''' 建立郵件
    ''' </summary>
    ''' <param name="parDTMessage">來源資料表</param>
    ''' <returns></returns>
    Public Function CreateMail(ByRef parDTMessage As DataTable) As Collections.SortedList
        ' Produces one mail message per row, keyed by the 1-based row counter (1, 2, 3...).
        ' Integer keys make the SortedList follow table order. Any failing row is rethrown, so no
        ' partial list is returned.
        Dim rtnMailMessageList As New Collections.SortedList
        Dim mailMessage As MyEMailTools.MailHelper
        Dim intRow As Integer = 0

        For Each dataRow As DataRow In parDTMessage.Rows
            intRow += 1
            mailMessage = New MyEMailTools.MailHelper
            Try
                With mailMessage
                    .MailAddressReply = MyEMailTools.MailFun.GetEMailAddr(dataRow.Item(DB.EMail.DAT.DataModule.mmsOutBox.TableColName.mailAddrReply).ToString)
                    .MailAddressFrom = MyEMailTools.MailFun.GetEMailAddr(dataRow.Item(DB.EMail.DAT.DataModule.mmsOutBox.TableColName.mailFrom).ToString)
                    .MailAddressTo = MyEMailTools.MailFun.GetEMailAddrs(dataRow.Item(DB.EMail.DAT.DataModule.mmsOutBox.TableColName.mailTo).ToString)
                    .MailAddressCC = MyEMailTools.MailFun.GetEMailAddrs(dataRow.Item(DB.EMail.DAT.DataModule.mmsOutBox.TableColName.mailCC).ToString)
                    .MailAddressBCC = MyEMailTools.MailFun.GetEMailAddrs(dataRow.Item(DB.EMail.DAT.DataModule.mmsOutBox.TableColName.mailBCC).ToString)
                    ' Address fields use ToString, which turns DBNull into "". CStr on DBNull
                    ' throws instead, so a null subject, content, encoding, notification or
                    ' priority fails the row.
                    .MailSubject = CStr(dataRow.Item(DB.EMail.DAT.DataModule.mmsOutBox.TableColName.mailSubject))
                    .MailContent = CStr(dataRow.Item(DB.EMail.DAT.DataModule.mmsOutBox.TableColName.mailContent))
                    ' The content format is passed as the raw cell value, without CStr.
                    .MailContentFormat = MyEMailTools.MailFun.GetEMailContentFormat(dataRow.Item(DB.EMail.DAT.DataModule.mmsOutBox.TableColName.mailContentFormat))
                    .MailContentEncoding = MyEMailTools.MailFun.GetEMailContentEncoding(CStr(dataRow.Item(DB.EMail.DAT.DataModule.mmsOutBox.TableColName.mailContentEncoding)))
                    .MailSubjectEncoding = MyEMailTools.MailFun.GetEMailContentEncoding(CStr(dataRow.Item(DB.EMail.DAT.DataModule.mmsOutBox.TableColName.mailSubjectEncoding)))
                    .MailReadNotification = MyTools.BooleanTool.StringToBoolean(CStr(dataRow.Item(DB.EMail.DAT.DataModule.mmsOutBox.TableColName.mailReadNotification)))
                    .MailDeliveryNotification = MyTools.BooleanTool.StringToBoolean(CStr(dataRow.Item(DB.EMail.DAT.DataModule.mmsOutBox.TableColName.mailDeliveryNotification)))
                    .MailPriority = MyEMailTools.MailFun.GetEMailPriority(CStr(dataRow.Item(DB.EMail.DAT.DataModule.mmsOutBox.TableColName.mailPriority)))
                    .MailAttachment = MyEMailTools.MailFun.GetEMailAttachments(dataRow)
                    ' The list keeps only what GetMailMessage returned. The helper itself is
                    ' disposed in the Finally block whether the row succeeds or fails.
                    Call rtnMailMessageList.Add(intRow, .GetMailMessage)
                End With
            Catch ex As Exception
                Throw ex
            Finally
                Call mailMessage.Dispose()
                mailMessage = Nothing
            End Try
        Next
        Return rtnMailMessageList
    End Function

#End Region

    ''' <summary>
    ''' sqlcnn has just been declared, so it is always Nothing at the check below. A new connection
    ''' is therefore always opened here and closed at the end.
    ''' </summary>
    Private Sub SendMailV0()
        '設定連線/交易變數與郵件內容設定
        Dim isOpenCN As Boolean = False
        Dim sqlcnn As SqlClient.SqlConnection

        '----- Open Cnnection ----
        If sqlcnn Is Nothing Then sqlcnn = DBSQLTool.NewCn : isOpenCN = True
        If sqlcnn.State = ConnectionState.Closed Then Call sqlcnn.Open()
        Dim strWhere As String = ""
        Dim p As New DBBaseTool.ParameterCollection
        ' The group filter is added only when the group code is not empty. The year and number are
        ' passed to GetSelectDT separately.
        If strDefMailGroupCode <> Nothing Then
            strWhere = " And mailGroupCode=@parMailGroupCode "
            p.Add(DBSQLTool.GetSqlParameter("@parMailGroupCode", strDefMailGroupCode, SqlDbType.VarChar))
        End If

        Dim dtOutBox As DataTable = DB.EMail.DAT.DAL.mmsOutBox.GetSelectDT(intDefMailYear, intDefMailNo, Nothing, strWhere, Nothing, p, , sqlcnn)

        Dim mailMessage As Net.Mail.MailMessage
        Dim mailFolderNM As String = ""
        ' One SMTP client is created before the loop and reused for every row.
        Dim smtp As Net.Mail.SmtpClient = MyEMailTools.SmtpServer.GetHiNetSmtpSrv
        Dim maxCount As Integer = dtOutBox.Rows.Count
        Dim sendCount As Integer = 0
        Dim errStr As String = ""


        For Each dr As DataRow In dtOutBox.Rows
            Try
                '依據資料內容取得郵件物件
                Dim intMailYear As Integer = CInt(dr.Item("mailYear"))
                Dim intMailNo As Integer = CInt(dr.Item("mailNo"))
                Dim intMailAttNo As Integer = 0
                ' Attachments are loaded per mail over the same connection, with 0 passed as the
                ' attachment number.
                Dim dtMailAttachment As DataTable = DB.EMail.DAT.DAL.mmsOutBoxAttachment.GetSelectDT(intMailYear, intMailNo, intMailAttNo, , , , , , sqlcnn)
                mailMessage = DB.EMail.DAT.EMailFun.CreateMail(dr, dtMailAttachment)
                '信件寄送
                MyEMailTools.MailTool.SendMail(mailMessage, smtp)
                '信件寄出後處理信件性質與動作
                Call DB.EMail.DAT.mmsOutBoxFun.UpdateSentDateData(CInt(dr.Item("mailYear")), CInt(dr.Item("mailNo")), sqlcnn)

            Catch ex As Exception
                Throw ex
            Finally
                '釋放郵件物件占用資源
                If mailMessage IsNot Nothing Then mailMessage.Attachments.Dispose()
            End Try
        Next

        '----- Close DataBase Connection -----
        If isOpenCN Then Call DBSQLTool.CloseCn(sqlcnn)
        '錯誤提示
        If errStr <> Nothing Then
            Throw New Exception(errStr)
        End If
    End Sub
End Class
