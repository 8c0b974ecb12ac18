Imports System.Web.UI
Imports MyExtensionsTools.ExtenNum
Imports MyCoreTools
Imports MyDBTools
Imports MyDBTools.DBSQLTool
Imports MyAutoDataCollection.CollectByAttributes
Imports MyWebTools
Imports MyWebTools.ObjCtrlTool
Imports MyWebScriptTools
Imports MyTools.OtherFun
Imports MySessionTools
Imports DB.EMail.DAT
Imports DB.EMail.DAT.DAL
Imports ToolsFun

''' <summary>
''' Shows one mail and its attachments and lets the user save it as a draft or send it. The mail
''' comes from the outbox, sent-box or trash table named by the TableName parameter. Page_Load
''' copies the table name and keys from objParamBox into the fields on every request, because the
''' click handlers query the attachments again with them. On first load, BindMailData and
''' BindAttachmentData fill the controls. On a click, MailDataCollection and
''' AttachmentDataCollection rebuild rows from the controls and the source attachments, and these
''' are written in one transaction before any sending.
''' </summary>
Public Class FrmEMail
    Inherits MyBasePage


    ''' <summary>
    ''' Table name and keys taken from the request parameters; each query uses only the keys that
    ''' belong to the chosen table.
    ''' </summary>
    Dim strDefTableName As String
    Dim intDefMailYear As Integer
    Dim intDefMailNo As Integer
    Dim intDefMailSentNo As Integer
    Dim intDefTrashNo As Integer


    Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init
        Me.CheckAuthentication = False
        Me.CheckSession = True
        Me.AddMetaNoCache = True
    End Sub

    Private Sub Page_InitComplete(sender As Object, e As EventArgs) Handles MyBase.InitComplete

    End Sub

    Private Sub Page_PreInit(sender As Object, e As EventArgs) Handles MyBase.PreInit

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These are read on postbacks too, not only on first load, since save and send call
        ' GetAttachmentDataDT, which depends on them.
        strDefTableName = objParamBox.Item("TableName").ToString()
        intDefMailYear = ToMyInteger(objParamBox.Item("MailYear"))
        intDefMailNo = ToMyInteger(objParamBox.Item("MailNo"))
        intDefMailSentNo = ToMyInteger(objParamBox.Item("MailSentNo"))
        intDefTrashNo = ToMyInteger(objParamBox.Item("trashNo"))
        If Not IsPostBack Then
            ' When AllowAdd is "1", both the save and send buttons are hidden.
            If objParamBox.Item("AllowAdd") = "1" Then
                btnSave.Visible = False
                btnSend.Visible = False
            End If
            BindMailData()
            BindAttachmentData()

            Me.ctl_mailContent.ToolbarStartupExpanded = False
            Me.ctl_mailContent.ToolbarCanCollapse = False
        End If
    End Sub

    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender

    End Sub

    Private Sub Page_PreRenderComplete(sender As Object, e As EventArgs) Handles MyBase.PreRenderComplete

    End Sub


    Private Sub BindMailData()
        Dim dt1 As DataTable = GetMailDataDT()

        ' Only the first returned row is shown. With no row, the controls are cleared against the
        ' table's columns, for example when the table name matched none of the three boxes.
        If dt1.Rows.Count > 0 Then
            SingleData.SetDataToCtrl(Me, dt1.Rows(0))
        Else
            SingleData.ClearCtrlData(Me, dt1)
        End If

    End Sub

    Private Sub BindAttachmentData()
        Dim dt1 As DataTable = GetAttachmentDataDT()
        With DataList1
            .DataSource = dt1
            .DataBind()
        End With
    End Sub


    Private Function GetMailDataDT() As DataTable
        Dim ret As DataTable
        ' The name is compared case-insensitively. The outbox is keyed by year and number, while
        ' the sent box and trash each use a single number. Any other name yields an empty outbox
        ' table instead of an error.
        If strDefTableName.ToLower() = "mmsOutBox".ToLower() Then
            'SqlServer
            ret = mmsOutBox.GetSelectDT(intDefMailYear, intDefMailNo)
        ElseIf strDefTableName.ToLower() = "mmsSentBox".ToLower() Then
            'SqlServer
            ret = mmsSentBox.GetSelectDT(intDefMailSentNo)
        ElseIf strDefTableName.ToLower() = "mmsTrashBox".ToLower() Then
            'SqlServer
            ret = mmsTrashBox.GetSelectDT(intDefTrashNo)
        Else
            ret = mmsOutBox.GetEmptyDT()
        End If
        Return ret

    End Function

    Private Function GetAttachmentDataDT() As DataTable
        Dim dt As DataTable
        If strDefTableName.ToLower() = "mmsOutBox".ToLower() Then
            ' Attachments are ordered ascending by the mail keys and then attNo.
            dt = mmsOutBoxAttachment.GetSelectDT(intDefMailYear, intDefMailNo, 0, "mailYear,mailNo,attNo", , "ASC")
        ElseIf strDefTableName.ToLower() = "mmsSentBox".ToLower() Then
            dt = mmsSentBoxAttachment.GetSelectDT(intDefMailSentNo, 0, "mailSentNo,attNo", , "ASC")
        ElseIf strDefTableName.ToLower() = "mmsTrashBox".ToLower() Then
            dt = mmsTrashBoxAttachment.GetSelectDT(intDefTrashNo, 0, "trashNo,attNo", , "ASC")
        Else
            dt = mmsOutBoxAttachment.GetEmptyDT()
        End If
        Return dt
    End Function


    Private Function MailDataCollection() As DataTable

        Dim ctrlMailYear As Control = FindCtrl(Me, "ctl_mailYear")
        ' When the year control reads as zero, it is filled with Default_Year.
        If GetCtrlVal(ctrlMailYear).ToString.ToMyInteger() = 0 Then
            SetCtrlVal(ctrlMailYear, Default_Year)
        End If

        Dim ctrlMailNo As Control = FindCtrl(Me, "ctl_mailNo")
        ' A zero number is replaced by GetDbTableYearInc on mmsOutBox's mailNo within
        ' Default_Year. This happens for drafts as well as for sending.
        If GetCtrlVal(ctrlMailNo).ToString.ToMyInteger() = 0 Then
            SetCtrlVal(ctrlMailNo, GetDbTableYearInc("mmsOutBox", "mailYear", Default_Year, "mailNo", 1))
        End If

        Dim ctrlMailCreateUser As Control = FindCtrl(Me, "ctl_mailCreateUser")
        If GetCtrlVal(ctrlMailCreateUser).ToString = "" Then
            SetCtrlVal(ctrlMailCreateUser, Login_UserName)
        End If
        ' One timestamp string serves as the creation time (only when that control is empty) and
        ' as the modification time, so a new mail gets identical values in both.
        Dim now1 As String = Format(Now, "yyyy/MM/dd HH:mm:ss")
        Dim ctrlMailCreateDTime As Control = FindCtrl(Me, "ctl_mailCreateDTime")
        If GetCtrlVal(Me, "ctl_mailCreateDTime").ToString = "" Then
            SetCtrlVal(ctrlMailCreateDTime, now1)
        End If

        'Data Collection
        Dim dt As DataTable = mmsOutBox.GetEmptyDT()
        SingleData.CollectData(Me, dt)

        If dt.Rows.Count > 0 Then
            ' The modifying user and time are set on every collection, while the creator fields
            ' keep any value already on the page.
            dt.Rows(0).Item(DataModule.mmsOutBox.TableColName.mailModifyDTime) = now1
            dt.Rows(0).Item(DataModule.mmsOutBox.TableColName.mailModifyUser) = Login_UserName
        End If
        Return dt
    End Function

    ''' <summary>
    ''' 顯示中信件的附件，整理成寄件匣（與草稿夾）附件的欄位，信件年度與序號取自畫面。
    ''' </summary>
    Private Function AttachmentDataCollection() As DataTable
        Dim dt As DataTable = mmsOutBoxAttachment.GetEmptyDT()
        ' Attachments are read again from the source table, not from the page. Columns are copied
        ' by matching name, then the mail keys are replaced with the on-screen year and number. A
        ' sent or trashed mail's attachments therefore attach to the new record.
        For Each drAtt As DataRow In GetAttachmentDataDT().Rows
            Dim dr As DataRow = dt.NewRow
            For Each col As DataColumn In dt.Columns
                If drAtt.Table.Columns.Contains(col.ColumnName) Then dr(col) = drAtt(col.ColumnName)
            Next
            dr("mailYear") = GetCtrlVal(Me, "ctl_mailYear")
            dr("mailNo") = GetCtrlVal(Me, "ctl_mailNo")
            dt.Rows.Add(dr)
        Next
        Return dt
    End Function

    Protected Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        Dim dt As DataTable = MailDataCollection()
        Dim dt2 As DataTable = AttachmentDataCollection()
        Dim cn As SqlClient.SqlConnection
        Dim cmd As SqlClient.SqlCommand
        Dim tran As SqlClient.SqlTransaction
        ' The mail row and its attachments share one connection, command and transaction, so they
        ' commit or roll back together.
        CheckConnection(cmd, tran, cn)
        Try
            mmsOutBox.AutoUpdateDataToDBSrv(dt, 0, cmd, cn, tran)
            mmsOutBoxAttachment.AutoUpdateDataToDBSrv(dt2, 0, cmd, cn, tran)
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            WebMsgBox.Show(ex.Message)
            ' If storing fails, sending is never tried, although Finally still closes the
            ' connection.
            Exit Sub
        Finally
            CloseCn(cn, cmd, tran)
        End Try
        Try
            ' The keys are read from the controls, which MailDataCollection has already filled, so
            ' a new mail is sent with its generated number.
            Dim intMailYear As Integer = GetCtrlVal(Me, "ctl_mailYear")
            Dim intMailNo As Integer = GetCtrlVal(Me, "ctl_mailNo")
            mmsOutBoxFun.SendMail(intMailYear, intMailNo)
            ScriptTool.CloseWebPageShowMsg("寄送完成。")
        Catch ex As Exception
            ' Whether sending succeeds or fails, the page closes and shows the message.
            ScriptTool.CloseWebPageShowMsg(ex.Message)

        End Try

    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim dt As DataTable = MailDataCollection()
        Dim dt2 As DataTable = AttachmentDataCollection()
        Dim cn As SqlClient.SqlConnection
        Dim cmd As SqlClient.SqlCommand
        Dim tran As SqlClient.SqlTransaction
        CheckConnection(cmd, tran, cn)
        Try
            ' The same collected rows as for sending are written to the draft tables, and the page
            ' stays open.
            mmsDraftsBox.AutoUpdateDataToDBSrv(dt, 0, cmd, cn, tran)
            mmsDraftsBoxAttachment.AutoUpdateDataToDBSrv(dt2, 0, cmd, cn, tran)
            tran.Commit()
            WebMsgBox.Show("已存製草稿夾中。")
        Catch ex As Exception
            tran.Rollback()
            WebMsgBox.Show(ex.Message)
        Finally
            CloseCn(cn, cmd, tran)
        End Try

    End Sub
End Class
