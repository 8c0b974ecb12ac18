Imports BL.SysData.Biz
Imports DB.EMail.DAT
Imports DB.CDCEMail.DAT

Imports MyCoreTools
Imports MyWebScriptTools

Imports MyDBTools
Imports MyEMailTools
Imports MyTools

Imports MyExtensionsTools
Imports System.Data.SqlClient

Imports ClsGlobalDeclare
Imports ComFun

Imports UI.EMail.DAT
Imports MyWebTools


''' <summary>
''' Web page that sends queued outbox mail chosen by the MailGroupCode, MailYear and MailNo request
''' parameters, with a different send path for each button. Button1 hands the whole job to
''' mmsOutBoxFun.SendMail. Button2 and Button3 start a local loop through a delegate's BeginInvoke
''' and then wait on EndInvoke at once, so the work finishes within the request before a result is
''' written or shown. Each loop reads outbox rows with mmsOutBox.GetSelectDT, reads each row's
''' attachments, builds the message through MailHelper, sends it through an SmtpHelper and updates
''' Label1 with progress. The three mail fields are shared state: the send routines fill them from
''' objParamBox, but SendMailV0 only reads them, so it depends on an earlier fill.
''' </summary>
Public Class FrmSendMailV1
    Inherits MyBasePage

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents DropDownList1 As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Button2 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Button3 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Button4 As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Query filters shared across methods and overwritten from objParamBox at the start of each
    ''' send routine. A MailNo of 0 together with an empty group code counts as missing input.
    ''' </summary>
    Private intDefMailYear As Integer
    Private strDefMailGroupCode As String
    Private intDefMailNo As Integer

#Region "Load Event"

    ''' <summary>
    ''' Set in Init so the flags are in place before Load and the button events run; MyBasePage acts
    ''' on them.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Me.CheckAuthentication = False '是否檢查登入 (True/False)
        Me.CheckSession = True '是否檢查連線
        Me.AddMetaNoCache = True
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

#End Region

#Region "SendMail"

    Private Sub SendMail()

        ' The check below rejects only when both the group code is empty and the number is 0.
        ' Group code "A" with MailNo 0 still sends, and so does an empty group code with MailNo 5.
        ' The year alone is never checked.
        strDefMailGroupCode = objParamBox.Item("MailGroupCode").ToString
        intDefMailYear = ExtenNum.ToMyInteger(objParamBox.Item("MailYear").ToString)
        intDefMailNo = ExtenNum.ToMyInteger(objParamBox.Item("MailNo").ToString)
        If strDefMailGroupCode = "" AndAlso intDefMailNo = 0 Then
            ' On rejection it shows the message through ScriptTool and returns before any send.
            ScriptTool.CloseWebPageShowMsg("傳入參數不正確，無法寄送電子信件。")
            Exit Sub
        End If

        ' Reading, building and sending are all delegated to mmsOutBoxFun.SendMail. Any exception
        ' it raises becomes the closing message text instead of the completion text.
        Try
            mmsOutBoxFun.SendMail(intDefMailYear, intDefMailNo, strDefMailGroupCode, False, Nothing, Nothing)
            ScriptTool.CloseWebPageShowMsg("寄送完成。")
        Catch Ex As Exception
            ScriptTool.CloseWebPageShowMsg(Ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one mail message per row of parDTMessage and returns them in a SortedList keyed by a
    ''' 1-based counter, so three rows give keys 1, 2 and 3 in row order. Attachments come from the
    ''' row itself, unlike the send loops, which pass a separate attachment table. An empty table
    ''' returns an empty list. A failure on any row is rethrown, and the messages already built are
    ''' not returned.
    ''' </summary>
    Public Function CreateMail(ByRef parDTMessage As DataTable) As SortedList

        '建立MailHelper物件
        Dim htMessage As New SortedList
        Dim objMail As MailHelper
        Dim intNo As Integer = 0

        For Each drMessageRow As DataRow In parDTMessage.Rows

            ' Incremented before Add so keys start at 1 and never repeat, which SortedList.Add
            ' needs because it rejects duplicate keys.
            intNo += 1
            objMail = New MailHelper
            Try

                With objMail
                    .MailAddressReply = MailFun.GetEMailAddr(drMessageRow(mmsOutBox.TableColName.mailAddrReply).ToString)
                    .MailAddressFrom = MailFun.GetEMailAddr(drMessageRow(mmsOutBox.TableColName.mailFrom).ToString)
                    .MailAddressTo = MailFun.GetEMailAddrs(drMessageRow(mmsOutBox.TableColName.mailTo).ToString)
                    .MailAddressCC = MailFun.GetEMailAddrs(drMessageRow(mmsOutBox.TableColName.mailCC).ToString)
                    .MailAddressBCC = MailFun.GetEMailAddrs(drMessageRow(mmsOutBox.TableColName.mailBCC).ToString)
                    .MailSubject = drMessageRow(mmsOutBox.TableColName.mailSubject)

                    .MailContent = drMessageRow(mmsOutBox.TableColName.mailContent)
                    .MailContentFormat = MailFun.GetEMailContentFormat(drMessageRow(mmsOutBox.TableColName.mailContentFormat))
                    .MailContentEncoding = MailFun.GetEMailContentEncoding(drMessageRow(mmsOutBox.TableColName.mailContentEncoding))
                    .MailSubjectEncoding = MailFun.GetEMailContentEncoding(drMessageRow(mmsOutBox.TableColName.mailSubjectEncoding))

                    .MailReadNotification = BooleanTool.StringToBoolean(drMessageRow(mmsOutBox.TableColName.mailReadNotification))
                    .MailDeliveryNotification = BooleanTool.StringToBoolean(drMessageRow(mmsOutBox.TableColName.mailDeliveryNotification))
                    .MailPriority = MailFun.GetEMailPriority(drMessageRow(mmsOutBox.TableColName.mailPriority))
                    .MailAttachment = MailFun.GetEMailAttachments(drMessageRow, False)

                    ' GetMailMessage is taken and stored before Finally disposes the helper, so
                    ' each MailHelper lives for one row only.
                    htMessage.Add(intNo, .GetMailMessage)
                End With
            Catch ex As Exception
                Throw ex
            Finally
                objMail.Dispose()
                objMail = Nothing
            End Try
        Next
        Return htMessage

    End Function

    ''' <summary>
    ''' Sends the outbox rows that match the shared fields over one SqlConnection it opens itself,
    ''' and stamps each row as sent after its mail goes out. It does not read objParamBox, so the
    ''' fields must already hold the wanted values. Rows go out in order. The first failure closes
    ''' the connection and stops the loop, and rows sent before it stay sent and stamped.
    ''' </summary>
    Private Sub SendMailV0()

        ' True means this method opened the connection and so must close it, on both the normal
        ' path and the error path.
        Dim blnClosed As Boolean = False
        Dim cn As SqlConnection = Nothing


        'Open Cn
        If cn Is Nothing Then
            cn = DBSQLTool.NewCn
            blnClosed = True
        End If
        If cn.State = ConnectionState.Closed Then cn.Open()

        Dim strParIdentity As String = ""
        Dim pc As New DBBaseTool.ParameterCollection
        ' In VB a String compared with Nothing is equal when empty. An empty group code adds no
        ' filter, so only year and number select rows. A non-empty code appends the clause and
        ' binds the value as a VarChar parameter rather than placing it in the SQL text.
        If strDefMailGroupCode <> Nothing Then
            strParIdentity = " And mailGroupCode=@parMailGroupCode "
            pc.Add(DBSQLTool.GetSqlParameter("@parMailGroupCode", strDefMailGroupCode, SqlDbType.VarChar))
        End If
        Dim ds As DataTable = mmsOutBox.GetSelectDT(intDefMailYear, intDefMailNo, , strParIdentity, , pc, , cn, )

        Dim strSubject As String = ""

        ' One SMTP client is reused for every row in the loop.
        Dim objSmtpClient As Net.Mail.SmtpClient = SmtpServer.GetHiNetSmtpSrv
        Dim intCount As Integer = ds.Rows.Count
        Dim intNo As Integer = 0

        Dim strMsg As String = ""

        '撈資料
        For Each dr As DataRow In ds.Rows
            '建立MAIL物件
            Dim objMailMessage As Net.Mail.MailMessage
            Try

                Dim mailYear As Integer = CType(dr("mailYear"), Integer)
                Dim mailNo As Integer = CType(dr("mailNo"), Integer)
                ' Assigning Nothing to an Integer gives 0, and that value is passed as the item
                ' number when reading this row's attachments on the same connection.
                Dim mailItemNo As Integer = Nothing
                Dim attachDT As DataTable = mmsOutBoxAttachment.GetSelectDT(mailYear, mailNo, mailItemNo, , , , , , cn)
                '呼叫Function取得郵件的資料
                objMailMessage = EMailFun.CreateMail(dr, attachDT)
                '寄送郵件
                MailTool.SendMail(objMailMessage, objSmtpClient)
                ' The sent date is stamped only after MailTool.SendMail returns, so a row whose
                ' send throws is left unstamped.
                mmsOutBoxFun.UpdateSentDateData(CType(dr("mailYear"), Integer), CType(dr("mailNo"), Integer), cn, Nothing)

            Catch ex As Exception
                ' Closed here before rethrowing, because the close after the loop is skipped once
                ' the exception leaves the method.
                If blnClosed = True Then DBSQLTool.CloseCn(cn)
                Throw ex
            Finally
                ' Disposing the attachment collection releases each attachment after every row,
                ' whether the send succeeded or not.
                If objMailMessage IsNot Nothing Then objMailMessage.Attachments.Dispose()
            End Try
        Next

        'Close Cn
        If blnClosed = True Then DBSQLTool.CloseCn(cn)

        ' An empty strMsg compares equal to Nothing, so this raises only when some text was
        ' gathered.
        If strMsg <> Nothing Then
            Throw New Exception(strMsg)
        End If

    End Sub

    ''' <summary>
    ''' Matches SendMailAsync so it can run through BeginInvoke and EndInvoke. The Object return
    ''' carries the HTML summary string.
    ''' </summary>
    Delegate Function dlg_AsyncSendMail() As Object

    ''' <summary>
    ''' BeginInvoke gets no completion callback, and the delegate itself is passed as the state. The
    ''' returned IAsyncResult goes straight into SendMailCallBack, whose EndInvoke blocks this
    ''' request thread until SendMailAsync has finished.
    ''' </summary>
    Private Sub SendMailV1()

        Dim dlg_Async As New dlg_AsyncSendMail(AddressOf SendMailAsync)
        '回呼在本次回應結束前執行，統計結果才寫得進回應
        SendMailCallBack(dlg_Async.BeginInvoke(Nothing, dlg_Async))

    End Sub

    ''' <summary>
    ''' Reads the parameters, sends each matching row through one SmtpHelper, updates Label1 after
    ''' each send, and returns an HTML summary of counts, end time and elapsed time. With invalid
    ''' parameters nothing is sent, but the summary is still built with zero counts. A send failure
    ''' disposes the SmtpHelper and rethrows, so no summary is returned and the exception comes out
    ''' of EndInvoke in the caller.
    ''' </summary>
    Private Function SendMailAsync() As String

        '非同步傳輸方式
        Dim suc As Int32 = 0
        Dim fail As Int32 = 0


        Dim strMsgReturn As New Text.StringBuilder()
        ' Times only the send loop: it is reset and started just before the loop and stopped right
        ' after it.
        Dim sw As New Stopwatch()


        ' *** 實作部分
        '取得參數
        strDefMailGroupCode = objParamBox.Item("MailGroupCode").ToString
        intDefMailYear = ExtenNum.ToMyInteger(objParamBox.Item("MailYear").ToString)
        intDefMailNo = ExtenNum.ToMyInteger(objParamBox.Item("MailNo").ToString)
        ' Uses the same rule as SendMail, but there is no Exit Sub here, so a rejected request
        ' still falls through to the summary.
        If strDefMailGroupCode = "" AndAlso intDefMailNo = 0 Then
            ScriptTool.CloseWebPageShowMsg("傳入參數不正確，無法寄送電子信件。")
        Else
            Dim strParIdentity As String
            Dim pc As New DBBaseTool.ParameterCollection
            If strDefMailGroupCode <> Nothing Then
                strParIdentity = " And mailGroupCode=@parMailGroupCode "
                pc.Add(DBSQLTool.GetSqlParameter("@parMailGroupCode", strDefMailGroupCode, SqlDbType.VarChar))
            End If
            Dim ds As DataTable = mmsOutBox.GetSelectDT(intDefMailYear, intDefMailNo, , strParIdentity, , pc)
            Dim strSubject As String = ""
            Dim objSmtpClient As Net.Mail.SmtpClient = SmtpServer.GetGMailSmtpSrv("mailer@sender.example", "YOUR_SMTP_PASSWORD")
            Dim smtpSend As New SmtpHelper(objSmtpClient)
            Dim intCount As Integer = ds.Rows.Count
            Dim intNo As Integer = 0
            ' Taken once before the loop, so every message in the batch gets the same suffix. A
            ' subject "Notice" becomes "Notice-" followed by this time in yyyy/MM/dd HH:mm:ss
            ' form.
            Dim mailDate As String = Format(Now, "yyyy/MM/dd HH:mm:ss")
            Dim objMailMessageV2 As MailHelper
            With smtpSend
                '開始傳輸
                sw.Reset()
                sw.Start()
                ' The inner With targets the MailHelper, but .SendMail and .Dispose in this loop
                ' bind to the outer With target, smtpSend.
                For Each dr As DataRow In ds.Rows
                    objMailMessageV2 = New MailHelper
                    Try
                        Dim mailYear As Integer = CType(dr("mailYear"), Integer)
                        Dim mailNo As Integer = CType(dr("mailNo"), Integer)
                        Dim mailItemNo As Integer = Nothing
                        Dim attachDT As DataTable = mmsOutBoxAttachment.GetSelectDT(mailYear, mailNo, mailItemNo)

                        With objMailMessageV2
                            .MailAddressReply = MailFun.GetEMailAddr(dr(mmsOutBox.TableColName.mailAddrReply).ToString)
                            .MailAddressFrom = MailFun.GetEMailAddr(dr(mmsOutBox.TableColName.mailFrom).ToString)
                            .MailAddressTo = MailFun.GetEMailAddrs(dr(mmsOutBox.TableColName.mailTo).ToString)
                            .MailAddressCC = MailFun.GetEMailAddrs(dr(mmsOutBox.TableColName.mailCC).ToString)
                            .MailAddressBCC = MailFun.GetEMailAddrs(dr(mmsOutBox.TableColName.mailBCC).ToString)
                            .MailSubject = dr(mmsOutBox.TableColName.mailSubject) & "-" & mailDate

                            .MailContent = dr(mmsOutBox.TableColName.mailContent)
                            .MailContentFormat = MailFun.GetEMailContentFormat(dr(mmsOutBox.TableColName.mailContentFormat))
                            .MailContentEncoding = MailFun.GetEMailContentEncoding(dr(mmsOutBox.TableColName.mailContentEncoding))
                            .MailSubjectEncoding = MailFun.GetEMailContentEncoding(dr(mmsOutBox.TableColName.mailSubjectEncoding))

                            .MailReadNotification = BooleanTool.StringToBoolean(dr(mmsOutBox.TableColName.mailReadNotification))
                            .MailDeliveryNotification = BooleanTool.StringToBoolean(dr(mmsOutBox.TableColName.mailDeliveryNotification))
                            .MailPriority = MailFun.GetEMailPriority(dr(mmsOutBox.TableColName.mailPriority))
                            ' Attachments come from the attachment table read just above for this
                            ' row's year and number, not from the outbox row.
                            .MailAttachment = MailFun.GetEMailAttachments(attachDT, False)

                        End With
                        '傳送郵件
                        .SendMail(objMailMessageV2.GetMailMessage)

                        ' suc and intNo rise together after each successful send. With three rows,
                        ' after the second send Label1 reads 總共3 封郵件，已寄送2封郵件。
                        suc += 1
                        intNo += 1
                        Label1.Text = "總共" & intCount & " 封郵件，已寄送" & intNo & "封郵件。"

                    Catch ex As Exception
                        ' Disposes the shared SmtpHelper before the rethrow ends the loop. The
                        ' current row's MailHelper is still disposed in Finally.
                        .Dispose()
                        Throw ex
                    Finally
                        objMailMessageV2.Dispose()
                        objMailMessageV2 = Nothing
                    End Try
                Next

            End With

            sw.Stop()

            '釋放資源
            smtpSend.Dispose()
            objMailMessageV2 = Nothing
            smtpSend = Nothing
        End If


        ' *** 輸出統計結果
        strMsgReturn.AppendFormat("<p>成功郵件數量：{0}</p><p>失敗郵件數量：{1}<p>", suc, fail)
        strMsgReturn.AppendFormat("<p>結束時間 - {0} - </p>", DateTime.Now)
        ' Elapsed is split into its parts, so a run of 3725.5 seconds shows as 1小時2分5秒500毫秒.
        ' TimeSpan.Hours wraps at 24, so a run of a day or more drops the days.
        strMsgReturn.AppendFormat("<p>總共時數 - {0}小時{1}分{2}秒{3}毫秒</p>", _
                            sw.Elapsed.Hours, _
                            sw.Elapsed.Minutes, _
                            sw.Elapsed.Seconds, _
                            sw.Elapsed.Milliseconds)

        Return strMsgReturn.ToString

    End Function

    ''' <summary>
    ''' The cast of AsyncState works because SendMailV1 passed the delegate as the state object.
    ''' EndInvoke waits for and returns the summary, or rethrows the worker's exception. The string
    ''' is written into the response as raw HTML.
    ''' </summary>
    Public Sub SendMailCallBack(ByVal isr As IAsyncResult)
        Dim dlgMsg As dlg_AsyncSendMail = isr.AsyncState

        Dim strMsgReturn As String
        strMsgReturn = dlgMsg.EndInvoke(isr)

        Response.Write(strMsgReturn)

    End Sub
#End Region

#Region "AsyncSendMailV2"

    ''' <summary>
    ''' Parameterless delegate used to run SendEmailAsyncV2 through BeginInvoke and EndInvoke.
    ''' </summary>
    Delegate Sub SendEmailDelegateV2()


    ''' <summary>
    ''' Follows the same pattern as SendMailV1: the IAsyncResult goes straight to
    ''' SendMailCallBackV2, whose EndInvoke blocks until the send loop ends.
    ''' </summary>
    Private Sub SendMailV2()
        Dim obj As New SendEmailDelegateV2(AddressOf SendEmailAsyncV2)
        SendMailCallBackV2(obj.BeginInvoke(Nothing, obj))
    End Sub

    ''' <summary>
    ''' Runs the same send loop as SendMailAsync, but with no counts, timer or summary. Invalid
    ''' parameters return right after the close-page message. A send failure disposes the SMTP
    ''' helper and rethrows to the EndInvoke in SendMailCallBackV2.
    ''' </summary>
    Private Sub SendEmailAsyncV2()

        '取得參數
        strDefMailGroupCode = objParamBox.Item("MailGroupCode").ToString
        intDefMailYear = ExtenNum.ToMyInteger(objParamBox.Item("MailYear").ToString)
        intDefMailNo = ExtenNum.ToMyInteger(objParamBox.Item("MailNo").ToString)
        If strDefMailGroupCode = "" AndAlso intDefMailNo = 0 Then
            ScriptTool.CloseWebPageShowMsg("傳入參數不正確，無法寄送電子信件。")
            Exit Sub
        End If
        Dim strParIdentity As String
        Dim pc As New DBBaseTool.ParameterCollection
        If strDefMailGroupCode <> Nothing Then
            strParIdentity = " And mailGroupCode=@parMailGroupCode "
            pc.Add(DBSQLTool.GetSqlParameter("@parMailGroupCode", strDefMailGroupCode, SqlDbType.VarChar))
        End If
        Dim ds As DataTable = mmsOutBox.GetSelectDT(intDefMailYear, intDefMailNo, , strParIdentity, , pc)
        Dim strSubject As String = ""
        Dim objSmtpClient As Net.Mail.SmtpClient = SmtpServer.GetGMailSmtpSrv("mailer@sender.example", "YOUR_SMTP_PASSWORD")
        Dim smtpSend As New SmtpHelper(objSmtpClient)
        Dim intCount As Integer = ds.Rows.Count
        Dim intNo As Integer = 0
        Dim mailDate As String = Format(Now, "yyyy/MM/dd HH:mm:ss")
        Dim objMailMessageV2 As MailHelper
        With smtpSend
            For Each dr As DataRow In ds.Rows
                objMailMessageV2 = New MailHelper
                Try
                    Dim mailYear As Integer = CType(dr("mailYear"), Integer)
                    Dim mailNo As Integer = CType(dr("mailNo"), Integer)
                    Dim mailItemNo As Integer = Nothing
                    Dim attachDT As DataTable = mmsOutBoxAttachment.GetSelectDT(mailYear, mailNo, mailItemNo)

                    With objMailMessageV2
                        .MailAddressReply = MailFun.GetEMailAddr(dr(mmsOutBox.TableColName.mailAddrReply).ToString)
                        .MailAddressFrom = MailFun.GetEMailAddr(dr(mmsOutBox.TableColName.mailFrom).ToString)
                        .MailAddressTo = MailFun.GetEMailAddrs(dr(mmsOutBox.TableColName.mailTo).ToString)
                        .MailAddressCC = MailFun.GetEMailAddrs(dr(mmsOutBox.TableColName.mailCC).ToString)
                        .MailAddressBCC = MailFun.GetEMailAddrs(dr(mmsOutBox.TableColName.mailBCC).ToString)
                        .MailSubject = dr(mmsOutBox.TableColName.mailSubject) & "-" & mailDate

                        .MailContent = dr(mmsOutBox.TableColName.mailContent)
                        .MailContentFormat = MailFun.GetEMailContentFormat(dr(mmsOutBox.TableColName.mailContentFormat))
                        .MailContentEncoding = MailFun.GetEMailContentEncoding(dr(mmsOutBox.TableColName.mailContentEncoding))
                        .MailSubjectEncoding = MailFun.GetEMailContentEncoding(dr(mmsOutBox.TableColName.mailSubjectEncoding))

                        .MailReadNotification = BooleanTool.StringToBoolean(dr(mmsOutBox.TableColName.mailReadNotification))
                        .MailDeliveryNotification = BooleanTool.StringToBoolean(dr(mmsOutBox.TableColName.mailDeliveryNotification))
                        .MailPriority = MailFun.GetEMailPriority(dr(mmsOutBox.TableColName.mailPriority))
                        ' Attachments again come from the per-row attachment table.
                        .MailAttachment = MailFun.GetEMailAttachments(attachDT, False)

                    End With
                    '傳送郵件
                    .SendMail(objMailMessageV2.GetMailMessage)

                    intNo += 1
                    ' Label1 is the only progress output on this path; completion is reported by
                    ' the callback's message box.
                    Label1.Text = "總共" & intCount & " 封郵件，已寄送" & intNo & "封郵件。"

                Catch ex As Exception
                    .Dispose()
                    Throw ex
                Finally
                    objMailMessageV2.Dispose()
                    objMailMessageV2 = Nothing
                End Try
            Next

        End With

        '釋放資源
        smtpSend.Dispose()
        objMailMessageV2 = Nothing
        smtpSend = Nothing
    End Sub

    ''' <summary>
    ''' EndInvoke waits for SendEmailAsyncV2 and rethrows anything it threw, so the box shows 完成。 on
    ''' success or the exception text on failure. The cast works because SendMailV2 passes the
    ''' delegate as the state object.
    ''' </summary>
    Public Sub SendMailCallBackV2(ByVal isr As IAsyncResult)
        Try
            CType(isr.AsyncState, SendEmailDelegateV2).EndInvoke(isr)
            WebMsgBox.Show("完成。")
        Catch ex As Exception
            WebMsgBox.Show(ex.Message)
        End Try
    End Sub

#End Region

#Region "Cbo Function"

#End Region

#Region "Page Event"


    ''' <summary>
    ''' The selected value goes through XSSHtmlEncodeV1 before it reaches Label3, so markup in the
    ''' value appears as text instead of being rendered.
    ''' </summary>
    Protected Sub DropDownList1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DropDownList1.SelectedIndexChanged
        Label3.Text = InformationSecurityDefense.Defense_XSS.XSSHtmlEncodeV1(DropDownList1.SelectedValue, 0)
    End Sub

    ''' <summary>
    ''' Each button starts a different path: Button1 the delegated SendMail, Button2 the
    ''' summary-returning loop, and Button3 the message-box loop.
    ''' </summary>
    Protected Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        SendMail()

    End Sub

    Protected Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        SendMailV1()

    End Sub

    Protected Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        SendMailV2()
    End Sub

    Protected Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
    End Sub

#End Region

#Region "F:Others"

    ''' <summary>
    ''' Does the same steps as SendEmailAsyncV2, but runs directly on the calling thread with no
    ''' delegate. Invalid parameters return early, a failure disposes the SMTP helper and rethrows,
    ''' and Label1 shows progress after each send.
    ''' </summary>
    Private Sub SendEmailAsyncV4()

        '取得參數
        strDefMailGroupCode = objParamBox.Item("MailGroupCode").ToString
        intDefMailYear = ExtenNum.ToMyInteger(objParamBox.Item("MailYear").ToString)
        intDefMailNo = ExtenNum.ToMyInteger(objParamBox.Item("MailNo").ToString)

        If strDefMailGroupCode = "" AndAlso intDefMailNo = 0 Then
            ScriptTool.CloseWebPageShowMsg("傳入參數不正確，無法寄送電子信件。")
            Exit Sub
        End If

        Dim strParIdentity As String
        Dim pc As New DBBaseTool.ParameterCollection
        If strDefMailGroupCode <> Nothing Then
            strParIdentity = " And mailGroupCode=@parMailGroupCode "
            pc.Add(DBSQLTool.GetSqlParameter("@parMailGroupCode", strDefMailGroupCode, SqlDbType.VarChar))
        End If
        Dim ds As DataTable = mmsOutBox.GetSelectDT(intDefMailYear, intDefMailNo, , strParIdentity, , pc)

        Dim strSubject As String = ""

        Dim objSmtpClient As Net.Mail.SmtpClient = SmtpServer.GetGMailSmtpSrv("mailer@sender.example", "YOUR_SMTP_PASSWORD")
        Dim smtpSend As New SmtpHelper(objSmtpClient)
        Dim intCount As Integer = ds.Rows.Count
        Dim intNo As Integer = 0

        Dim mailDate As String = Format(Now, "yyyy/MM/dd HH:mm:ss")

        Dim objMailMessageV2 As MailHelper

        With smtpSend
            For Each dr As DataRow In ds.Rows

                '建立MailHelper物件
                objMailMessageV2 = New MailHelper

                Try
                    Dim mailYear As Integer = CType(dr("mailYear"), Integer)
                    Dim mailNo As Integer = CType(dr("mailNo"), Integer)
                    Dim mailItemNo As Integer = Nothing
                    Dim attachDT As DataTable = mmsOutBoxAttachment.GetSelectDT(mailYear, mailNo, mailItemNo)

                    With objMailMessageV2
                        .MailAddressReply = MailFun.GetEMailAddr(dr(mmsOutBox.TableColName.mailAddrReply).ToString)
                        .MailAddressFrom = MailFun.GetEMailAddr(dr(mmsOutBox.TableColName.mailFrom).ToString)
                        .MailAddressTo = MailFun.GetEMailAddrs(dr(mmsOutBox.TableColName.mailTo).ToString)
                        .MailAddressCC = MailFun.GetEMailAddrs(dr(mmsOutBox.TableColName.mailCC).ToString)
                        .MailAddressBCC = MailFun.GetEMailAddrs(dr(mmsOutBox.TableColName.mailBCC).ToString)

                        ' Every message in this batch shares the single mailDate suffix taken
                        ' before the loop.
                        .MailSubject = dr(mmsOutBox.TableColName.mailSubject) & "-" & mailDate

                        .MailContent = dr(mmsOutBox.TableColName.mailContent)
                        .MailContentFormat = MailFun.GetEMailContentFormat(dr(mmsOutBox.TableColName.mailContentFormat))
                        .MailContentEncoding = MailFun.GetEMailContentEncoding(dr(mmsOutBox.TableColName.mailContentEncoding))
                        .MailSubjectEncoding = MailFun.GetEMailContentEncoding(dr(mmsOutBox.TableColName.mailSubjectEncoding))

                        .MailReadNotification = BooleanTool.StringToBoolean(dr(mmsOutBox.TableColName.mailReadNotification))
                        .MailDeliveryNotification = BooleanTool.StringToBoolean(dr(mmsOutBox.TableColName.mailDeliveryNotification))
                        .MailPriority = MailFun.GetEMailPriority(dr(mmsOutBox.TableColName.mailPriority))
                        .MailAttachment = MailFun.GetEMailAttachments(attachDT, False)

                    End With

                    '傳送郵件
                    .SendMail(objMailMessageV2.GetMailMessage)

                    intNo += 1
                    Label1.Text = "總共" & intCount & " 封郵件，已寄送" & intNo & "封郵件。"

                Catch ex As Exception
                    .Dispose()
                    Throw ex
                Finally
                    objMailMessageV2.Dispose()
                    objMailMessageV2 = Nothing
                End Try
            Next

        End With

        '釋放資源
        smtpSend.Dispose()
        objMailMessageV2 = Nothing
        smtpSend = Nothing
    End Sub

    ''' <summary>
    ''' Sends one fixed message through SmtpClient.SendAsync, which returns before delivery
    ''' completes. The message is passed as the user state so SmtpClient_OnCompletedV4 can get it
    ''' back. Disposing both the message and the client is left to that handler.
    ''' </summary>
    Public Sub SendAsyncV4()

        ' Creates a mail message and
        ' sends it to an SMTP server for delivery.
        Dim mail As System.Net.Mail.MailMessage
        mail = New System.Net.Mail.MailMessage

        mail.From = New System.Net.Mail.MailAddress("me@mycompany.com")
        mail.To.Add("you@yourcompany.com")
        mail.Subject = "This is an email"
        mail.Body = "this is the body content of the email."

        Dim client As Net.Mail.SmtpClient
        client = New Net.Mail.SmtpClient("127.0.0.1")

        Dim userState As Object = mail

        ' The handler is attached before SendAsync so the completion event is not missed.
        AddHandler client.SendCompleted, New Net.Mail.SendCompletedEventHandler(AddressOf SmtpClient_OnCompletedV4)
        client.SendAsync(mail, userState)

    End Sub

    ''' <summary>
    ''' Completion handler for SendAsyncV4. It recovers the message from UserState, disposes the
    ''' message and the sending client, then writes a console line for cancellation, error or
    ''' success.
    ''' </summary>
    Public Sub SmtpClient_OnCompletedV4(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim mail As Net.Mail.MailMessage
        mail = CType(e.UserState, Net.Mail.MailMessage)
        Dim subject As String
        ' The subject is copied before Dispose so it is still usable in the console lines below.
        subject = mail.Subject
        mail.Dispose()
        CType(sender, Net.Mail.SmtpClient).Dispose()

        ' Cancellation and error are checked separately. In the error line, {0} is the subject and
        ' {1} is the exception text.
        If e.Cancelled Then Console.WriteLine("Send canceled for mail with subject [{0}].", subject)
        If e.Error IsNot Nothing Then
            Console.WriteLine("Error {1} occurred when sending mail [{0}] ", subject, e.Error.ToString)
        Else
            Console.WriteLine("Message [{0}] sent.", subject)
        End If
    End Sub

#End Region

End Class
