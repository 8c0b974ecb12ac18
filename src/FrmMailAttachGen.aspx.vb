Imports MyDBTools.DBSQLTool
Imports MyEMailTools.SmtpHelper
Imports MyEMailTools.MailFun
Imports MyEMailTools
Imports System.Text
Imports DB.EMail.DAT
Imports DB.EMail.DAT.DataModule
Imports DB.CDCEMail.DAT
Imports MyDBTools.DBBaseTool
Imports MyTools
Imports MySessionTools.SessionManager
Imports MyEMailTools.SmtpServer
Imports DB.ActPayee.DAT

''' <summary>
''' Builds per-payee mail from the payee rows for the year and number in the query string, and
''' offers three paths: Button1 sends mail straight over SMTP, Button2 queues it in the outbox
''' tables, and Button3 sends the queued mail for one group code.
''' </summary>
Public Class FrmMailAttachGen
    Inherits System.Web.UI.Page
    Dim intSingleColDataQty As Integer = 16
    ''' <summary>
    ''' Set from the query string on each load, so every button handler below works on the same year
    ''' and number as the page request.
    ''' </summary>
    Dim intDefAceYear As Integer
    Dim intDefAceNo As Integer
    Dim strGroupFlag As String = "0"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Val reads only the leading digits, so "113abc" gives 113, and a missing key gives "" and
        ' therefore 0.
        intDefAceYear = Val(Request("aceYear") & "")
        intDefAceNo = Val(Request("aceNo") & "")
        ' Val returns a number that is stored back as text, so an absent GroupFlag becomes "0".
        strGroupFlag = Val(Request("GroupFlag") & "")
    End Sub

    ''' <summary>
    ''' Reads the group rows and all payee rows on one connection and closes it before looping, so
    ''' the filtering below runs only on the in-memory tables.
    ''' </summary>
    Private Function GetReportDTByGrouping(ByVal parAceYear As Integer, ByVal parAceNo As Integer) As DataTable
        Dim cn As SqlClient.SqlConnection = NewCn()
        Dim drsGroup As DataTable = actPayeeSqlFun.GetActPayeeForEMailGroupDT(parAceYear, parAceNo, cn)
        Dim dtsAllPayee As DataTable = actPayeeSqlFun.GetActPayeeForEMailDT(parAceYear, parAceNo, True, cn)
        CloseCn(cn)
        Dim strAttachCont As String = ""
        For Each dr As DataRow In drsGroup.Rows
            strAttachCont = ""
            ' Single quotes are doubled so a value such as O'Neil becomes 'O''Neil' and the
            ' RowFilter expression stays valid; IsNull turns a null 部門名稱 into '' so it can match a
            ' group whose department is empty.
            dtsAllPayee.DefaultView.RowFilter = "IsNull([部門名稱],'')='" & dr("部門名稱").ToString.Replace("'", "''") & "'" _
                & " And [員工代碼]='" & dr("員工代碼").ToString.Replace("'", "''") & "'" _
                & " And [員工姓名]= '" & dr("員工姓名").ToString.Replace("'", "''") & "'"
            ' ToTable copies only the rows that pass the filter, so the attachment is built from
            ' the rows of one group.
            strAttachCont = AttachTrlCreate.GetMailAttachmentFile(dtsAllPayee.DefaultView.ToTable)
        Next
    End Function
    ''' <summary>
    ''' Queues one outbox row and one attachment row per payee inside a single transaction, so
    ''' either every payee is queued or none is.
    ''' </summary>
    Private Sub SaveEMailToDB(ByVal parAceYear As Integer, ByVal parAceNo As Integer)

        Dim cn As SqlClient.SqlConnection
        Dim tr As SqlClient.SqlTransaction
        Dim cmd As SqlClient.SqlCommand
        ' The same cn and tr are passed to the read, the number allocation and every insert below,
        ' so all of them belong to one transaction.
        Call CheckConnection(cmd, tr, cn)
        '抓出所有領款人的資料
        Dim dtsAllPayee As DataTable = actPayeeSqlFun.GetActPayeeForEMailDT(parAceYear, parAceNo, False, cn, tr)
        Dim strAttachCont As String = ""

        ' The sender address comes from the smtp From value in the system.net/mailSettings section
        ' of the application's web.config.
        Dim webConfig As System.Configuration.Configuration = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration(System.Web.HttpContext.Current.Request.ApplicationPath)
        Dim mailSettings As System.Net.Configuration.MailSettingsSectionGroup = webConfig.GetSectionGroup("system.net/mailSettings")
        Dim strFromAddr As String = mailSettings.Smtp.From
        Dim prtCollect As New ParameterCollection
        Dim intMailNo As Integer = 0
        Try
            For Each dr As DataRow In dtsAllPayee.Rows
                prtCollect = New ParameterCollection
                ' One timestamp per row fills the sent, create and modify times, so the three are
                ' identical for each mail.
                Dim strDTime As String = Format(Now(), "yyyy/MM/dd HH:mm:ss")
                prtCollect.Add(mmsOutBox.TableDBParameter.mailYear(MySessionTools.SessionManager.Default_Year))
                ' The mail number is allocated inside the transaction under the session's
                ' Default_Year, not parAceYear, and the same number keys the attachment row below.
                intMailNo = ToolsFun.MsDbFun.GetDbTableYearInc("mmsOutBox", "mailYear", MySessionTools.SessionManager.Default_Year, "mailNo", 1, False, cn, tr)
                prtCollect.Add(mmsOutBox.TableDBParameter.mailNo(intMailNo))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailFrom(strFromAddr))
                ' The recipient is stored as "name<address>", the form that GetEMailAddrs parses
                ' again when Button3 sends the mail.
                prtCollect.Add(mmsOutBox.TableDBParameter.mailTo(dr("員工姓名") & "<" & dr("電子郵件") & ">"))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailCC(""))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailBCC(""))

                prtCollect.Add(mmsOutBox.TableDBParameter.mailSubject(dr("月份") & "月份" & dr("費用種類名稱")))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailContent(dr("月份") & "月份" & dr("費用種類名稱")))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailAddrReply(""))

                ' Format, encoding, notification and priority are stored as text codes, which
                ' Button3 converts back with GetEMailContentFormat, GetEMailContentEncoding,
                ' GetEMailPriority and BooleanTool.
                prtCollect.Add(mmsOutBox.TableDBParameter.mailContentFormat("1"))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailContentEncoding("0"))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailSubjectEncoding("0"))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailReadNotification("0"))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailPriority("0"))

                prtCollect.Add(mmsOutBox.TableDBParameter.mailAttachmentCode(""))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailAppointmentDTime(""))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailDeliveryNotification("0"))

                ' 批號 becomes the group code that Button3 filters on through mailGroupCode.
                prtCollect.Add(mmsOutBox.TableDBParameter.mailGroupCode(dr("批號")))
                ' Joins three keys with colons, so 年度 113, 系統號 5 and 明細號 2 give "113:5:2".
                prtCollect.Add(mmsOutBox.TableDBParameter.mailDataSourCode(dr("年度") & ":" & dr("系統號") & ":" & dr("明細號")))

                prtCollect.Add(mmsOutBox.TableDBParameter.mailSentIP(MyWebTools.srvVariables.GetClientIP))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailSentUser(Login_UserName))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailSentDTime(strDTime))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailCreateUser(Login_UserName))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailCreateDTime(strDTime))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailModifyUser(Login_UserName))
                prtCollect.Add(mmsOutBox.TableDBParameter.mailModifyDTime(strDTime))
                GetDBExec(DAL.mmsOutBox.GetInsertSql, prtCollect, cn, tr)

                strAttachCont = AttachTrlCreate.GetMailAttachmentFile(dr)
                prtCollect = New ParameterCollection
                prtCollect.Add(mmsOutBoxAttachment.TableDBParameter.mailYear(MySessionTools.SessionManager.Default_Year))
                prtCollect.Add(mmsOutBoxAttachment.TableDBParameter.mailNo(intMailNo))
                ' Each mail gets exactly one attachment, numbered 1.
                prtCollect.Add(mmsOutBoxAttachment.TableDBParameter.attNo(1))
                prtCollect.Add(mmsOutBoxAttachment.TableDBParameter.attFileName(dr("員工姓名") & "_" & dr("月份") & "_Salary"))
                prtCollect.Add(mmsOutBoxAttachment.TableDBParameter.attExtension("xml"))
                ' attLength is the UTF-8 byte count, not the character count, so a Chinese
                ' character counts as 3.
                Dim bytAttCont As Byte() = Encoding.UTF8.GetBytes(strAttachCont)
                prtCollect.Add(mmsOutBoxAttachment.TableDBParameter.attContent(bytAttCont))
                prtCollect.Add(mmsOutBoxAttachment.TableDBParameter.attContentType(""))
                prtCollect.Add(mmsOutBoxAttachment.TableDBParameter.attLength(bytAttCont.Length))
                prtCollect.Add(mmsOutBoxAttachment.TableDBParameter.attMemo(dr("員工姓名") & "_" & dr("月份") & "月份" & dr("費用種類名稱")))
                prtCollect.Add(mmsOutBoxAttachment.TableDBParameter.attDesc(""))
                GetDBExec(DAL.mmsOutBoxAttachment.GetInsertSql, prtCollect, cn, tr)
            Next
            ' Commit runs only after every payee row has been inserted.
            tr.Commit()
        Catch ex As Exception
            ' Any failure discards the rows already inserted for earlier payees, then passes the
            ' exception on.
            tr.Rollback()
            Throw ex
        Finally
            Call CloseCn(cn, cmd, tr)
        End Try

    End Sub
    ''' <summary>
    ''' Sends each payee's mail straight over SMTP without writing to the outbox, and the connection
    ''' is closed before sending begins.
    ''' </summary>
    Private Sub GetReportDT(ByVal parAceYear As Integer, ByVal parAceNo As Integer)

        Dim cn As SqlClient.SqlConnection = NewCn()
        '抓出所有領款人的資料
        Dim dtsAllPayee As DataTable = actPayeeSqlFun.GetActPayeeForEMailDT(parAceYear, parAceNo, False, cn)
        CloseCn(cn)
        Dim strAttachCont As String = ""

        Dim webConfig As System.Configuration.Configuration = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration(System.Web.HttpContext.Current.Request.ApplicationPath)
        Dim mailSettings As System.Net.Configuration.MailSettingsSectionGroup = webConfig.GetSectionGroup("system.net/mailSettings")
        Dim strFromAddr As String = mailSettings.Smtp.From
        ' One SMTP client, with SSL on port 587 and explicit credentials instead of default ones,
        ' is reused for every payee.
        Dim smtp As New SmtpHelper
        With smtp
            .SmtpEnableSSL = True
            .SmtpPassWord = "YOUR_SMTP_PASSWORD"
            .SmtpUserName = "mailer@mail.example"
            .SmtpHostName = "smtp.gmail.com"
            .SmtpPortNo = 587
            .SmtpUseDefaultCredentials = False
            .ReSetUserSetting()
        End With
        Dim mh As MailHelper
        For Each dr As DataRow In dtsAllPayee.Rows
            mh = New MailHelper
            ' On a failure the client is disposed and the exception stops the loop, so mail
            ' already sent to earlier payees stays sent.
            Try
                strAttachCont = AttachTrlCreate.GetMailAttachmentFile(dr)
                With mh
                    .MailAddressFrom = GetEMailAddr(strFromAddr)
                    .MailAddressTo = GetEMailAddrs(dr("員工姓名") & "<" & dr("電子郵件") & ">")
                    .MailSubject = dr("月份") & "月份" & dr("費用種類名稱")
                    .MailContent = dr("月份") & "月份" & dr("費用種類名稱")
                    ' This attachment is named 員工代碼_月份, while the queued copy in SaveEMailToDB
                    ' uses 員工姓名_月份_Salary.
                    .MailAttachment = GetEMailAttachments(strAttachCont, dr("員工代碼") & "_" & dr("月份"), "xml", False)
                End With
                smtp.SendMail(mh.GetMailMessage)
            Catch ex As Exception
                smtp.Dispose()
                Throw ex
            Finally
                ' A new MailHelper is made for each row, and Finally disposes it whether or not
                ' the send succeeded.
                mh.Dispose()
                mh = Nothing
            End Try
        Next
        smtp.Dispose()
        mh = Nothing
        smtp = Nothing


    End Sub


    Public Shared Function GetConfigSection() As Collections.Specialized.NameValueCollection
        Dim webConfig As System.Configuration.Configuration = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration(System.Web.HttpContext.Current.Request.ApplicationPath)
        Dim mailSettings As System.Net.Configuration.MailSettingsSectionGroup = webConfig.GetSectionGroup("system.net/mailSettings")
    End Function

    ''' <summary>
    ''' Sends immediately, with no outbox record.
    ''' </summary>
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        GetReportDT(intDefAceYear, intDefAceNo)
    End Sub

    ''' <summary>
    ''' Queues the mail only; Button3 does the sending.
    ''' </summary>
    Protected Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        SaveEMailToDB(intDefAceYear, intDefAceNo)
    End Sub

    ''' <summary>
    ''' Sends the queued outbox mails whose mailGroupCode equals the aceWordNum request value,
    ''' limited to the session's Default_Year.
    ''' </summary>
    Protected Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

        Dim strGroupCode As String = Request("aceWordNum") & ""
        ' The group code is passed as a SQL parameter instead of being joined into the filter
        ' text.
        Dim sltFilter As String = " And mailGroupCode=@parAceWordNum "
        Dim prtCollectTmp As New MyDBTools.DBBaseTool.ParameterCollection
        prtCollectTmp.Add(GetSqlParameter("@parAceWordNum", strGroupCode, SqlDbType.VarChar))
        Dim dts As DataTable = DB.EMail.DAT.DAL.mmsOutBox.GetSelectDT(MySessionTools.SessionManager.Default_Year, 0, Nothing, sltFilter, Nothing, prtCollectTmp)
        Dim strAttachCont As String = ""

        Dim smtp As New SmtpHelper(GetGMailSmtpSrv("mailer@mail.example", "YOUR_SMTP_PASSWORD"))
        Dim mh As MailHelper
        For Each dr As DataRow In dts.Rows
            mh = New MailHelper
            Try
                With mh
                    ' Loads the stored attachments for this mail by its year and number.
                    Dim dtsAtt As DataTable = DAL.mmsOutBoxAttachment.GetSelectDT(dr("mailYear"), dr("mailNo"), 0)
                    .MailAddressReply = GetEMailAddr(dr(mmsOutBox.TableColName.mailAddrReply).ToString())
                    .MailAddressFrom = GetEMailAddr(dr(mmsOutBox.TableColName.mailFrom).ToString())
                    .MailAddressTo = GetEMailAddrs(dr(mmsOutBox.TableColName.mailTo).ToString())
                    .MailAddressCC = GetEMailAddrs(dr(mmsOutBox.TableColName.mailCC).ToString())
                    .MailAddressBCC = GetEMailAddrs(dr(mmsOutBox.TableColName.mailBCC).ToString())
                    .MailSubject = dr(mmsOutBox.TableColName.mailSubject)
                    .MailContent = dr(mmsOutBox.TableColName.mailContent)
                    .MailContentFormat = GetEMailContentFormat(dr(mmsOutBox.TableColName.mailContentFormat))
                    .MailContentEncoding = GetEMailContentEncoding(dr(mmsOutBox.TableColName.mailContentEncoding))
                    .MailSubjectEncoding = GetEMailContentEncoding(dr(mmsOutBox.TableColName.mailSubjectEncoding))
                    .MailReadNotification = BooleanTool.StringToBoolean(dr(mmsOutBox.TableColName.mailReadNotification))
                    .MailDeliveryNotification = BooleanTool.StringToBoolean(dr(mmsOutBox.TableColName.mailDeliveryNotification))
                    .MailPriority = GetEMailPriority(dr(mmsOutBox.TableColName.mailPriority))
                    .MailAttachment = GetEMailAttachments(dtsAtt, False)
                End With

                smtp.SendMail(mh.GetMailMessage)
                ' A mail is marked as sent only after SendMail returns, so if one fails, it and
                ' every later row stay unmarked.
                DB.EMail.DAT.mmsOutBoxFun.UpdateSentDateData(dr("mailYear"), dr("mailNo"))



            Catch ex As Exception
                smtp.Dispose()
                Throw ex
            Finally
                mh.Dispose()
                mh = Nothing
            End Try
        Next
        ' "OK" is shown only when every row was sent, because any exception leaves the handler
        ' before this point.
        MyWebTools.WebMsgBox.Show("OK")
        smtp.Dispose()
        mh = Nothing
        smtp = Nothing

    End Sub
End Class
